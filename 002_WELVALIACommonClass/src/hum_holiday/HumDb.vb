' Builds a year's holiday calendar and defines an abstract holder for dated items that each carry
' a total, a used amount and a remnant. For the calendar, HolderHolder loads holiday definitions
' into three string-keyed tables (solar, lunar, weekday rules), and CheckDate matches a single day
' against all three. ProcessDate keeps only the days that produced a description, and
' HolidayUtility sends them as XML to a stored procedure. For the items,
' IUserestHolder.GetInstance picks a subclass by numeric id, caches the summed totals, and splits
' a requested amount across items in list order. The date tables keyed by DateTime render entries
' as HTML fragments.
Imports System.Text
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.humanly

Namespace hum_holiday

#Region " Holiday "

    ''' <summary>
    ''' Collects the descriptions found for one day; Count records how many non-empty descriptions
    ''' were added, so zero means the day matched nothing.
    ''' </summary>
    Public Class DateItem
        Private __dated As Date
        Private __str As StringBuilder
        Private __count As Integer = 0
        Public Sub New(ByVal dated As Date)
            __dated = dated
            __str = New StringBuilder
        End Sub

        ''' <summary>
        ''' Empty strings are dropped here. Callers can pass lookups that missed, which come back as
        ''' "", without adding a separator or raising Count.
        ''' </summary>
        Public Sub SetDesc(ByVal desc As String)
            If desc = "" Then
                Exit Sub
            End If

            ' Descriptions are joined with "-". For example, "A" then "" then "B" gives "A-B" with
            ' Count 2.
            If __count > 0 Then
                __str.Append("-")
            End If
            __str.Append(desc)
            __count += 1
        End Sub

        Public ReadOnly Property DateStr() As String
            Get
                ' This fixed yyyy-MM-dd text is the value written to the dated element of
                ' ProcessDate.InnerXml.
                Return __dated.ToString("yyyy-MM-dd")
            End Get
        End Property

        Public ReadOnly Property DescStr() As String
            Get
                Return __str.ToString()
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return __count
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Hashtable keyed by DateTime that accumulates HTML text per day. Keys match only on the exact
    ''' DateTime, time of day included, so a value with a time part is a different key from
    ''' midnight.
    ''' </summary>
    Public Class DateHashtable2
        Private __ht As New Hashtable

        ''' <summary>
        ''' Returns "" for an unknown date, and wraps the stored text in red when the date falls on
        ''' a Saturday or Sunday.
        ''' </summary>
        Default Public ReadOnly Property Items(ByVal dated As DateTime) As String
            Get
                If Not __ht.ContainsKey(dated) Then Return ""
                If IsHoliday(dated) Then Return "<font color='#ff0000'>" & __ht(dated) & "</font>"
                Return __ht(dated)
            End Get
        End Property

        ''' <summary>
        ''' Applies the caller's colour whatever the weekday, and returns "" for an unknown date.
        ''' </summary>
        Default Public ReadOnly Property Items(ByVal dated As DateTime, ByVal fontColor As String) As String
            Get

                If Not __ht.ContainsKey(dated) Then Return ""
                Return "<font color='" & fontColor & "'>" & __ht(dated) & "</font>"

            End Get
        End Property

        ''' <summary>
        ''' When type is True, the entry is marked with red "!!!" before it is stored. Any later
        ''' entry for the same date is appended after "&lt;br&gt;", so one cell can list several
        ''' entries in insertion order.
        ''' </summary>
        Public Sub AddItem(ByVal dated As DateTime, ByVal info As String, ByVal type As Boolean)
            If type Then info = "<font color='#ff0000'>!!! " & info & " !!!</font>"

            If __ht.ContainsKey(dated) Then
                __ht(dated) &= "<br>" & info
            Else
                __ht.Add(dated, info)
            End If


        End Sub

        Public Function ContainsKey(ByVal dated As DateTime) As Boolean
            If __ht.ContainsKey(dated) Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Only Saturday and Sunday count here; holidays loaded elsewhere are not consulted.
        ''' </summary>
        Private Function IsHoliday(ByVal dated As DateTime) As Boolean
            If dated.DayOfWeek = DayOfWeek.Sunday Or dated.DayOfWeek = DayOfWeek.Saturday Then Return True
            Return False
        End Function

    End Class

    ''' <summary>
    ''' Same accumulation as DateHashtable2, but with no emphasis flag and no colour overload.
    ''' </summary>
    Public Class DateHashtable
        Private __ht As New Hashtable

        Default Public ReadOnly Property Items(ByVal dated As DateTime) As String
            Get
                If Not __ht.ContainsKey(dated) Then Return ""
                If IsHoliday(dated) Then Return "<font color='#ff0000'>" & __ht(dated) & "</font>"
                Return __ht(dated)
            End Get
        End Property

        Public Sub AddItem(ByVal dated As DateTime, ByVal info As String)
            If __ht.ContainsKey(dated) Then
                __ht(dated) &= "<br>" & info
            Else
                __ht.Add(dated, info)
            End If
        End Sub

        Public Function ContainsKey(ByVal dated As DateTime) As Boolean
            If __ht.ContainsKey(dated) Then Return True
            Return False
        End Function

        Private Function IsHoliday(ByVal dated As DateTime) As Boolean
            If dated.DayOfWeek = DayOfWeek.Sunday Or dated.DayOfWeek = DayOfWeek.Saturday Then Return True
            Return False
        End Function

    End Class

    ''' <summary>
    ''' Holds the three holiday tables for one year. The constructor fills them from the database,
    ''' so each instance costs one stored-procedure call, and CheckDate only reads them afterwards.
    ''' </summary>
    Public Class HolderHolder
        Private __ht As New Hashtable
        Private __year As Integer

        Public Sub New(ByVal year As Integer)
            __year = year
            ' Only these three types get a table. A row of any other type finds Nothing in Items
            ' and is skipped in the loop below.
            __ht.Add(HolidayType.SolarType, New HolidayHoder)
            __ht.Add(HolidayType.LunarType, New HolidayHoder)
            __ht.Add(HolidayType.WeekType, New HolidayHoder)

            ' The procedure receives no year, so the same definitions are loaded for every year.
            ' Only negative lunar days are resolved against __year.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CronService.CronHolidaySpace.DateItem_1]"
            Dim dt As DataTable = db.GetDataTable("")
            For Each dr As DataRow In dt.Rows
                If Me.Items(dr("eiph_type")) Is Nothing Then Continue For

                ' A negative day is counted from the end of the month, so the key has to be
                ' computed rather than taken from the row.
                If dr("eiph_day") < 0 Then
                    Me.Items(dr("eiph_type")).AddItem(SpecialProcess(dr("eiph_type"), dr("eiph_month"), dr("eiph_day")), dr("eiph_holiday"))
                Else
                    ' Keys are "month-day-week", e.g. "10-10-0". This must match the formats built
                    ' in CheckDate, or the rows never match.
                    Me.Items(dr("eiph_type")).AddItem(dr("eiph_month") & "-" & dr("eiph_day") & "-" & dr("eiph_week"), dr("eiph_holiday"))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Resolves a month-relative negative day into a "month-day-0" key; only the lunar type is
        ''' handled.
        ''' </summary>
        Private Function SpecialProcess(ByVal type As HolidayType, ByVal month As Integer, ByVal day As Integer) As String
            Select Case type
                Case HolidayType.LunarType
                    ' A negative day counts back from the end of the lunar month as it falls in the
                    ' year being built: in a 30-day month, day -1 gives 30 + (-1) + 1 = 30, the last
                    ' day, and -2 gives 29. The months under way on 1 January (the 12th, whose last
                    ' day is New Year's Eve) belong to the lunar year before.
                    Dim jan1 As Utility.LunarBack = Utility.Solar2Lunar.GetLunarDate(New Date(__year, 1, 1))
                    Dim th As Integer = Utility.Solar2Lunar.GetLunarMonthDays(If(month >= jan1.Month, jan1.Year, __year), month) + day + 1
                    Return month & "-" & th & "-0"
                ' Any non-lunar type with a negative day gets a key that CheckDate never builds,
                ' so such rows never match a date.
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' The row's type value is converted to HolidayType here. Unknown types yield Nothing
        ''' rather than throwing.
        ''' </summary>
        Default Public ReadOnly Property Items(ByVal index As HolidayType) As HolidayHoder
            Get
                If __ht.ContainsKey(index) Then Return __ht(index)
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Looks the day up in order: solar "month-day-0", then lunar month and day with "-0", then
        ''' weekday rule "month-dayOfWeek-weekOfMonth". Matches are joined in that order, so a day
        ''' hitting a solar and a lunar entry reads "solar-lunar".
        ''' </summary>
        Public Function CheckDate(ByVal dated As DateTime) As DateItem
            Dim di As New DateItem(dated)
            'solar festival
            di.SetDesc(Me.Items(HolidayType.SolarType)(dated.Month & "-" & dated.Day & "-0"))
            'lunar festival
            Dim lb As Utility.LunarBack = Utility.Solar2Lunar.GetLunarDate(dated)
            ' The lunar lookup uses the converted lunar month and day. Only rows with week 0 can
            ' match, as in the solar lookup.
            di.SetDesc(Me.Items(HolidayType.LunarType)(lb.Month & "-" & lb.Day & "-0"))
            '每月的第幾周哪幾天
            di.SetDesc(Me.Items(HolidayType.WeekType)(dated.Month & "-" & dated.DayOfWeek & "-" & Utility.TimeCalculate.GetWeekOfDayTh(dated)))
            '前面已有節日
            If di.Count > 0 Then Return di
            '如果是星期六星期天
            If dated.DayOfWeek = DayOfWeek.Saturday Or dated.DayOfWeek = DayOfWeek.Sunday Then
                ' The weekend label is added only when no holiday matched. A holiday falling on a
                ' Saturday therefore shows just the holiday name.
                di.SetDesc("週末")
            End If
            Return di
        End Function

    End Class
#End Region


#Region " Holiday Manager from danger "

    ''' <summary>
    ''' String-keyed table of holiday names, where a missing key reads as "" so that
    ''' DateItem.SetDesc ignores it.
    ''' </summary>
    Public Class HolidayHoder
        Private __ht As New Hashtable

        Default Public ReadOnly Property Items(ByVal key As String) As String
            Get
                If __ht.ContainsKey(key) Then Return __ht(key)
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Two definitions sharing a key are kept together, joined by a line break, and both then
        ''' appear inside the single description of that day.
        ''' </summary>
        Public Sub AddItem(ByVal key As String, ByVal value As String)
            If __ht.ContainsKey(key) Then
                __ht(key) &= vbCrLf & value
            Else
                __ht.Add(key, value)
            End If
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return __ht.Count
            End Get
        End Property

    End Class

    Public Class HolidayUtility
        ''' <summary>
        ''' Walks every day of the year and sends the days that have a description to the procedure
        ''' in one XML parameter. Returns the affected-row count reported by ExecuteNonQuery.
        ''' </summary>
        Public Shared Function GenerateHumHoliday(ByVal year As Integer) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            Dim bd1 As DateTime = New DateTime(year, 1, 1)
            Dim ed2 As DateTime = New DateTime(year, 12, 31)
            ' Creating ProcessDate runs the HolderHolder constructor, so the holiday definitions
            ' are loaded before the loop starts.
            Dim pd As New ProcessDate(year)
            ' Both bounds are included, so 365 or 366 days are checked.
            Do While bd1 <= ed2
                pd.CheckDate(bd1)
                bd1 = bd1.AddDays(1)
            Loop
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CronService.CronHoliday_1]"

            ' Only days with at least one description are in this XML. Plain weekdays without a
            ' holiday are not sent.
            db.ParametersAdd("@__xml", pd.InnerXml)
            Return db.ExecuteNonQuery

        End Function
    End Class

    ''' <summary>
    ''' Accumulates, in call order, the DateItems that matched something. GenerateHumHoliday calls
    ''' it day by day, so the list ends up in date order.
    ''' </summary>
    Public Class ProcessDate
        Private __list As ArrayList = New ArrayList
        Private __holderHolder As HolderHolder

        Public Sub New(ByVal year As Integer)
            __holderHolder = New HolderHolder(year)
        End Sub

        ''' <summary>
        ''' Days with Count 0 are discarded here, so InnerXml never emits an empty description.
        ''' </summary>
        Public Sub CheckDate(ByVal dated As DateTime)
            Dim di As DateItem = __holderHolder.CheckDate(dated)
            If di.Count = 0 Then Exit Sub
            __list.Add(di)
        End Sub

        ''' <summary>
        ''' Emits one parameter per kept day, with the date and the description as CDATA elements.
        ''' The description may contain "-" separators and line breaks from merged definitions.
        ''' </summary>
        Public ReadOnly Property InnerXml() As String
            Get
                Dim xp As New Utility.XmlParameter("root")
                For Each di As DateItem In __list
                    xp.AddParam()
                    xp.AddParamValue("dated", di.DateStr, Utility.XmlParameterElementMode.ElementCDATA)
                    xp.AddParamValue("desc", di.DescStr, Utility.XmlParameterElementMode.ElementCDATA)
                Next
                Return xp.InnerXml
            End Get
        End Property

    End Class

#End Region

End Namespace

#Region " Userest "
Namespace hum_userest

    ''' <summary>
    ''' Base for the per-type holders. m_List holds the items, and Total, UsedRest, Remnant and
    ''' PureRemnant are summed over it lazily. Subclasses are reached only through GetInstance, by
    ''' class name.
    ''' </summary>
    Public MustInherit Class IUserestHolder
        Private Shared userestList As ArrayList

        ''' <summary>
        ''' The id list is built on first use and is fixed afterwards. An id outside it means no
        ''' specific subclass is created.
        ''' </summary>
        Private Shared ReadOnly Property CheckUserestList(ByVal vaid As Integer) As Boolean
            Get
                If userestList Is Nothing Then
                    userestList = New ArrayList
                    userestList.Add(35)
                    userestList.Add(36)
                    userestList.Add(37)
                    userestList.Add(38)
                    userestList.Add(66)
                    userestList.Add(72)
                    userestList.Add(74)
                    userestList.Add(76)
                    userestList.Add(78)
                    userestList.Add(84)
                    userestList.Add(95)
                    userestList.Add(80)
                    userestList.Add(109)
                    userestList.Add(110)
                    userestList.Add(111)
                End If

                Return userestList.Contains(vaid)
            End Get
        End Property

        ''' <summary>
        ''' True only when the application setting is exactly "1"; any other value, including a
        ''' missing one, gives False.
        ''' </summary>
        Public Shared ReadOnly Property IsUseDateTime() As Boolean
            Get
                If Param.Current.Application("IUserestHolder.IsUseDateTime") = "1" Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Protected ReadOnly Property IsGetHumNoteDetailValidAllow() As Boolean
            Get
                If Param.Current.Application("IUserestHolder.IsGetHumNoteDetailValidAllow") = "1" Then
                    Return True

                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' One shared UserestHolder_0 instance is returned for every id not on the list. Whatever
        ''' state it holds is shared by all such callers.
        ''' </summary>
        Private Shared nullUserestHolder As New UserestHolder_0

        ''' <summary>
        ''' Returns the shared default for ids not listed. Otherwise it builds
        ''' UserestHolder_&lt;vaid&gt; through its (uid, sdate, vacationInfo) constructor.
        ''' </summary>
        Public Shared Function GetInstance(ByVal vaid As Integer, ByVal uid As Integer, ByVal sdate As DateTime, ByVal vacationInfo As dayoff.ClassVacationData) As IUserestHolder
            If Not CheckUserestList(vaid) Then
                Return nullUserestHolder
            End If

            ' The name has no assembly qualification, and throwOnError is True. A listed id with
            ' no matching class raises an exception instead of returning Nothing.
            Dim t As Type = Type.GetType("WELVALIA.CommonClass.hum_userest.UserestHolder_" & vaid.ToString, True)
            Dim args() As Object = {uid, sdate, vacationInfo}
            Return Activator.CreateInstance(t, args)
        End Function

        Protected MustOverride Function GetDataTable(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable

        Protected MustOverride Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable

        Protected m_List As New ArrayList
        ''' <summary>
        ''' Reorders m_List by each item's UsedEndDate. Each UsedEndDate read builds new RestLimit
        ''' and ClassUserData objects, so sorting costs one computation per item.
        ''' </summary>
        Protected Sub SortList()
            Dim dt As New DataTable
            dt.Columns.Add("humnt_id")
            dt.Columns.Add("usedEndDate", GetType(String))

            For Each item As IUserestItem In m_List
                Dim dr As DataRow = dt.NewRow
                dr("humnt_id") = item.Noteid
                dr("usedEndDate") = HumanlyUtility.DbAutoDatetime(item.UsedEndDate)
                dt.Rows.Add(dr)
            Next

            ' The sort column is String, so rows are ordered by the formatted text from
            ' DbAutoDatetime, not by date value. A blank filter keeps every row.
            Dim drs As DataRow() = dt.Select(" ", "usedEndDate asc")
            Dim newdt As DataTable = dt.Clone
            newdt.Rows.Clear()
            For Each dr As DataRow In drs
                newdt.ImportRow(dr)
            Next

            Dim al As New ArrayList

            ' Items are found again by note id. If two items share an id, both rows resolve to the
            ' first one, and the second item drops out of the new list.
            For Each dr As DataRow In newdt.Rows
                Dim item As IUserestItem = Me.GetList(dr("humnt_id"))
                Utility.EZFn.DeBugWrite("item.Noteid=" & item.Noteid & " item.Sdatetime=" & item.Sdatetime & " item.UsedEndDate=" & item.UsedEndDate)
                If Not item Is Nothing Then
                    al.Add(item)
                End If
            Next

            m_List = al
        End Sub

        ''' <summary>
        ''' Linear search that returns the first item with the given note id, or Nothing when none
        ''' matches.
        ''' </summary>
        Private ReadOnly Property GetList(ByVal noteId As Integer) As IUserestItem
            Get
                For Each item As IUserestItem In m_List

                    If item.Noteid = noteId Then Return item
                Next

                Return Nothing
            End Get

        End Property


        ''' <summary>
        ''' Index straight into m_List; an index outside 0 to Count-1 throws.
        ''' </summary>
        Public ReadOnly Property Items(ByVal index As Integer) As IUserestItem
            Get
                Return m_List(index)
            End Get

        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        ''' <summary>
        ''' -1 marks "not yet computed". All four totals are filled together by ProcessAdd on the
        ''' first read of any one, so later changes to m_List or to item totals are not reflected.
        ''' </summary>
        Private m_Total As Integer = -1
        Public ReadOnly Property Total() As Integer
            Get
                If m_Total = -1 Then
                    ProcessAdd()
                End If
                Return m_Total
            End Get
        End Property


        Private m_UsedRest As Integer = -1
        Public ReadOnly Property UsedRest() As Integer
            Get
                If m_UsedRest = -1 Then
                    ProcessAdd()
                End If


                Return m_UsedRest
            End Get
        End Property


        Private m_Remnant As Integer = -1
        Public ReadOnly Property Remnant() As Integer
            Get
                If m_Remnant = -1 Then
                    ProcessAdd()
                End If

                Return m_Remnant

            End Get
        End Property

        Private m_PureRemnant As Integer = -1

        Public ReadOnly Property PureRemnant() As Integer
            Get
                If m_PureRemnant = -1 Then
                    ProcessAdd()
                End If
                Return m_PureRemnant
            End Get
        End Property

        ''' <summary>
        ''' Sums all items in one pass. Remnant keeps negative remnants, while PureRemnant adds only
        ''' positive ones. Items with remnants 30 and -10 give Remnant 20 and PureRemnant 30. A sum
        ''' that comes out exactly -1 looks uncomputed and is recalculated on every read.
        ''' </summary>
        Private Sub ProcessAdd()
            m_PureRemnant = 0
            m_Total = 0
            m_Remnant = 0
            m_UsedRest = 0
            For i As Integer = 0 To Count - 1

                m_Total += Items(i).Total
                m_Remnant += Items(i).Remnant
                m_UsedRest += Items(i).RestedUsed
                Utility.EZFn.DeBugWrite("Items(i).Noteid=" & Items(i).Noteid & "Items(i).Sdatetime=" & Items(i).Sdatetime & "Items(i).Edatetime=" & Items(i).Edatetime)
                Utility.EZFn.DeBugWrite("Items(i).Total=" & Items(i).Total)
                Utility.EZFn.DeBugWrite("Items(i).Remnant=" & Items(i).Remnant)
                Utility.EZFn.DeBugWrite("Items(i).RestedUsed=" & Items(i).RestedUsed)
                If Items(i).Remnant > 0 Then
                    m_PureRemnant += Items(i).Remnant
                End If
            Next

        End Sub

        ''' <summary>
        ''' Takes applMins from items in list order, skipping items with no remnant. Remnants of
        ''' 120, 0 and 90 with applMins 150 give rows of 120 and 30. An amount larger than all
        ''' remnants leaves the excess unrecorded.
        ''' </summary>
        Public Overridable Function GetHumUseRestDatatable(ByVal applMins As Integer) As DataTable

            Dim dt As New DataTable
            dt.Columns.Add("fromid")
            dt.Columns.Add("range")
            dt.Columns.Add("days")
            For i As Integer = 0 To Count - 1
                If Items(i).Remnant <= 0 Then
                    Continue For
                End If
                ' Takes the whole remnant when the remaining request covers it, otherwise only
                ' what is left. With applMins 0, the first positive item still gets a row of 0
                ' before the loop exits.
                If applMins >= Items(i).Remnant Then

                    InsertNewRow(dt, Items(i), Items(i).Remnant)
                    applMins -= Items(i).Remnant
                Else
                    InsertNewRow(dt, Items(i), applMins)
                    applMins = 0
                End If

                If applMins = 0 Then
                    Exit For
                End If

            Next
            Return dt
        End Function

        ''' <summary>
        ''' The range column holds start and end joined by "&lt;br&gt;" for HTML display; the days
        ''' column receives the amount taken from this item.
        ''' </summary>
        Private Sub InsertNewRow(ByRef dt As DataTable, ByVal item As IUserestItem, ByVal hours As Integer)
            Dim dr As DataRow = dt.NewRow
            dr.BeginEdit()
            dr("fromid") = item.Noteid
            dr("range") = HumanlyUtility.DbAutoDatetime(item.Sdatetime) & "<br>" & HumanlyUtility.DbAutoDatetime(item.Edatetime)
            dr("days") = hours
            dr.EndEdit()
            dt.Rows.Add(dr)
        End Sub

        ''' <summary>
        ''' Same allocation as GetHumUseRestDatatable, written as XML attributes. When the request
        ''' is fully covered, it returns early without the closing entry added below.
        ''' </summary>
        Public Overridable Function GenerateHumUseRest(ByVal applMins As Integer) As String
            Dim xp As New Utility.XmlParameter("root")
            For i As Integer = 0 To Count - 1
                If Items(i).Remnant <= 0 Then
                    Continue For
                End If
                xp.AddParam()
                xp.AddParamValue("fromid", Items(i).Noteid, Utility.XmlParameterElementMode.Attribute)

                If applMins >= Items(i).Remnant Then
                    xp.AddParamValue("days", Items(i).Remnant, Utility.XmlParameterElementMode.Attribute)
                    applMins -= Items(i).Remnant
                    Utility.EZFn.DeBugWrite("NoteId=" & HumanlyUtility.DbAutoDatetime(Items(i).Noteid) & " 時數:" & Items(i).Remnant)
                Else
                    xp.AddParamValue("days", applMins, Utility.XmlParameterElementMode.Attribute)
                    applMins = 0
                    Utility.EZFn.DeBugWrite("NoteId=" & HumanlyUtility.DbAutoDatetime(Items(i).Noteid) & " 時數:" & applMins)
                End If

                ' Returns as soon as the request is used up, so later items are not visited.
                If applMins = 0 Then
                    Return xp.InnerXml
                End If
            Next
            ' Reached only when the request was not fully covered, including when no item has a
            ' positive remnant. The -1/0 entry marks that case, so remnants 60 and 40 with
            ' applMins 200 give 60, 40, then -1/0.
            xp.AddParam()
            xp.AddParamValue("fromid", "-1", Utility.XmlParameterElementMode.Attribute)
            xp.AddParamValue("days", "0", Utility.XmlParameterElementMode.Attribute)

            Return xp.InnerXml
        End Function

        ''' <summary>
        ''' Returns the scalar that AwayApplHolder_4 gives for the note. CalHumNoteDetailValidAllow
        ''' compares it with the item's Total.
        ''' </summary>
        Protected Function GetSumHumndAllow(ByVal humntId As Integer) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.AwayAppl.AwayApplHolder_4]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__noteId", humntId)
            Dim rowCount As Integer = db.ExecuteScalar

            Return rowCount
        End Function

        ''' <summary>
        ''' Returns the scalar that AwayApplHolder_3 gives for the note within the given date range.
        ''' </summary>
        Protected Function GetValidAllow(ByVal noteId As Integer, ByVal sdt As DateTime, ByVal edt As DateTime) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.AwayAppl.AwayApplHolder_3]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__noteId", noteId)
            db.ParametersAdd("@__sdate", sdt)
            db.ParametersAdd("@__edate", edt)
            Dim rowCount As Integer = db.ExecuteScalar

            Return rowCount
        End Function

        ''' <summary>
        ''' Runs only when the application setting is "1", and only for items that are not extended.
        ''' It lowers an item's Total to the amount valid within sdate and edate. Totals read
        ''' earlier through the cached sums are not updated.
        ''' </summary>
        Protected Overridable Sub CalHumNoteDetailValidAllow(ByVal sdate As Date, ByVal edate As Date)
            If Me.IsGetHumNoteDetailValidAllow Then
                For Each iui As IUserestItem In m_List
                    Utility.EZFn.DeBugWrite("iui.IsExtend=" & iui.IsExtend)
                    If Not iui.IsExtend Then
                        Utility.EZFn.DeBugWrite("sdate=" & sdate)
                        Utility.EZFn.DeBugWrite("edate=" & edate)
                        Utility.EZFn.DeBugWrite("iui.Noteid=" & iui.Noteid)
                        Utility.EZFn.DeBugWrite("Me.GetValidAllow(iui.Noteid, sdate, edate)=" & Me.GetValidAllow(iui.Noteid, sdate, edate))
                        Utility.EZFn.DeBugWrite("GetSumHumndAllow(iui.Noteid)=" & GetSumHumndAllow(iui.Noteid))
                        Utility.EZFn.DeBugWrite("iui.Total=" & iui.Total)

                        ' The item is adjusted only when the note-wide sum equals its current
                        ' Total.
                        If GetSumHumndAllow(iui.Noteid) = iui.Total Then
                            Dim validAllow As Integer = Me.GetValidAllow(iui.Noteid, sdate, edate)
                            ' An item already partly used keeps its full Total. With Total 480 and
                            ' valid 240, an unused item drops to 240, while one with 60 used stays
                            ' at 480.
                            If iui.RestedUsed > 0 Then
                                validAllow = iui.Total
                            End If
                            iui.Total = System.Math.Min(validAllow, iui.Total)

                        End If
                        Utility.EZFn.DeBugWrite("Real iui.Total=" & iui.Total)
                    End If

                Next
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Base for one item. The subclass supplies the identifying and date properties, presumably
    ''' from m_Row. Remnant and RestedUsed are computed here from Total and a database lookup.
    ''' </summary>
    Public MustInherit Class IUserestItem
        Protected m_Row As DataRow
        Public MustOverride ReadOnly Property Noteid() As Integer
        Public MustOverride ReadOnly Property Uid() As Integer
        Public MustOverride Property Total() As Integer
        Public MustOverride ReadOnly Property Sdatetime() As DateTime
        Public MustOverride ReadOnly Property Edatetime() As DateTime
        Public MustOverride ReadOnly Property IsExtend() As Boolean
        Public MustOverride ReadOnly Property Vaid() As Integer

        ''' <summary>
        ''' Reads the used amount for this note from the stored procedure and converts the scalar
        ''' with GenericDb.CastType.
        ''' </summary>
        Protected Function GetRestedMins() As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.Overtime.OvrecordItem_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__noteid", Noteid)
            Return GenericDb.CastType(db.ExecuteScalar, CastType.Integer)
        End Function

        Public Sub New(ByVal row As DataRow)
            m_Row = row
        End Sub

        ''' <summary>
        ''' Recomputed on every read from the item's type id, start time, the user's post id and the
        ''' note id. No value is cached, which SortList relies on paying once per item.
        ''' </summary>
        Public Overridable ReadOnly Property UsedEndDate() As DateTime
            Get
                Dim rl As New RestLimit(Vaid)
                Dim cud As New dayoff.ClassUserData(Uid)
                Return rl.GetLimitDate(Sdatetime, cud.Postid, Noteid)
            End Get
        End Property

        ''' <summary>
        ''' Remnant can go negative when more has been used than the Total allows; callers filter
        ''' with &lt;= 0 or &gt; 0.
        ''' </summary>
        Public ReadOnly Property Remnant() As Integer
            Get
                Return Total - RestedUsed
            End Get
        End Property

        ''' <summary>
        ''' -1 means "not yet queried". The first RestedUsed read queries the database once, and the
        ''' result is reused unless it is itself -1.
        ''' </summary>
        Private m_restedUsed As Integer = -1
        Public ReadOnly Property RestedUsed() As Integer
            Get
                If m_restedUsed = -1 Then m_restedUsed = GetRestedMins()
                Return m_restedUsed
            End Get
        End Property
    End Class

End Namespace
#End Region
