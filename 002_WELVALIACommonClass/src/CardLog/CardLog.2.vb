' Collects the distinct employee-days whose attendance needs reprocessing, gives out the class
' sets for each, and provides the leave/overtime note minutes checked against those class sets.
' DistinctCardlog does all of its database work in its constructor. It reads pending card-log rows
' and, if a setting allows, recent work-record rows. It expands each new uid/day into CardlogItem
' entries for that day and the day before. It keeps the card serials so UpdateProcessed can send
' them back later. HumNoteDetail must have Initialize called before IsCrossNoon or its minute
' totals mean anything. HumNoteDetailVaid only changes the query that supplies the rows.
Namespace CardLog

Public Class DistinctCardlog

    Private __classset As hum_classset.HumClasssetSingleton
    ''' <summary>
    ''' Set of days already expanded, keyed "uid@yyyy-MM-dd" with the time of day dropped, so two
    ''' punches on the same day give one key.
    ''' </summary>
    Private __ht As Hashtable
    ''' <summary>
    ''' CardlogItem entries in insertion order; one uid/day may add several entries, one per class
    ''' set id on that day and on the previous day.
    ''' </summary>
    Private __list As ArrayList

    ''' <summary>
    ''' Holds one serial for every card-log row read, including rows whose day was already present;
    ''' UpdateProcessed sends it.
    ''' </summary>
    Private __xml As Utility.XmlParameter


    ''' <summary>
    ''' Field initializers run before the constructor body, so both settings are loaded before
    ''' ProcessAction reads them.
    ''' </summary>
    Protected ProcessHumwkrecordMaxCount As Integer = Param.Current.Application("UpdateWkrecord.ProcessHumwkrecordMaxCount")
    Protected ProcessHumWkrecordPreDays As Integer = Param.Current.Application("UpdateWkrecord.ProcessHumWkrecordPreDays")


    Public Sub New()
        __classset = hum_classset.HumClasssetSingleton.GetSingleton
        __ht = New Hashtable()
        __list = New ArrayList()
        ' Creating an instance queries the database; __xml exists only after this call, which
        ' UpdateProcessed relies on.
        ProcessAction()
    End Sub
    Protected Function GetProcessCardLog() As DataTable
        Dim dbG As Db.GenericDb = Db.GenericDb.GetDbInstance
        dbG.NewCommand("dcard")
        dbG.CommandText = "[WELVALIA.CommonClass.CardLog.DistinctCardlog_1]"
        dbG.CommandType = CommandType.StoredProcedure

        Return dbG.GetDataTable("")
    End Function
    Protected Function GetProcessHumWkrecord() As DataTable
        Dim dbG As Db.GenericDb = Db.GenericDb.GetDbInstance
        dbG.NewCommand("humanly")
        dbG.CommandText = "[WELVALIA.CommonClass.CardLog.DistinctCardlog_3]"
        dbG.CommandType = CommandType.StoredProcedure
        ' Look-back window in days for the work-record query, taken from application settings.
        dbG.ParametersAdd("@__processHumWkrecordPreDays", ProcessHumWkrecordPreDays)

        Return dbG.GetDataTable("")
    End Function
    Private Sub ProcessAction()
        Dim cardTable As DataTable = GetProcessCardLog()

        __xml = New Utility.XmlParameter("root")
        ' The serial is recorded before the duplicate check, so rows whose day is skipped are
        ' still sent by UpdateProcessed.
        For Each r As DataRow In cardTable.Rows
            __xml.AddParam()
            __xml.AddParamValue("crdcl_serial", CStr(r("crdcl_serial")), Utility.XmlParameterElementMode.Attribute)
            If Me.Contains(CType(r("crdcl_uid"), Integer), CType(r("crdcl_signtime"), Date)) = False Then
                Me.AddItem(CType(r("crdcl_uid"), Integer), CType(r("crdcl_signtime"), Date).Date)
            End If
        Next

        ' The work-record pass runs only when this setting is exactly "1".
        If Param.Current.Application("WholeAnomalyNotific.IsRefAbnormalStatus") = "1" Then
            Dim _table As DataTable = Me.GetProcessHumWkrecord
            For Each _row As DataRow In _table.Rows
                ' Raw field values are passed here; Contains converts them to Integer and Date
                ' implicitly.
                If Me.Contains(_row("humwr_uid"), _row("humwr_date")) = False Then
                    Me.AddItem(CType(_row("humwr_uid"), Integer), CType(_row("humwr_date"), Date).Date)
                End If
                ' The cap is checked after each row against the whole list, card-log entries
                ' included. One row can add several items, so the count can pass the cap. For
                ' example, a cap of 100 with 98 items, then a row adding 4 items, stops the loop
                ' at 102.
                If __list.Count >= ProcessHumwkrecordMaxCount Then
                    Exit For
                End If
            Next
        End If


    End Sub


    ''' <summary>
    ''' Records only the given day's key; entries for the previous day are added without marking
    ''' that day.
    ''' </summary>
    Private Sub AddItem(ByVal uid As Integer, ByVal dated As Date)
        __ht(uid & "@" & dated.ToString("yyyy-MM-dd")) = True
        Dim classsetids() As Integer = humanly.HumanlyUtility.GetHumWkrecordClasssetids(uid, dated)
        Dim classsetids_2() As Integer = humanly.HumanlyUtility.GetHumWkrecordClasssetids(uid, dated.AddDays(-1))
        Cron.CronUtility.DebugLog("WELVALIA.CronService.UpdateWkrecord", "uid=" & uid & " dated" & dated)

        For Each classsetid As Integer In classsetids
            Cron.CronUtility.DebugLog("WELVALIA.CronService.UpdateWkrecord", "uid=" & uid & " dated=" & dated & " classsetid=" & classsetid)
            ' Each id is resolved through the class set singleton into the struct stored on the
            ' item.
            __list.Add(New CardlogItem(uid, dated, __classset.Item(classsetid)))
        Next
        For Each classsetid As Integer In classsetids_2
            __list.Add(New CardlogItem(uid, dated.AddDays(-1), __classset.Item(classsetid)))
        Next


    End Sub
    ''' <summary>
    ''' Uses the same key format as AddItem, so any time on the same calendar day for the same uid
    ''' counts as present.
    ''' </summary>
    Private Function Contains(ByVal uid As Integer, ByVal dated As Date) As Boolean
        Dim key As String = uid & "@" & dated.ToString("yyyy-MM-dd")
        If __ht.ContainsKey(key) Then
            Return True
        End If

        Return False
    End Function
    Public ReadOnly Property Count() As Integer
        Get
            Return __list.Count
        End Get
    End Property
    ''' <summary>
    ''' Zero-based position in insertion order; an index outside 0 to Count-1 raises the ArrayList's
    ''' range exception.
    ''' </summary>
    Default Public ReadOnly Property Items(ByVal index As Integer) As CardlogItem
        Get
            Return __list.Item(index)
        End Get
    End Property
    ''' <summary>
    ''' Sends the collected serials as XML and returns the affected-row count from ExecuteNonQuery.
    ''' If no card rows were read, the XML root has no children.
    ''' </summary>
    Public Function UpdateProcessed() As Integer

        Dim dbG As Db.GenericDb = Db.GenericDb.GetDbInstance
        dbG.NewCommand("dcard")

        dbG.CommandText = "[WELVALIA.CommonClass.CardLog.DistinctCardlog_2]"
        dbG.CommandType = CommandType.StoredProcedure
        dbG.ParametersAdd("@__xml", __xml.InnerXml)

        Return dbG.ExecuteNonQuery

    End Function

End Class
''' <summary>
''' Read-only record of one user, one day and one class set, filled only through the constructor.
''' </summary>
Public Class CardlogItem

    Private __uid As Integer
    Private __dated As Date
    Private __classset As hum_classset.HumClasssetStruct
    Public ReadOnly Property Uid() As Integer
        Get
            Return __uid
        End Get
    End Property
    Public ReadOnly Property Dated() As Date
        Get
            Return Me.__dated
        End Get
    End Property
    Public ReadOnly Property Classset() As hum_classset.HumClasssetStruct
        Get
            Return Me.__classset
        End Get
    End Property
    Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classset As hum_classset.HumClasssetStruct)
        Me.__uid = uid
        Me.__dated = dated
        Me.__classset = classset
    End Sub

End Class

''' <summary>
''' Loads every num-to-code pair once at construction; Hashtable.Add throws if the query returns the
''' same num twice.
''' </summary>
Public Class Dutycode

    Private m_ht As Hashtable
    Public Sub New()

        Dim dbG As Db.GenericDb = Db.GenericDb.GetDbInstance()

        dbG.NewCommand("dcard")
        dbG.CommandType = CommandType.StoredProcedure
        dbG.CommandText = "[WELVALIA.CommonClass.CardLog.Dutycode_1]"

        Dim dt As DataTable = dbG.GetDataTable("")
        m_ht = New Hashtable()
        For Each r As DataRow In dt.Rows
            m_ht.Add(r("cardlt_num"), r("cardlt_code"))
        Next

    End Sub
    Default Public ReadOnly Property Items(ByVal num As Integer) As String
        Get
            ' An unknown num yields an empty string instead of an error.
            If m_ht.ContainsKey(num) = False Then Return ""
            Return m_ht.Item(num)
        End Get
    End Property

End Class

''' <summary>
''' 取得申請單各項參數原始資料
''' </summary>
''' <remarks></remarks>
Public Class HumNoteDetail

    ''' <summary>
    ''' Supplies the sign window used by the query and the morning/afternoon windows used to split
    ''' minutes.
    ''' </summary>
    Protected ClassSet As hum_classset.HumClasssetStructWrap

    Private DetailTable As DataTable

    ''' <summary>
    ''' Running totals built by Initialize and never reset, so calling Initialize twice adds every
    ''' row again.
    ''' </summary>
    Public AmOutPs As Integer = 0
    Public PmOutPs As Integer = 0
    Protected Uid As Integer

    ''' <summary>
    ''' Earliest start among the detail rows, kept as the row's text; stays empty when there are no
    ''' rows.
    ''' </summary>
    Private __minSdateTime As String
    Public Property MinSdateTime() As String
        Get
            Return Me.__minSdateTime
        End Get
        Set(ByVal value As String)
            Me.__minSdateTime = value
        End Set
    End Property
    Private __maxEdateTime As String
    Public Property MaxEdateTime() As String
        Get
            Return Me.__maxEdateTime
        End Get
        Set(ByVal value As String)
            Me.__maxEdateTime = value
        End Set
    End Property
    ''' <summary>
    ''' Sum of end minus start for each row, by clock time rather than humnd_total.
    ''' </summary>
    Private __SEDatetimeTotalMins As Integer = 0
    Public Property SEDatetimeTotalMins() As Integer
        Get
            Return Me.__SEDatetimeTotalMins
        End Get
        Set(ByVal value As Integer)
            Me.__SEDatetimeTotalMins = value
        End Set
    End Property

    Public Sub New(ByVal uid As Integer, ByVal classSet As hum_classset.HumClasssetStructWrap)
        Me.ClassSet = classSet
        Me.Uid = uid

    End Sub
    ''' <summary>
    ''' A row counts when it starts no later than the morning end and ends no earlier than the
    ''' afternoon start. With 12:00 and 13:00, a row from 09:00 to 14:00 gives True and one from
    ''' 09:00 to 12:30 does not. DetailTable is set only by Initialize.
    ''' </summary>
    Public Function IsCrossNoon() As Boolean
        For Each r As DataRow In DetailTable.Rows
            If CDate(r("humnd_sdatetime")) > ClassSet.AmetDatetime Then Continue For
            If CDate(r("humnd_edatetime")) < ClassSet.PmstDatetime Then Continue For
            Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Base query: all note details for the uid inside the class set's sign start/end window; the
    ''' subclass narrows it.
    ''' </summary>
    Protected Overridable Function GetHumNoteDetail() As DataTable

        Dim dbG As Db.GenericDb = Db.GenericDb.GetDbInstance()
        dbG.NewCommand("humanly")
        dbG.CommandText = "[WELVALIA.CommonClass.CardLog.CardLogProcessorBase_3]"
        dbG.CommandType = CommandType.StoredProcedure
        dbG.ParametersAdd("@__uid", Me.Uid)
        dbG.ParametersAdd("@__sdatetime", Me.ClassSet.SignstartDatetime)
        dbG.ParametersAdd("@__edatetime", Me.ClassSet.SignendDatetime)

        Utility.EZFn.DeBugWrite("WELVALIA.CommonClass.CardLog.CardLogProcessorBase_3傳入參數")
        Utility.EZFn.DeBugWrite("@__uid=" & Me.Uid)
        Utility.EZFn.DeBugWrite("@__sdatetime=" & Me.ClassSet.SignstartDatetime)
        Utility.EZFn.DeBugWrite("@__edatetime=" & Me.ClassSet.SignendDatetime)


        Return dbG.GetDataTable("")
    End Function
    Public Sub Initialize()


        Me.DetailTable = Me.GetHumNoteDetail()

        Dim sdatetime As String = ""
        Dim edatetime As String = ""

        For Each r As DataRow In Me.DetailTable.Rows
            sdatetime = r("humnd_sdatetime")
            edatetime = r("humnd_edatetime")

            ' The first row seeds both bounds, and later rows widen them; each comparison parses
            ' the stored strings with CDate.
            If String.IsNullOrEmpty(Me.MinSdateTime) Then
                Me.MinSdateTime = sdatetime
            End If
            If String.IsNullOrEmpty(Me.MaxEdateTime) Then
                Me.MaxEdateTime = edatetime
            End If


            If CDate(Me.MinSdateTime) > CDate(sdatetime) Then
                Me.MinSdateTime = sdatetime
            End If
            If CDate(Me.MaxEdateTime) < CDate(edatetime) Then
                Me.MaxEdateTime = edatetime
            End If

            Dim tmp_nt_amet_datetime As Date = ClassSet.NtametDatetime
            ' When IsToElpmet is -1, the morning window ends at the later of the two morning end
            ' times.
            If ClassSet.IsToElpmet = -1 Then
                tmp_nt_amet_datetime = Utility.TimeCalculate.Greatest_datetime(ClassSet.ElametDatetime, ClassSet.NtametDatetime)
            End If

            ' Morning minutes are the row's overlap with the morning window, capped by
            ' humnd_total. For a 08:00–12:00 window and a row from 10:00 to 15:00 with a total of
            ' 240, the overlap is 120, so the value is 120.
            Dim tmp_amoutps As Integer = Math.Min(r("humnd_total"), Utility.TimeCalculate.GetRangeMinutes(ClassSet.NtamstDatetime, tmp_nt_amet_datetime, _
                                                                        r("humnd_sdatetime"), r("humnd_edatetime")))
            ' The amount added is further capped at the class set's morning minimum, NtAminps.
            Me.AmOutPs += Math.Min(tmp_amoutps, ClassSet.NtAminps)


            Dim tmp_nt_pmet_datetime As Date = ClassSet.NtpmetDatetime
            Dim tmp_pmoutps As Integer = Math.Min(r("humnd_total"), Utility.TimeCalculate.GetRangeMinutes(ClassSet.NtpmstDatetime, tmp_nt_pmet_datetime, _
                                                                        r("humnd_sdatetime"), r("humnd_edatetime")))
            ' The afternoon takes the larger of its own overlap and the total minus the morning
            ' minutes counted, so morning excess rolls over. For a row from 08:00 to 10:00 with a
            ' total of 120 and NtAminps of 60, the morning gets 60 and the afternoon gets max(0,
            ' 60) = 60.
            Me.PmOutPs += Math.Max(tmp_pmoutps, r("humnd_total") - Math.Min(tmp_amoutps, ClassSet.NtAminps))

            ' TotalMinutes is a Double; assigning the sum to the Integer property rounds it.
            SEDatetimeTotalMins += CDate(r("humnd_edatetime")).Subtract(CDate(r("humnd_sdatetime"))).TotalMinutes


            Utility.EZFn.DeBugWrite("classset")
            Utility.EZFn.DeBugWrite("ClassSet.IsToElpmet=" & ClassSet.IsToElpmet)
            Utility.EZFn.DeBugWrite("ClassSet.NtamstDatetime=" & ClassSet.NtamstDatetime)
            Utility.EZFn.DeBugWrite("ClassSet.NtametDatetime=" & ClassSet.NtametDatetime)
            Utility.EZFn.DeBugWrite("ClassSet.ElametDatetime=" & ClassSet.ElametDatetime)


            Utility.EZFn.DeBugWrite("humnd_sdatetime:" & r("humnd_sdatetime"))
            Utility.EZFn.DeBugWrite("humnd_edatetime:" & r("humnd_edatetime"))
            Utility.EZFn.DeBugWrite("amoutps:" & tmp_amoutps)
            ' Logs the total minus the uncapped morning minutes, which can differ from what was
            ' added to PmOutPs.
            Utility.EZFn.DeBugWrite("pmoutps:" & (r("humnd_total") - tmp_amoutps))
            Utility.EZFn.DeBugWrite("humnd_total:" & r("humnd_total"))
            Utility.EZFn.DeBugWrite("tmp_amoutps:" & tmp_amoutps)


        Next
        Utility.EZFn.DeBugWrite("AmOutPs=" & Me.AmOutPs)
        Utility.EZFn.DeBugWrite("PmOutPs=" & Me.PmOutPs)

    End Sub
    ''' <summary>
    ''' Compares against ClassSet.ClassSetObj.Ntaminps, not the wrapper's NtAminps used as the cap
    ''' in Initialize.
    ''' </summary>
    Public ReadOnly Property AmOutComplete() As Boolean
        Get
            '出半天時數是否足?
            If Me.AmOutPs < ClassSet.ClassSetObj.Ntaminps Then Return False

            Return True
        End Get
    End Property
    Public ReadOnly Property PmOutComplete() As Boolean
        Get
            ' Each read builds new holiday and schedule objects.
            Dim hhc As humanly.HumHolidayClass = New humanly.HumHolidayClass(ClassSet.NtpmstDatetime, ClassSet.NtpmetDatetime)
            Utility.EZFn.DeBugWrite("例假日時數hhc.GetHolidayMins(Me.Uid):" & hhc(Me.Uid, False).ToString)

            Dim classetPminps As Integer = ClassSet.ClassSetObj.Ntpminps

            ' The required minutes start from Ntpminps, subtract holiday minutes in the afternoon
            ' window, then apply the schedule's plus and minus minutes. For example, 240 − 60 + 30
            ' − 0 = 210, so a PmOutPs of 200 returns False.
            classetPminps = classetPminps - hhc(Me.Uid, False)

            Dim clssetObj As hum_classset.ClasssetSchedule
            clssetObj = New hum_classset.ClasssetSchedule(Uid, ClassSet)

            Utility.EZFn.DeBugWrite("下半天增時數" & clssetObj.PminpsPlusMinutes)
            Utility.EZFn.DeBugWrite("下半天減時數" & clssetObj.PminpsMinusMinutes)
            classetPminps += clssetObj.PminpsPlusMinutes
            classetPminps -= clssetObj.PminpsMinusMinutes

            Utility.EZFn.DeBugWrite("PmOutPs=" & Me.PmOutPs)
            Utility.EZFn.DeBugWrite("classetPminps=" & classetPminps)

            '出半天時數是否足?
            If Me.PmOutPs < classetPminps Then Return False

            Return True
        End Get
    End Property


End Class
''' <summary>
''' 依請單類別取得請假單/加班單的各項時數
''' </summary>
''' <remarks></remarks>
Public Class HumNoteDetailVaid
    Inherits HumNoteDetail

    Protected VaidValue As String = ""
    Public Sub New(ByVal uid As Integer, ByVal classSet As hum_classset.HumClasssetStructWrap, ByVal vaid As String)
        MyBase.New(uid, classSet)
        VaidValue = vaid
    End Sub
    ''' <summary>
    ''' Same uid and sign window as the base query plus the category filter; the debug labels reuse
    ''' the base procedure's name.
    ''' </summary>
    Protected Overrides Function GetHumNoteDetail() As System.Data.DataTable
        Dim dbG As Db.GenericDb = Db.GenericDb.GetDbInstance()
        dbG.NewCommand("humanly")
        dbG.CommandText = "[WELVALIA.CommonClass.CardLog.HumNoteDetailVaid_1]"
        dbG.CommandType = CommandType.StoredProcedure
        dbG.ParametersAdd("@__uid", Me.Uid)
        dbG.ParametersAdd("@__sdatetime", Me.ClassSet.SignstartDatetime)
        dbG.ParametersAdd("@__edatetime", Me.ClassSet.SignendDatetime)
        dbG.ParametersAdd("@__vaid", Me.VaidValue)


        Utility.EZFn.DeBugWrite("WELVALIA.CommonClass.CardLog.CardLogProcessorBase_3傳入參數")
        Utility.EZFn.DeBugWrite("@__uid=" & Me.Uid)
        Utility.EZFn.DeBugWrite("@__sdatetime=" & Me.ClassSet.SignstartDatetime)
        Utility.EZFn.DeBugWrite("@__edatetime=" & Me.ClassSet.SignendDatetime)


        Return dbG.GetDataTable("")
    End Function
End Class

End Namespace
