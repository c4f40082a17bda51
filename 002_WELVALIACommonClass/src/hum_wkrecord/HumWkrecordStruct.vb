' Loads one employee's work record for a given day and answers scheduling questions from it. The
' uid-and-day constructor runs a stored procedure and keeps only the first returned row. Every
' humwr_ accessor reads that row. The derived time properties add the record's class-set offsets
' to WorkDate. The three shared checks build records for the day before, the day itself and the
' day after, and test overtime or clock times against each day's windows. When a day has no
' record, the windows come from the user's default class set in ClassUserData, and vacation days
' are skipped or short-circuit depending on the check.
Imports System.Data.SqlClient
Imports System.Math
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db
Imports System
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.dayoff

Namespace hum_wkrecord
    ''' <summary>
    ''' Has two construction modes. From a DataRow, WorkDate is today. From uid and day, the row is
    ''' looked up and may be absent, in which case HaveData is False and most accessors cannot be
    ''' used.
    ''' </summary>
    Public Class HumWkrecordStruct
#Region "Static"
        ''' <summary>
        ''' The single work-record row, or Nothing when the lookup returned no rows. Every humwr_
        ''' and humcs_ accessor dereferences it without checking.
        ''' </summary>
        Private dr As DataRow
        ''' <summary>
        ''' The anchor date that every derived DateTime adds its class-set TimeSpan to. Changing it
        ''' through WorkDate shifts Amsdt, Pmedt, Signstart and the rest together.
        ''' </summary>
        Private _Workdate As DateTime
        Private m_RowCount As Integer
        ''' <summary>
        ''' Set only by the uid-and-day constructor. IsSchedule uses it when no row was found,
        ''' because Uid cannot be read without a row.
        ''' </summary>
        Private UidValue As Integer
        ''' <summary>
        ''' -1 means the card number has not been cached yet. Cardnum reads the column lazily the
        ''' first time and stores the result here.
        ''' </summary>
        Protected CardnumValue As Integer = -1
#End Region
        ''' <summary>
        ''' Wraps an existing row without querying. WorkDate defaults to today, so derived times are
        ''' anchored to today unless WorkDate is set afterwards.
        ''' </summary>
        Public Sub New(ByVal dr As DataRow)
            Me.dr = dr
            _Workdate = Date.Today
        End Sub
        ''' <summary>
        ''' Queries the work record of uid for day. A missing record is not an error; it leaves dr
        ''' as Nothing and RowCount as 0.
        ''' </summary>
        Public Sub New(ByVal uid As Integer, ByVal day As DateTime)
            UidValue = uid
            ' Only the date part is kept, so a day of 14:30 still yields derived times measured
            ' from midnight.
            _Workdate = day.Date
            Dim c As GenericDb
            c = GenericDb.GetDbInstance

            c.NewCommand("humanly")
            c.CommandText = "[WELVALIA.CommonClass.hum_wkrecord.HumWkrecordStruct_1]"
            c.CommandType = CommandType.StoredProcedure

            c.ParametersAdd("@__uid", uid)
            ' The parameter gets day with whatever time it carries, while WorkDate was stripped to
            ' midnight. Every caller in this class passes a midnight value, so the two agree
            ' there.
            c.ParametersAdd("@__day", day)

            Dim dt As DataTable = c.GetDataTable("")

            ' Only the first row is used. With three rows, RowCount is 3 but the second and third
            ' rows are never read.
            m_RowCount = dt.Rows.Count
            If m_RowCount = 0 Then
                Return
            Else
                dr = dt.Rows(0)
            End If
        End Sub
        ''' <summary>
        ''' Reports the number of rows the lookup returned. It is writable, and writing it has no
        ''' effect on dr.
        ''' </summary>
        Public Overloads Property RowCount() As Integer
            Get
                Return m_RowCount
            End Get
            Set(ByVal value As Integer)
                m_RowCount = value
            End Set
        End Property
        ''' <summary>
        ''' Setting this moves every derived window without touching the row.
        ''' </summary>
        Public Overloads Property WorkDate() As DateTime
            Get
                Return _Workdate
            End Get
            Set(ByVal value As DateTime)
                _Workdate = value
            End Set
        End Property
        ''' <summary>
        ''' 只用於加班單判定是否在工作時間中
        ''' </summary>
        ''' <remarks>工作時段還是等於上班時段，所以加班單申請時要考慮到刷卡記錄的狀況，可以從HumClassset的設定來思考，先簡單應付，未來再優化。不能讓換身分證紀錄造成多方的困擾。</remarks>
        Public Shared Function InWorkClassset(ByVal uid As Integer, ByVal dt As Date, ByVal sdatetime As DateTime, ByVal edatetime As DateTime) As Boolean
            ' 需判斷加班時間, 若與上班時間重疊則不可加班!!
            Dim prepwk As HumWkrecordStruct = New HumWkrecordStruct(uid, Date.Parse(sdatetime.AddDays(-1).ToString("yyyy-MM-dd") + " 00:00:00"))
            ' Each neighbouring day is rebuilt as a midnight DateTime by formatting and reparsing.
            ' Each constructor call runs the stored procedure, so one check costs three queries.
            ' The dt parameter takes no part in the result.
            Dim pwk As HumWkrecordStruct = New HumWkrecordStruct(uid, Date.Parse(sdatetime.ToString("yyyy-MM-dd") + " 00:00:00"))
            Dim nextpwk As HumWkrecordStruct = New HumWkrecordStruct(uid, Date.Parse(sdatetime.AddDays(1).ToString("yyyy-MM-dd") + " 00:00:00"))
            ' The requested overtime span, tested against each day's work windows below.
            Dim theDateRange As New Utility.DateRange(sdatetime, edatetime)
            ' Supplies the user's default class set, used for any day whose work record is
            ' missing.
            Dim classUserData As New ClassUserData(uid)
            ' A vacation day contributes no windows, so overtime on it never counts as overlapping
            ' here.
            If Not humanly.HumanlyUtility.Isvacation(uid, prepwk.WorkDate) Then
                Utility.EZFn.DeBugWrite("非例假日prepwk.WorkDate=" & prepwk.WorkDate)
                Utility.EZFn.DeBugWrite("prepwk.HaveData=" & prepwk.HaveData)
                ' A record exists, so the windows come from that record's own class set. The
                ' morning window runs from the class start to the morning end. The afternoon
                ' window runs from the afternoon start to PmedtOvertime.
                If prepwk.HaveData Then
                    Utility.EZFn.DeBugWrite(prepwk.WorkDate.ToString("yyyy-MM-dd") + " 班別名稱:" + prepwk.Classset.Name)
                    Utility.EZFn.DeBugWrite(prepwk.AmsdtClass.ToString("yyyy-MM-dd HH:mm:ss"))
                    Utility.EZFn.DeBugWrite(prepwk.Amedt.ToString("yyyy-MM-dd HH:mm:ss"))
                    Utility.EZFn.DeBugWrite(prepwk.Pmsdt.ToString("yyyy-MM-dd HH:mm:ss"))
                    Utility.EZFn.DeBugWrite(prepwk.PmedtOvertime.ToString("yyyy-MM-dd HH:mm:ss"))
                    ' True is returned as soon as either window overlaps, so later days are not
                    ' examined.
                    If theDateRange.IsOverlap(Utility.DateRange.GetDateRange(prepwk.AmsdtClass, prepwk.Amedt), 0) _
                    Or theDateRange.IsOverlap(Utility.DateRange.GetDateRange(prepwk.Pmsdt, prepwk.PmedtOvertime), 0) Then
                        Utility.EZFn.DeBugWrite("非例假日prepwk.WorkDate在上班期間加班")
                        Return True
                    End If
                Else
                    Utility.EZFn.DeBugWrite(prepwk.WorkDate.ToString("yyyy-MM-dd HH:mm:ss"))
                    ' Mirrors the record branch using the default class set. The afternoon end
                    ' subtracts the gap between Amst and AmstSignStart. That difference is
                    ' computed from two times on the same date, so the date cancels and only the
                    ' time-of-day settings matter.
                    If theDateRange.IsOverlap(Utility.DateRange.GetDateRange(prepwk.WorkDate + classUserData.HumClasssetStruct.Amst.CTimeSpan, prepwk.WorkDate + classUserData.HumClasssetStruct.Amet.CTimeSpan), 0) _
                    Or theDateRange.IsOverlap(Utility.DateRange.GetDateRange(prepwk.WorkDate + classUserData.HumClasssetStruct.Pmst.CTimeSpan, prepwk.WorkDate + classUserData.HumClasssetStruct.Pmet.CTimeSpan + -(prepwk.WorkDate + classUserData.HumClasssetStruct.Amst.CTimeSpan - (prepwk.WorkDate + classUserData.HumClasssetStruct.AmstSignStart.CTimeSpan))), 0) Then
                        Return True
                    End If
                End If
            End If
            ' Same test for the overtime's own start date.
            If Not humanly.HumanlyUtility.Isvacation(uid, pwk.WorkDate) Then
                Utility.EZFn.DeBugWrite("非例假日pwk.WorkDate=" & pwk.WorkDate)
                Utility.EZFn.DeBugWrite("pwk.HaveData=" & pwk.HaveData)
                If pwk.HaveData Then
                    Utility.EZFn.DeBugWrite(pwk.WorkDate.ToString("yyyy-MM-dd") + " 班別名稱:" + pwk.Classset.Name)
                    Utility.EZFn.DeBugWrite(pwk.AmsdtClass.ToString("yyyy-MM-dd HH:mm:ss"))
                    Utility.EZFn.DeBugWrite(pwk.Amedt.ToString("yyyy-MM-dd HH:mm:ss"))
                    Utility.EZFn.DeBugWrite(pwk.Pmsdt.ToString("yyyy-MM-dd HH:mm:ss"))
                    Utility.EZFn.DeBugWrite(pwk.PmedtOvertime.ToString("yyyy-MM-dd HH:mm:ss"))
                    If theDateRange.IsOverlap(Utility.DateRange.GetDateRange(pwk.AmsdtClass, pwk.Amedt), 0) _
                    Or theDateRange.IsOverlap(Utility.DateRange.GetDateRange(pwk.Pmsdt, pwk.PmedtOvertime), 0) Then
                        Utility.EZFn.DeBugWrite("非例假日pwk.WorkDate在上班期間加班")
                        Return True
                    End If
                Else
                    Utility.EZFn.DeBugWrite(pwk.WorkDate.ToString("yyyy-MM-dd HH:mm:ss"))
                    ' The offset is computed from prepwk.WorkDate, but as both terms share that
                    ' date it equals Amst minus AmstSignStart, exactly as for the other days.
                    If theDateRange.IsOverlap(Utility.DateRange.GetDateRange(pwk.WorkDate + classUserData.HumClasssetStruct.Amst.CTimeSpan, pwk.WorkDate + classUserData.HumClasssetStruct.Amet.CTimeSpan), 0) _
                    Or theDateRange.IsOverlap(Utility.DateRange.GetDateRange(pwk.WorkDate + classUserData.HumClasssetStruct.Pmst.CTimeSpan, pwk.WorkDate + classUserData.HumClasssetStruct.Pmet.CTimeSpan + -(prepwk.WorkDate + classUserData.HumClasssetStruct.Amst.CTimeSpan - (prepwk.WorkDate + classUserData.HumClasssetStruct.AmstSignStart.CTimeSpan))), 0) Then
                        Return True
                    End If
                End If
            End If
            ' Same test for the day after the overtime start, which catches overtime that runs
            ' into the next day's shift.
            If Not humanly.HumanlyUtility.Isvacation(uid, nextpwk.WorkDate) Then
                Utility.EZFn.DeBugWrite("非例假日nextpwk.WorkDate=" & nextpwk.WorkDate)
                Utility.EZFn.DeBugWrite("nextpwk.HaveData=" & nextpwk.HaveData)
                If nextpwk.HaveData Then
                    Utility.EZFn.DeBugWrite(nextpwk.WorkDate.ToString("yyyy-MM-dd") + " 班別名稱:" + nextpwk.Classset.Name)
                    Utility.EZFn.DeBugWrite(nextpwk.AmsdtClass.ToString("yyyy-MM-dd HH:mm:ss"))
                    Utility.EZFn.DeBugWrite(nextpwk.Amedt.ToString("yyyy-MM-dd HH:mm:ss"))
                    Utility.EZFn.DeBugWrite(nextpwk.Pmsdt.ToString("yyyy-MM-dd HH:mm:ss"))
                    Utility.EZFn.DeBugWrite(nextpwk.PmedtOvertime.ToString("yyyy-MM-dd HH:mm:ss"))
                    ' For the next day the morning window starts at the class start (AmsdtClass),
                    ' as for the two days before.
                    If theDateRange.IsOverlap(Utility.DateRange.GetDateRange(nextpwk.AmsdtClass, nextpwk.Amedt), 0) _
                    Or theDateRange.IsOverlap(Utility.DateRange.GetDateRange(nextpwk.Pmsdt, nextpwk.PmedtOvertime), 0) Then
                        Utility.EZFn.DeBugWrite("非例假日nextpwk.WorkDate在上班期間加班")
                        Return True
                    End If
                Else
                    Utility.EZFn.DeBugWrite(nextpwk.WorkDate.ToString("yyyy-MM-dd HH:mm:ss"))
                    ' Fallback windows for the next day, built the same way as for the earlier two
                    ' days.
                    If theDateRange.IsOverlap(Utility.DateRange.GetDateRange(nextpwk.WorkDate + classUserData.HumClasssetStruct.Amst.CTimeSpan, nextpwk.WorkDate + classUserData.HumClasssetStruct.Amet.CTimeSpan), 0) _
                    Or theDateRange.IsOverlap(Utility.DateRange.GetDateRange(nextpwk.WorkDate + classUserData.HumClasssetStruct.Pmst.CTimeSpan, nextpwk.WorkDate + classUserData.HumClasssetStruct.Pmet.CTimeSpan + -(prepwk.WorkDate + classUserData.HumClasssetStruct.Amst.CTimeSpan - (prepwk.WorkDate + classUserData.HumClasssetStruct.AmstSignStart.CTimeSpan))), 0) Then
                        Return True
                    End If
                End If
            End If
            ' Reached only when no non-vacation day among the three has a window overlapping the
            ' overtime span.
            Return False
        End Function
        ''' <summary>
        ''' Tests whether a single moment, sdatetime, lies inside the sign window (Signstart to
        ''' Signend) of the previous, same or next day. The dt parameter is not used.
        ''' </summary>
        Public Shared Function InClassset(ByVal uid As Integer, ByVal dt As Date, ByVal sdatetime As DateTime) As Boolean
            ' 需判斷加班時間, 若與上班時間重疊則不可加班!!
            Dim prepwk As HumWkrecordStruct = New HumWkrecordStruct(uid, Date.Parse(sdatetime.AddDays(-1).ToString("yyyy-MM-dd") + " 00:00:00"))
            Dim pwk As HumWkrecordStruct = New HumWkrecordStruct(uid, Date.Parse(sdatetime.ToString("yyyy-MM-dd") + " 00:00:00"))
            Dim nextpwk As HumWkrecordStruct = New HumWkrecordStruct(uid, Date.Parse(sdatetime.AddDays(1).ToString("yyyy-MM-dd") + " 00:00:00"))
            ' A zero-length range, so the check below asks whether the sign window contains that
            ' instant.
            Dim theDateRange As New Utility.DateRange(sdatetime, sdatetime)
            Dim classUserData As New ClassUserData(uid)
            ' Reassigned for each day, and only read after one of the branches has set it.
            Dim signDateRange As Utility.DateRange
            ' For a non-vacation day, the sign window comes from the record's class set if a
            ' record exists, otherwise from the user's default class set.
            If Not humanly.HumanlyUtility.Isvacation(uid, prepwk.WorkDate) Then
                If prepwk.HaveData Then
                    EZFn.DeBugWrite("HumWkrecord")
                    EZFn.DeBugWrite("prepwk.WorkDate=" & prepwk.WorkDate.ToString("yyyy-MM-dd HH:mm:ss"))
                    EZFn.DeBugWrite("prepwk.Signstart=" & prepwk.Signstart.ToString("yyyy-MM-dd HH:mm:ss"))
                    EZFn.DeBugWrite("prepwk.Signend=" & prepwk.Signend.ToString("yyyy-MM-dd HH:mm:ss"))
                    signDateRange = New Utility.DateRange(prepwk.Signstart, prepwk.Signend)
                Else
                    EZFn.DeBugWrite("HumClassset")
                    EZFn.DeBugWrite("prepwk.WorkDate=" & prepwk.WorkDate.ToString("yyyy-MM-dd HH:mm:ss"))
                    EZFn.DeBugWrite("prepwk.Signstart=" & (prepwk.WorkDate + classUserData.HumClasssetStruct.Signstart.CTimeSpan).ToString("yyyy-MM-dd HH:mm:ss"))
                    EZFn.DeBugWrite("prepwk.Signend=" & (prepwk.WorkDate + classUserData.HumClasssetStruct.Signend.CTimeSpan).ToString("yyyy-MM-dd HH:mm:ss"))
                    ' Same window as Signstart and Signend would give, built from the default
                    ' class set because prepwk has no row to read.
                    signDateRange = New Utility.DateRange(prepwk.WorkDate + classUserData.HumClasssetStruct.Signstart.CTimeSpan, prepwk.WorkDate + classUserData.HumClasssetStruct.Signend.CTimeSpan)
                End If
                EZFn.DeBugWrite("theDateRange=" & theDateRange.StartDate.ToString("yyyy-MM-dd HH:mm:ss"))
                EZFn.DeBugWrite("signDateRange=" & signDateRange.StartDate.ToString("yyyy-MM-dd HH:mm:ss"))
                EZFn.DeBugWrite("signDateRange=" & signDateRange.EndDate.ToString("yyyy-MM-dd HH:mm:ss"))
                ' The second argument is passed as 1 here, while the overlap checks elsewhere pass
                ' 0.
                If signDateRange.IsInclude(theDateRange, 1) Then
                    Return True
                End If
            Else
                ' A vacation on the previous day returns True at once, and the current and next
                ' days are never examined.
                Return True
            End If
            If Not humanly.HumanlyUtility.Isvacation(uid, pwk.WorkDate) Then
                If pwk.HaveData Then
                    EZFn.DeBugWrite("HumWkrecord")
                    EZFn.DeBugWrite("pwk.WorkDate=" & pwk.WorkDate.ToString("yyyy-MM-dd HH:mm:ss"))
                    EZFn.DeBugWrite("pwk.Signstart=" & pwk.Signstart.ToString("yyyy-MM-dd HH:mm:ss"))
                    EZFn.DeBugWrite("pwk.Signend=" & pwk.Signend.ToString("yyyy-MM-dd HH:mm:ss"))
                    signDateRange = New Utility.DateRange(pwk.Signstart, pwk.Signend)
                Else
                    EZFn.DeBugWrite("HumClassset")
                    EZFn.DeBugWrite("pwk.WorkDate=" & pwk.WorkDate.ToString("yyyy-MM-dd HH:mm:ss"))
                    EZFn.DeBugWrite("pwk.Signstart=" & (pwk.WorkDate + classUserData.HumClasssetStruct.Signstart.CTimeSpan).ToString("yyyy-MM-dd HH:mm:ss"))
                    EZFn.DeBugWrite("pwk.Signend=" & (pwk.WorkDate + classUserData.HumClasssetStruct.Signend.CTimeSpan).ToString("yyyy-MM-dd HH:mm:ss"))
                    signDateRange = New Utility.DateRange(pwk.WorkDate + classUserData.HumClasssetStruct.Signstart.CTimeSpan, pwk.WorkDate + classUserData.HumClasssetStruct.Signend.CTimeSpan)
                End If
                EZFn.DeBugWrite("theDateRange=" & theDateRange.StartDate.ToString("yyyy-MM-dd HH:mm:ss"))
                EZFn.DeBugWrite("signDateRange=" & signDateRange.StartDate.ToString("yyyy-MM-dd HH:mm:ss"))
                EZFn.DeBugWrite("signDateRange=" & signDateRange.EndDate.ToString("yyyy-MM-dd HH:mm:ss"))
                If signDateRange.IsInclude(theDateRange, 1) Then
                    Return True
                End If
            Else
                ' Likewise, a vacation on the moment's own day returns True without checking the
                ' next day.
                Return True
            End If
            ' Unlike the two earlier days, there is no Else here. A vacation on the next day falls
            ' through to False.
            If Not humanly.HumanlyUtility.Isvacation(uid, nextpwk.WorkDate) Then
                If nextpwk.HaveData Then
                    EZFn.DeBugWrite("HumWkrecord")
                    EZFn.DeBugWrite("nextpwk.WorkDate=" & nextpwk.WorkDate.ToString("yyyy-MM-dd HH:mm:ss"))
                    EZFn.DeBugWrite("nextpwk.Signstart=" & nextpwk.Signstart.ToString("yyyy-MM-dd HH:mm:ss"))
                    EZFn.DeBugWrite("nextpwk.Signend=" & nextpwk.Signend.ToString("yyyy-MM-dd HH:mm:ss"))
                    signDateRange = New Utility.DateRange(nextpwk.Signstart, nextpwk.Signend)
                Else
                    EZFn.DeBugWrite("HumClassset")
                    EZFn.DeBugWrite("nextpwk.WorkDate=" & nextpwk.WorkDate.ToString("yyyy-MM-dd HH:mm:ss"))
                    EZFn.DeBugWrite("nextpwk.Signstart=" & (nextpwk.WorkDate + classUserData.HumClasssetStruct.Signstart.CTimeSpan).ToString("yyyy-MM-dd HH:mm:ss"))
                    EZFn.DeBugWrite("nextpwk.Signend=" & (nextpwk.WorkDate + classUserData.HumClasssetStruct.Signend.CTimeSpan).ToString("yyyy-MM-dd HH:mm:ss"))
                    signDateRange = New Utility.DateRange(nextpwk.WorkDate + classUserData.HumClasssetStruct.Signstart.CTimeSpan, nextpwk.WorkDate + classUserData.HumClasssetStruct.Signend.CTimeSpan)
                End If
                EZFn.DeBugWrite("theDateRange=" & theDateRange.StartDate.ToString("yyyy-MM-dd HH:mm:ss"))
                EZFn.DeBugWrite("signDateRange=" & signDateRange.StartDate.ToString("yyyy-MM-dd HH:mm:ss"))
                EZFn.DeBugWrite("signDateRange=" & signDateRange.EndDate.ToString("yyyy-MM-dd HH:mm:ss"))
                If signDateRange.IsInclude(theDateRange, 1) Then
                    Return True
                End If
            End If
            ' Reached only when neither earlier day was a vacation and none of the three sign
            ' windows contains the moment.
            Return False
        End Function
        ''' <summary>
        ''' Tests whether [sdatetime, edatetime] overlaps the midday gap of sdatetime's own day. The
        ''' gap runs from the morning end (Amedt) to the afternoon start (Pmsdt).
        ''' </summary>
        Public Shared Function InMoon(ByVal uid As Integer, ByVal sdatetime As DateTime, ByVal edatetime As DateTime) As Boolean
            Dim pwk As HumWkrecordStruct = New HumWkrecordStruct(uid, Date.Parse(sdatetime.ToString("yyyy-MM-dd") + " 00:00:00"))
            If Not humanly.HumanlyUtility.Isvacation(uid, pwk.WorkDate) Then
                ' Without a record there is no fallback to the default class set, so the answer is
                ' False.
                If pwk.HaveData Then
                    Utility.EZFn.DeBugWrite("Moonset")
                    Utility.EZFn.DeBugWrite("pwk.WorkDate=" & pwk.WorkDate.ToString("yyyy-MM-dd HH:mm:ss"))
                    ' Amedt and Pmsdt go through CStr and Date.Parse. That round trip depends on
                    ' the current culture formatting and parsing the same way.
                    If Utility.TimeCalculate.DateTimeOverlap(sdatetime, edatetime, Date.Parse(CStr(pwk.Amedt)), Date.Parse(CStr(pwk.Pmsdt))) Then
                        Utility.EZFn.DeBugWrite("非例假日pwk.WorkDate在中午期間加班")
                        Return True
                    End If
                End If
            End If
            Return False
        End Function
#Region " Instanse Property "
        ''' <summary>
        ''' False exactly when the lookup constructor found no row. Check it before using any
        ''' row-based property.
        ''' </summary>
        Public ReadOnly Property HaveData() As Boolean
            Get
                If dr Is Nothing Then Return False Else Return True
            End Get
        End Property
        ''' <summary>
        ''' Builds a new HumClasssetStruct from humwr_classset on every access. Each derived time
        ''' below therefore constructs one again. It throws when dr is Nothing.
        ''' </summary>
        Public ReadOnly Property Classset() As HumClasssetStruct
            Get
                Return New HumClasssetStruct(Integer.Parse(dr("humwr_classset").ToString))
            End Get
        End Property
        ''' <summary>
        ''' The morning sign-in start. It is used only as the subtrahend in PmedtOvertime.
        ''' </summary>
        Private ReadOnly Property Amsdt() As DateTime
            Get
                Return WorkDate + Me.Classset.AmstSignStart.CTimeSpan
            End Get
        End Property
        ''' <summary>
        ''' The morning class start on WorkDate, used as the start of the morning work window.
        ''' </summary>
        Private ReadOnly Property AmsdtClass() As DateTime
            Get
                Return WorkDate + Me.Classset.Amst.CTimeSpan
            End Get
        End Property
        Private ReadOnly Property Amedt() As DateTime
            Get
                Return WorkDate + Me.Classset.Amet.CTimeSpan
            End Get
        End Property
        Private ReadOnly Property Pmsdt() As DateTime
            Get
                Return WorkDate + Me.Classset.Pmst.CTimeSpan
            End Get
        End Property
        Private ReadOnly Property Pmedt() As DateTime
            Get
                Return WorkDate + Me.Classset.Pmet.CTimeSpan
            End Get
        End Property
        ''' <summary>
        ''' Adds AmstSignStart minus Amst to the afternoon end. For example, with Amst 08:00,
        ''' AmstSignStart 07:30 and Pmet 17:00: AmsdtClass minus Amsdt is 0:30, negated to -0:30,
        ''' giving 16:30 on WorkDate.
        ''' </summary>
        Private ReadOnly Property PmedtOvertime() As DateTime
            Get
                Return WorkDate + Me.Classset.Pmet.CTimeSpan + -(Me.AmsdtClass - Me.Amsdt)
            End Get
        End Property
        ''' <summary>
        ''' The sign window used by InClassset. Signstart and Signend are both offsets from
        ''' WorkDate, so a window that crosses midnight depends on the class set's TimeSpan
        ''' exceeding a day.
        ''' </summary>
        Private ReadOnly Property Signstart() As DateTime
            Get
                Return WorkDate + Me.Classset.Signstart.CTimeSpan
            End Get
        End Property
        Private ReadOnly Property Signend() As DateTime
            Get
                Return WorkDate + Me.Classset.Signend.CTimeSpan
            End Get
        End Property
        ''' <summary>
        ''' Any exception returns False. That includes Uid failing on a missing row.
        ''' </summary>
        Public ReadOnly Property IfHoliday() As Boolean
            Get
                Dim blHoliday As Boolean = False
                Try
                    ' Uses the row's date, not WorkDate. For a DataRow-built instance the two can
                    ' differ, because WorkDate is then today.
                    blHoliday = HumanlyUtility.Isvacation(Uid, Day)
                Catch ex As Exception

                End Try
                Return blHoliday
            End Get
        End Property
#End Region
#Region " Humwkrecord 相關 Field "
        ''' <summary>
        ''' Read from the row, so it throws without one. UidValue holds the constructor's uid
        ''' instead.
        ''' </summary>
        Public ReadOnly Property Uid() As Integer
            Get
                Return GenericDb.CastType(dr("humwr_uid"), CastType.CSInteger)
            End Get
        End Property
        Public ReadOnly Property Amst() As DateTime
            Get
                Return Date.Parse(dr("humwr_amst"))
            End Get
        End Property
        Public ReadOnly Property Amet() As DateTime
            Get
                Return Date.Parse(dr("humwr_amet"))
            End Get
        End Property
        Public ReadOnly Property Pmst() As DateTime
            Get
                Return Date.Parse(dr("humwr_pmst"))
            End Get
        End Property
        Public ReadOnly Property Pmet() As DateTime
            Get
                Return Date.Parse(dr("humwr_pmet"))
            End Get
        End Property
        Public ReadOnly Property Id() As Integer
            Get
                Return Integer.Parse(dr("humwr_id"))
            End Get
        End Property
        Public ReadOnly Property StatusCheckId() As Integer
            Get
                Return dr("humwr_ssid")
            End Get
        End Property
        Public ReadOnly Property AmstString() As String
            Get
                ' An empty column short-circuits to an empty string. Otherwise the result is index
                ' 1 of the pieces EZFn.StringToArray returns for a space separator, so the stored
                ' value must contain a space.
                If dr("humwr_amst") = "" Then Return ""
                Return EZFn.StringToArray(dr("humwr_amst"), " ")(1)
            End Get
        End Property
        Public ReadOnly Property AmetString() As String
            Get
                If dr("humwr_amet") = "" Then Return ""
                Return EZFn.StringToArray(dr("humwr_amet"), " ")(1)
            End Get
        End Property
        Public ReadOnly Property PmstString() As String
            Get
                If dr("humwr_pmst") = "" Then Return ""
                Return EZFn.StringToArray(dr("humwr_pmst"), " ")(1)
            End Get
        End Property
        Public ReadOnly Property PmetString() As String
            Get
                If dr("humwr_pmet") = "" Then Return ""
                Return EZFn.StringToArray(dr("humwr_pmet"), " ")(1)
            End Get
        End Property
        ''' <summary>
        ''' Morning plus afternoon in-counts. Outps, AmInOutps and PmInOutps combine the same four
        ''' columns in other pairings.
        ''' </summary>
        Public ReadOnly Property Inps() As Integer
            Get
                Return Aminps + Pminps
            End Get
        End Property
        Public ReadOnly Property Outps() As Integer
            Get
                Return Amoutps + Pmoutps
            End Get
        End Property
        Public ReadOnly Property AmInOutps() As Integer
            Get
                Return Amoutps + Aminps
            End Get
        End Property
        Public ReadOnly Property PmInOutps() As Integer
            Get
                Return Pminps + Pmoutps
            End Get
        End Property
        Public ReadOnly Property Aminps() As Integer
            Get
                Return GenericDb.CastType(dr("humwr_aminps"), CastType.CSInteger)
            End Get
        End Property
        Public ReadOnly Property Pminps() As Integer
            Get
                Return GenericDb.CastType(dr("humwr_pminps"), CastType.CSInteger)
            End Get
        End Property
        Public ReadOnly Property Amoutps() As Integer
            Get
                Return GenericDb.CastType(dr("humwr_amoutps"), CastType.CSInteger)
            End Get
        End Property
        Public ReadOnly Property Pmoutps() As Integer
            Get
                Return GenericDb.CastType(dr("humwr_pmoutps"), CastType.CSInteger)
            End Get
        End Property
        ''' <summary>
        ''' Cached after the first read. The setter overrides the stored value without writing it
        ''' back to the row.
        ''' </summary>
        Public Property Cardnum() As Integer
            Get
                ' If the stored card number is itself -1, the cache never fills, and the column is
                ' read on every access.
                If CardnumValue = -1 Then CardnumValue = GenericDb.CastType(dr("humwr_cardnum"), CastType.CSInteger)
                Return CardnumValue
            End Get
            Set(ByVal value As Integer)
                CardnumValue = value
            End Set
        End Property
        ''' <summary>
        ''' 理論上是agentDay的值,只有incarday是日期值.
        ''' </summary>
        Public ReadOnly Property Day() As Date
            Get
                ' Any failure, including a missing row or a value that will not convert, yields
                ' Date.MinValue instead of an exception.
                Try
                    Return dr("humwr_date")
                Catch ex As Exception
                    Return Date.MinValue
                End Try
            End Get
        End Property
        ''' <summary>
        ''' The humcs_ flags come from the same row as the humwr_ columns. Each is True only when
        ''' its column equals 1; any other value gives False.
        ''' </summary>
        Public ReadOnly Property AmetCrossDay() As Boolean
            Get
                If dr("humcs_ametCross") = 1 Then Return True Else Return False
            End Get
        End Property
        Public ReadOnly Property PmstCrossDay() As Boolean
            Get
                If dr("humcs_pmstCross") = 1 Then Return True Else Return False
            End Get
        End Property
        Public ReadOnly Property PmetCrossDay() As Boolean
            Get
                If dr("humcs_pmetCross") = 1 Then Return True Else Return False
            End Get
        End Property
        Public ReadOnly Property ElAmstCrossDay() As Boolean
            Get
                If dr("humcs_elamstCross") = 1 Then Return True Else Return False
            End Get
        End Property
        Public ReadOnly Property ElAmetCrossDay() As Boolean
            Get
                If dr("humcs_elametCross") = 1 Then Return True Else Return False
            End Get
        End Property
        Public ReadOnly Property ElPmstCrossDay() As Boolean
            Get
                If dr("humcs_elpmstCross") = 1 Then Return True Else Return False
            End Get
        End Property
        Public ReadOnly Property ElPmetCrossDay() As Boolean
            Get
                If dr("humcs_elpmetCross") = 1 Then Return True Else Return False
            End Get
        End Property
        Public ReadOnly Property NtametCrossDay() As Boolean
            Get
                If dr("humcs_ntametCross") = 1 Then Return True Else Return False
            End Get
        End Property
        Public ReadOnly Property NtpmstCrossDay() As Boolean
            Get
                If dr("humcs_ntpmstCross") = 1 Then Return True Else Return False
            End Get
        End Property
        Public ReadOnly Property NtpmetCrossDay() As Boolean
            Get
                If dr("humcs_ntpmetCross") = 1 Then Return True Else Return False
            End Get
        End Property
        ''' <summary>
        ''' Returned as stored, with no conversion for empty or null values.
        ''' </summary>
        Public ReadOnly Property AmstSeat() As String
            Get
                Return dr("humwr_amstseat")
            End Get
        End Property
        Public ReadOnly Property AmetSeat() As String
            Get
                Return dr("humwr_ametseat")
            End Get
        End Property
        Public ReadOnly Property PmstSeat() As String
            Get
                Return dr("humwr_pmstseat")
            End Get
        End Property
        Public ReadOnly Property PmetSeat() As String
            Get
                Return dr("humwr_pmetseat")
            End Get
        End Property
        ''' <summary>
        ''' Parsed from the column's text, so an empty or non-numeric value throws.
        ''' </summary>
        Public ReadOnly Property AbnormalStatus() As Integer
            Get
                Return Integer.Parse(dr("humwr_abnormalstatus").ToString)
            End Get
        End Property
        ''' <summary>
        ''' Uses the record's humwr_isSchedule when a row exists. Otherwise it falls back to the
        ''' user's default setting. In both cases only the value "1" means True.
        ''' </summary>
        Public ReadOnly Property IsSchedule As Boolean
            Get
                If HaveData Then
                    If dr("humwr_isSchedule") = "1" Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    ' UidValue is 0 for a DataRow-built instance. This branch runs only when no
                    ' row is held.
                    Dim c As New ClassUserData(UidValue)
                    If c.IsSchedule = "1" Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End Get
        End Property
#End Region
    End Class
End Namespace
