' Wraps one classset row and turns its humcs_* time strings into lazily cached TimeObject values.
' The checks here use those values to decide which calendar day a punch belongs to, and whether a
' time falls inside the sign window or a work segment. A HumClasssetStruct is built from an
' existing DataRow or loaded by classset id through a stored procedure, and every property then
' reads that single row. HumClasssetStructWrap pairs a struct with a base date and places each
' time on that date, or on the next date when its TimeObject is cross-day. TimeObject holds one
' parsed TimeSpan and a cross-day flag, and its CTimeSpan pushes cross-day values past the
' same-day range by TimeCalculate.DaySpan.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility

Namespace hum_classset
<Serializable()> _
Public Class HumClasssetStruct

    Implements IHumClassset


    ''' <summary>
    ''' Selects whether the ApplTime properties read the regular Amst/Pmet pair (Classset) or the
    ''' Ntamst/Ntpmet pair (Nt).
    ''' </summary>
    Public Enum ApplTimeClassetModes
        [Nt] = 0
        [Classset] = 1
    End Enum


    ''' <summary>
    ''' The single source row behind every property. It is assigned only by the constructors, and
    ''' the cached TimeObject fields are built from it on first read.
    ''' </summary>
    Private dr As DataRow


    ''' <summary>
    ''' The column value is converted implicitly to Boolean, so a DBNull in humcs_isToElpmet makes
    ''' the read throw.
    ''' </summary>
    ReadOnly Property IsToElpmet As Boolean
        Get
            Return dr("humcs_isToElpmet")
        End Get
    End Property

    ''' <summary>
    ''' Two instants belong to the same classset day when they are equal, or when date1 and date2
    ''' minus one minute map to the same GetClasssetDate. For example, with a non-cross-day Signend,
    ''' date1 = day D 08:00 and date2 = day D+1 00:00 becomes D 23:59 after the shift, so both map
    ''' to D and the result is True.
    ''' </summary>
    Public Function IsSameDay(ByVal date1 As DateTime, ByVal date2 As DateTime) As Boolean
        If date1 = date2 Then
            Return True
        End If

        ' The one-minute step back lets an end time that lands exactly on a boundary count toward
        ' the day it closes, not the day it opens.
        date2 = date2.AddMinutes(-1)

        If Me.GetClasssetDate(date1) = Me.GetClasssetDate(date2) Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' 計算打卡日期
    ''' </summary>
    Public Function GetClasssetDate(ByVal dated As DateTime) As DateTime

        ' Any exception raised while reading Signend, such as a bad cross flag or a missing
        ' column, is swallowed, and the plain calendar date is returned.
        Try
            ' Applies only when Signend crosses midnight. A time at or before Signend's clock time
            ' belongs to the previous day. With Signend 06:00 cross-day, 05:30 and 06:00 on day D
            ' both give D-1, while 06:01 gives D.
            If Me.Signend.CrossDay = True And TimeSpan.Compare(dated.TimeOfDay, Me.Signend.TimeSpan) <= 0 Then
                Return dated.Date.AddDays(-1)
            End If
        Catch ex As Exception
        End Try

        Return dated.Date
    End Function



    ''' <summary>
    ''' Tests a clock time against the sign window Signstart to Signend, using the cross-day scale
    ''' so windows that run past midnight still compare in order. The debug writes only trace the
    ''' inputs and the adjusted value.
    ''' </summary>
    Public Function InClassset(ByVal span As TimeSpan) As Boolean

        EZFn.DeBugWrite("hum_rangeStatus(38,39):請假開始、結束時間有無在班別內")
        EZFn.DeBugWrite("Signend.CrossDay=" & Me.Signend.CrossDay)
        EZFn.DeBugWrite("span before=" & span.ToString)
        EZFn.DeBugWrite("Signend.TimeSpan=" & Me.Signend.TimeSpanStr)
        EZFn.DeBugWrite("TimeCalculate.DaySpan=" & TimeCalculate.DaySpan.ToString)

        ' Early-hours times at or before a cross-day Signend are moved onto the extended scale by
        ' adding DaySpan, which matches how Signend.CTimeSpan is extended. Signstart is always
        ' built with cross flag 0, so its CTimeSpan is its plain TimeSpan.
        If Me.Signend.CrossDay = True And TimeSpan.Compare(span, Me.Signend.TimeSpan) <= 0 Then
            span = span.Add(TimeCalculate.DaySpan)
        End If

        EZFn.DeBugWrite("span after=" & span.ToString)
        EZFn.DeBugWrite("Signstart.CTimeSpan=" & Me.Signstart.CTimeSpan.ToString)
        EZFn.DeBugWrite("Signend.CTimeSpan=" & Me.Signend.CTimeSpan.ToString)


        If TimeCalculate.TimeSpanBetween(span, Me.Signstart.CTimeSpan, Me.Signend.CTimeSpan) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns True when the clock time lies in the Amst–Amet segment or in the Pmst–Pmet segment,
    ''' checked in that order with TimeCalculate.TimeSpanBetweenEdge.
    ''' </summary>
    Public Function InWorkClassset(ByVal span As TimeSpan) As Boolean

        Dim _span As TimeSpan = span

        ' When Amet crosses midnight and the time is at or before Amet's clock time, the time is
        ' extended by DaySpan so it lines up with Amet.CTimeSpan.
        If Me.Amet.CrossDay = True And TimeSpan.Compare(span, Me.Amet.TimeSpan) <= 0 Then
            _span = span.Add(TimeCalculate.DaySpan)
        End If

        If TimeCalculate.TimeSpanBetweenEdge(_span, Me.Amst.CTimeSpan, Me.Amet.CTimeSpan) Then
            Return True
        End If

        ' _span is reassigned here only when Pmet's own cross-day test passes. Otherwise it keeps
        ' the value produced by the Amet step above.
        If Me.Pmet.CrossDay = True And TimeSpan.Compare(span, Me.Pmet.TimeSpan) <= 0 Then
            _span = span.Add(TimeCalculate.DaySpan)
        End If

        If TimeCalculate.TimeSpanBetweenEdge(_span, Me.Pmst.CTimeSpan, Me.Pmet.CTimeSpan) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Wraps an already loaded row without touching the database. The row must carry every humcs_*
    ''' column that the properties read.
    ''' </summary>
    Sub New(ByVal dr As DataRow)
        Me.dr = dr
    End Sub

    ''' <summary>
    ''' Loads the row for classid immediately, so construction throws if no classset matches.
    ''' </summary>
    Sub New(ByVal classid As Integer)
        Me.UpdateData(classid)
    End Sub


    Private Sub UpdateData(ByVal id As Integer)
        Dim db As GenericDb = GenericDb.GetDbInstance

        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.hum_classset.HumClasssetStruct_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__classid", id)
        Dim dt As DataTable = db.GetDataTable("")

        If dt.Rows.Count > 0 Then
            dr = dt.Rows(0)
        Else
            Throw New Exception("找不到hum_classset.classsetid: " & id)
        End If

    End Sub

    ''' <summary>
    ''' The column is compared with the integer 1 through late binding, so any other value,
    ''' including 0, gives False.
    ''' </summary>
    ReadOnly Property ShowException() As Boolean
        Get
            If dr("humcs_showException") = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    '=========================================================
    ReadOnly Property Classid() As Integer
        Get
            Return dr("humcs_id")
        End Get
    End Property


    ReadOnly Property Name() As String
        Get
            Return dr("humcs_name")
        End Get
    End Property

    ''' <summary>
    ''' Shared separator for ParseHr and ParseMin, so an "HH:mm" string splits into hour and minute
    ''' parts.
    ''' </summary>
    Private Shared spliter() As Char = {Convert.ToChar(":")}
    ''' <summary>
    ''' Returns the part before the first colon as an integer. Any failure, such as Nothing or a
    ''' non-numeric part, returns 0. "08:30" gives 8.
    ''' </summary>
    Public Shared Function ParseHr(ByVal str As String) As Integer
        Try
            Return Integer.Parse(str.Split(spliter)(0))
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns the part after the first colon. A string with no colon throws IndexOutOfRange inside
    ''' the Try and yields 0, so "8" gives 0 while "08:30" gives 30.
    ''' </summary>
    Public Shared Function ParseMin(ByVal str As String) As Integer
        Try
            Return Integer.Parse(str.Split(spliter)(1))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Cached on first read, like every TimeObject field below. Later changes to the row are not
    ''' seen by an object that is already built.
    ''' </summary>
    Private __amstSignStart As TimeObject
    ReadOnly Property AmstSignStart() As TimeObject Implements IHumClassset.AmstSignStart
        Get
            If __amstSignStart Is Nothing Then
                ' Built with cross flag 0, so this value is never moved to the next day by
                ' CTimeSpan or by the wrapper.
                __amstSignStart = New TimeObject(0)
                ' TimeSpanStr's setter swallows parse failures, so an unparsable column leaves a
                ' zero span with HasSapn False instead of throwing here.
                __amstSignStart.TimeSpanStr = dr("humcs_amstSignStart")
            End If

            Return __amstSignStart
        End Get
    End Property


    Private _ametSignStart As TimeObject

    ReadOnly Property AmetSignStart() As TimeObject Implements IHumClassset.AmetSignStart
        Get
            If _ametSignStart Is Nothing Then
                _ametSignStart = New TimeObject(0)
                _ametSignStart.TimeSpanStr = dr("humcs_ametSignStart")
            End If

            Return _ametSignStart
        End Get
    End Property

    Private __pmstSignStart As TimeObject
    ReadOnly Property PmstSignStart() As TimeObject Implements IHumClassset.PmstSignStart
        Get
            If __pmstSignStart Is Nothing Then
                __pmstSignStart = New TimeObject(0)
                __pmstSignStart.TimeSpanStr = dr("humcs_pmstSignStart")
            End If

            Return __pmstSignStart
        End Get
    End Property


    ''' <summary>
    ''' Read from the application-level setting on every call, not cached. Only the value "1"
    ''' selects Classset, and anything else falls to Nt.
    ''' </summary>
    ReadOnly Property ApplTimeClasssetMode() As ApplTimeClassetModes
        Get
            Dim mode As Object = Param.Current.Application("DayoffBasePage.ApplTimeClasssetMode")
            If mode = "1" Then
                Return ApplTimeClassetModes.Classset
            Else
                Return ApplTimeClassetModes.Nt
            End If
        End Get
    End Property

    ''' <summary>
    ''' Start of the applicable time range. It follows ApplTimeClasssetMode, so changing the setting
    ''' switches between Amst and Ntamst without rebuilding the struct.
    ''' </summary>
    ReadOnly Property ApplTimeAmst() As TimeObject
        Get
            Select Case Me.ApplTimeClasssetMode
                Case ApplTimeClassetModes.Classset
                    Return Me.Amst
                Case Else
                    Return Me.Ntamst
            End Select
        End Get
    End Property

    ''' <summary>
    ''' End counterpart to ApplTimeAmst, choosing Pmet or Ntpmet under the same mode.
    ''' </summary>
    ReadOnly Property ApplTimePmet() As TimeObject
        Get
            Select Case Me.ApplTimeClasssetMode
                Case ApplTimeClassetModes.Classset
                    Return Me.Pmet
                Case Else
                    Return Me.Ntpmet
            End Select
        End Get
    End Property

    Private __amst As TimeObject
    ReadOnly Property Amst() As TimeObject Implements IHumClassset.Amst
        Get
            If __amst Is Nothing Then
                ' Amst has no cross column and is always same-day, which is why the wrapper's
                ' AmstDatetime never adds a day.
                __amst = New TimeObject(0)
                __amst.TimeSpanStr = dr("humcs_amst")
            End If

            Return __amst
        End Get
    End Property


    Private __amet As TimeObject
    ReadOnly Property Amet() As TimeObject Implements IHumClassset.Amet
        Get
            If __amet Is Nothing Then
                ' The cross flag comes from humcs_ametCross, and only the value 1 makes CrossDay
                ' True. The same pattern is used for each segment below.
                __amet = New TimeObject(dr("humcs_ametCross"))
                __amet.TimeSpanStr = dr("humcs_amet")
            End If

            Return __amet
        End Get
    End Property

    Private __pmst As TimeObject
    ReadOnly Property Pmst() As TimeObject Implements IHumClassset.Pmst
        Get
            If __pmst Is Nothing Then
                __pmst = New TimeObject(dr("humcs_pmstCross"))
                __pmst.TimeSpanStr = dr("humcs_pmst")
            End If

            Return __pmst
        End Get
    End Property

    Private __pmet As TimeObject
    ReadOnly Property Pmet() As TimeObject Implements IHumClassset.Pmet
        Get
            If __pmet Is Nothing Then
                __pmet = New TimeObject(dr("humcs_pmetCross"))
                __pmet.TimeSpanStr = dr("humcs_pmet")
            End If

            Return __pmet
        End Get
    End Property

    Private __elamst As TimeObject
    ReadOnly Property Elamst() As TimeObject Implements IHumClassset.Elamst
        Get
            If __elamst Is Nothing Then
                __elamst = New TimeObject(dr("humcs_elamstCross"))
                __elamst.TimeSpanStr = dr("humcs_elamst")
            End If

            Return __elamst
        End Get
    End Property

    Private __elamet As TimeObject
    ReadOnly Property Elamet() As TimeObject Implements IHumClassset.Elamet
        Get
            If __elamet Is Nothing Then
                __elamet = New TimeObject(dr("humcs_elametCross"))
                __elamet.TimeSpanStr = dr("humcs_elamet")
            End If

            Return __elamet
        End Get
    End Property

    Private __elpmst As TimeObject
    ReadOnly Property Elpmst() As TimeObject Implements IHumClassset.Elpmst
        Get
            If __elpmst Is Nothing Then
                __elpmst = New TimeObject(dr("humcs_elpmstCross"))
                __elpmst.TimeSpanStr = dr("humcs_elpmst")
            End If

            Return __elpmst
        End Get
    End Property

    Private __elpmet As TimeObject
    ReadOnly Property Elpmet() As TimeObject Implements IHumClassset.Elpmet
        Get
            If __elpmet Is Nothing Then
                __elpmet = New TimeObject(dr("humcs_elpmetCross"))
                __elpmet.TimeSpanStr = dr("humcs_elpmet")
            End If

            Return __elpmet
        End Get
    End Property

    Private __ntamst As TimeObject
    ReadOnly Property Ntamst() As TimeObject Implements IHumClassset.Ntamst
        Get
            If __ntamst Is Nothing Then
                __ntamst = New TimeObject(dr("humcs_ntamstCross"))
                __ntamst.TimeSpanStr = dr("humcs_ntamst")
            End If

            Return __ntamst
        End Get
    End Property

    Private __ntamet As TimeObject
    ReadOnly Property Ntamet() As TimeObject Implements IHumClassset.Ntamet
        Get
            If __ntamet Is Nothing Then
                __ntamet = New TimeObject(dr("humcs_ntametCross"))
                __ntamet.TimeSpanStr = dr("humcs_ntamet")
            End If

            Return __ntamet
        End Get
    End Property

    Private __ntpmst As TimeObject
    ReadOnly Property Ntpmst() As TimeObject Implements IHumClassset.Ntpmst
        Get
            If __ntpmst Is Nothing Then
                __ntpmst = New TimeObject(dr("humcs_ntpmstCross"))
                __ntpmst.TimeSpanStr = dr("humcs_ntpmst")
            End If

            Return __ntpmst
        End Get
    End Property

    Private __ntpmet As TimeObject
    ReadOnly Property Ntpmet() As TimeObject Implements IHumClassset.Ntpmet
        Get
            If __ntpmet Is Nothing Then
                __ntpmet = New TimeObject(dr("humcs_ntpmetCross"))
                __ntpmet.TimeSpanStr = dr("humcs_ntpmet")
            End If

            Return __ntpmet
        End Get
    End Property


    ''' <summary>
    ''' Minute counts are converted implicitly from the column, so DBNull would throw on read.
    ''' </summary>
    ReadOnly Property Aminps() As Integer
        Get
            Return dr("humcs_aminps")
        End Get
    End Property


    ReadOnly Property Pminps() As Integer
        Get
            Return dr("humcs_pminps")
        End Get
    End Property

    ''' <summary>
    ''' Sum of the two configured segment minute counts. Unlike DayMins, it does not depend on the
    ''' WorktimeNt setting.
    ''' </summary>
    ReadOnly Property WorkMinutes() As Integer
        Get
            Return Me.Aminps + Me.Pminps
        End Get
    End Property

    ''' <summary>
    ''' Adds the gap between Pmst and Amet to the worked minutes, using plain TimeSpan values, so
    ''' cross flags are ignored. Aminps 240, Pminps 240, Amet 12:00 (720) and Pmst 13:00 (780) give
    ''' 480 + 60 = 540.
    ''' </summary>
    ReadOnly Property AllDayMinutes() As Integer
        Get
            Return Me.WorkMinutes + (Me.Pmst.TotalMinutes - Me.Amet.TotalMinutes)
        End Get
    End Property


    '=========================================================
    ReadOnly Property Cardnum() As Integer
        Get
            Return dr("humcs_cardnum")
        End Get
    End Property

    ReadOnly Property HaveBuff() As Boolean Implements IHumClassset.HaveBuff
        Get
            ' Compared with the string "1", so only that value enables the buffer. It affects
            ' CNtametElSpan, CNtpmetElSpan and the wrapper's PmstRangeDatetimeEnd.
            If dr("humcs_havebuff") = "1" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ReadOnly Property Ntaminps() As Integer Implements IHumClassset.Ntaminps
        Get
            Return dr("humcs_ntaminps")
        End Get
    End Property


    ReadOnly Property Ntpminps() As Integer Implements IHumClassset.Ntpminps
        Get
            Return dr("humcs_ntpminps")
        End Get
    End Property


    ReadOnly Property AmetRange() As Integer
        Get
            Return dr("humcs_ametRange")
        End Get
    End Property


    ReadOnly Property PmstRange() As Integer
        Get
            Return dr("humcs_pmstRange")
        End Get
    End Property

    ''' <summary>
    ''' A ClasssetRole.WorktimeNt setting of "0" takes the Nt minute counts. Any other value takes
    ''' Aminps + Pminps.
    ''' </summary>
    ReadOnly Property DayMins() As Integer Implements IHumClassset.DayMins
        Get
            If Param.Current.Application("ClasssetRole.WorktimeNt") = "0" Then
                Return Me.Ntaminps + Me.Ntpminps
            Else
                Return Me.Aminps + Me.Pminps
            End If
        End Get
    End Property

    Private __signstart As TimeObject
    ReadOnly Property Signstart() As TimeObject
        Get
            If __signstart Is Nothing Then
                __signstart = New TimeObject(0)
                __signstart.TimeSpanStr = dr("humcs_signstart")
            End If

            Return __signstart
        End Get
    End Property

    Private __signend As TimeObject
    ReadOnly Property Signend() As TimeObject
        Get
            If __signend Is Nothing Then
                ' Signend's cross flag comes from humcs_goCross, not from a humcs_signendCross
                ' column. That flag drives GetClasssetDate, InClassset and the wrapper's
                ' SignendDatetime.
                __signend = New TimeObject(dr("humcs_goCross"))
                __signend.TimeSpanStr = dr("humcs_signend")
            End If

            Return __signend
        End Get
    End Property

    ReadOnly Property CNtamstSpan() As TimeSpan Implements IHumClassset.CNtamstSpan
        Get
            Return Me.Ntamst.CTimeSpan
        End Get
    End Property

    ReadOnly Property CNtametSpan() As TimeSpan Implements IHumClassset.CNtametSpan
        Get
            Return Me.Ntamet.CTimeSpan
        End Get
    End Property

    ''' <summary>
    ''' Returns Elamet only when IsToElpmet and HaveBuff are both set and Elamet is later than
    ''' Ntamet on the cross-adjusted scale. In every other case it returns Ntamet, so this value is
    ''' never earlier than Ntamet.CTimeSpan.
    ''' </summary>
    ReadOnly Property CNtametElSpan() As TimeSpan Implements IHumClassset.CNtametElSpan
        Get
            If Me.IsToElpmet Then
                If Me.HaveBuff Then
                    If TimeSpan.Compare(Me.Elamet.CTimeSpan, Me.Ntamet.CTimeSpan) > 0 Then
                        Return Elamet.CTimeSpan
                    End If
                End If
            End If
            Return Me.Ntamet.CTimeSpan
        End Get
    End Property

    ReadOnly Property CNtpmstSpan() As TimeSpan Implements IHumClassset.CNtpmstSpan
        Get
            Return Me.Ntpmst.CTimeSpan
        End Get
    End Property

    ReadOnly Property CNtpmetSpan() As TimeSpan Implements IHumClassset.CNtpmetSpan
        Get
            Return Me.Ntpmet.CTimeSpan
        End Get
    End Property

    ''' <summary>
    ''' Same rule as CNtametElSpan, applied to Elpmet against Ntpmet.
    ''' </summary>
    ReadOnly Property CNtpmetElSpan() As TimeSpan Implements IHumClassset.CNtpmetElSpan
        Get
            If Me.IsToElpmet Then
                If Me.HaveBuff Then
                    If TimeSpan.Compare(Me.Elpmet.CTimeSpan, Me.Ntpmet.CTimeSpan) > 0 Then
                        Return Elpmet.CTimeSpan
                    End If
                End If
            End If
            Return Me.Ntpmet.CTimeSpan
        End Get
    End Property


    ReadOnly Property CNtamstSpanString() As String Implements IHumClassset.CNtamstSpanString
        Get
            ' Adds the span to today's midnight and formats "HH:mm". Only the clock part of the
            ' resulting DateTime is shown, so a span extended past a day loses the extra day in
            ' the text.
            Return DateTime.Parse(DateTime.Now.ToString("yyyy-MM-dd")).Add(CNtamstSpan).ToString("HH:mm")
        End Get
    End Property

    ReadOnly Property CNtametSpanString() As String Implements IHumClassset.CNtametSpanString
        Get
            Return DateTime.Parse(DateTime.Now.ToString("yyyy-MM-dd")).Add(CNtametSpan).ToString("HH:mm")
        End Get
    End Property

    ReadOnly Property CNtpmstSpanString() As String Implements IHumClassset.CNtpmstSpanString
        Get
            Return DateTime.Parse(DateTime.Now.ToString("yyyy-MM-dd")).Add(CNtpmstSpan).ToString("HH:mm")
        End Get
    End Property

    ReadOnly Property CNtpmetSpanString() As String Implements IHumClassset.CNtpmetSpanString
        Get
            Return DateTime.Parse(DateTime.Now.ToString("yyyy-MM-dd")).Add(CNtpmetSpan).ToString("HH:mm")
        End Get
    End Property

    ReadOnly Property AmstExtend() As Integer
        Get
            Return dr("humcs_amstextend")
        End Get
    End Property

    ReadOnly Property PmetExtend() As Integer
        Get
            Return dr("humcs_pmetextend")
        End Get
    End Property

    ReadOnly Property NtpmetCross() As Integer
        Get
            Return dr("humcs_ntpmetCross")
        End Get
    End Property

    ReadOnly Property Code() As String
        Get
            Return dr("humcs_code")
        End Get
    End Property

    ReadOnly Property DayoffRangeMode() As Integer
        Get
            Return dr("humcs_dayoffRangeMode")
        End Get
    End Property

    Private __dayoffRangeSt As TimeObject
    ''' <summary>
    ''' Built with cross flag 0 regardless of mode. Mode 1 reads humcs_amst, and any other mode
    ''' reads humcs_ntamst, so the matching cross columns are not applied.
    ''' </summary>
    ReadOnly Property DayoffRangeSt() As TimeObject Implements IHumClassset.DayoffRangeSt
        Get
            If __dayoffRangeSt Is Nothing Then
                __dayoffRangeSt = New TimeObject(0)

                Select Case Me.DayoffRangeMode
                    Case 1
                        __dayoffRangeSt.TimeSpanStr = dr("humcs_amst")
                    Case Else
                        __dayoffRangeSt.TimeSpanStr = dr("humcs_ntamst")
                End Select

            End If

            Return __dayoffRangeSt
        End Get
    End Property


    Private __dayoffRangeEt As TimeObject
    ''' <summary>
    ''' End of the range under the same mode rule. Mode 1 reads humcs_pmet, otherwise humcs_ntpmet,
    ''' and both are always treated as same-day.
    ''' </summary>
    ReadOnly Property DayoffRangeEt() As TimeObject Implements IHumClassset.DayoffRangeEt
        Get
            If __dayoffRangeEt Is Nothing Then
                __dayoffRangeEt = New TimeObject(0)

                Select Case Me.DayoffRangeMode
                    Case 1
                        __dayoffRangeEt.TimeSpanStr = dr("humcs_pmet")
                    Case Else
                        __dayoffRangeEt.TimeSpanStr = dr("humcs_ntpmet")
                End Select

            End If

            Return __dayoffRangeEt
        End Get
    End Property
End Class


''' <summary>
''' Places a classset's clock times on a concrete base date. Each DateTime property adds the
''' struct's TimeSpan to m_Date and adds one more day when that TimeObject is cross-day.
''' </summary>
Public Class HumClasssetStructWrap

    Private m_Struct As HumClasssetStruct
    ''' <summary>
    ''' Base date that every DateTime property adds to. Apart from SignstartDatetime's previous-day
    ''' case, any time-of-day part it carries is kept and added to.
    ''' </summary>
    Private m_Date As DateTime


    ReadOnly Property ClassSetObj() As HumClasssetStruct
        Get
            Return m_Struct
        End Get
    End Property

    Sub New(ByVal struct As HumClasssetStruct, ByVal dated As DateTime)
        Me.m_Struct = struct
        Me.m_Date = dated
    End Sub

    ReadOnly Property DateVal() As DateTime
        Get
            Return m_Date
        End Get
    End Property

    ReadOnly Property AmstSignStartDatetime() As DateTime
        Get
            Return m_Date.Add(m_Struct.AmstSignStart.TimeSpan)
        End Get
    End Property

    ReadOnly Property AmetSignStartDatetime() As DateTime
        Get
            Return m_Date.Add(m_Struct.AmetSignStart.TimeSpan)
        End Get
    End Property

    ReadOnly Property PmstSignStartDatetime() As DateTime
        Get
            Return m_Date.Add(m_Struct.PmstSignStart.TimeSpan)
        End Get
    End Property

    ReadOnly Property AmstDatetime() As DateTime
        Get
            Return m_Date.Add(m_Struct.Amst.TimeSpan)
        End Get
    End Property

    ReadOnly Property AmetDatetime() As DateTime
        Get
            If m_Struct.Amet.CrossDay = True Then
                Return m_Date.AddDays(1).Add(m_Struct.Amet.TimeSpan)
            Else
                Return m_Date.Add(m_Struct.Amet.TimeSpan)
            End If
        End Get
    End Property

    ReadOnly Property PmstDatetime() As DateTime
        Get
            If m_Struct.Pmst.CrossDay = True Then
                Return m_Date.AddDays(1).Add(m_Struct.Pmst.TimeSpan)
            Else
                Return m_Date.Add(m_Struct.Pmst.TimeSpan)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Opens the window PmstRange minutes before Pmst. Pmst 13:00 with range 30 gives 12:30 on the
    ''' same base date.
    ''' </summary>
    ReadOnly Property PmstRangeDatetime() As DateTime
        Get
            Return Me.PmstDatetime.AddMinutes(-m_Struct.PmstRange)
        End Get
    End Property

    ''' <summary>
    ''' Without a buffer the window closes at Pmst. With one it closes at Elpmst, which may fall on
    ''' the next day when Elpmst is cross-day.
    ''' </summary>
    ReadOnly Property PmstRangeDatetimeEnd() As DateTime
        Get
            If Me.ClassSetObj.HaveBuff = False Then
                Return Me.PmstDatetime
            End If
            Return Me.ElpmstDatetime
        End Get
    End Property


    ''' <summary>
    ''' Extends AmetDatetime forward by AmetRange minutes. Amet 12:00 with range 30 gives 12:30,
    ''' moved to the next day when Amet is cross-day.
    ''' </summary>
    ReadOnly Property AmetRangeDatetime() As DateTime
        Get
            Return Me.AmetDatetime.AddMinutes(m_Struct.AmetRange)
        End Get
    End Property


    ReadOnly Property ClasssetId() As Integer
        Get
            Return m_Struct.Classid
        End Get
    End Property

    ReadOnly Property Aminps() As Integer
        Get
            Return m_Struct.Aminps
        End Get
    End Property

    ReadOnly Property Pminps() As Integer
        Get
            Return m_Struct.Pminps
        End Get
    End Property

    ReadOnly Property NtAminps() As Integer
        Get
            Return m_Struct.Ntaminps
        End Get
    End Property

    ReadOnly Property NtPminps() As Integer
        Get
            Return m_Struct.Ntpminps
        End Get
    End Property

    ReadOnly Property ClasssetName() As String
        Get
            Return m_Struct.Name
        End Get
    End Property

    ReadOnly Property PmetDatetime() As DateTime
        Get
            If m_Struct.Pmet.CrossDay = True Then
                Return m_Date.AddDays(1).Add(m_Struct.Pmet.TimeSpan)
            Else
                Return m_Date.Add(m_Struct.Pmet.TimeSpan)
            End If
        End Get
    End Property


    ReadOnly Property ElamstDatetime() As DateTime
        Get
            If m_Struct.Elamst.CrossDay = True Then
                Return m_Date.AddDays(1).Add(m_Struct.Elamst.TimeSpan)
            Else
                Return m_Date.Add(m_Struct.Elamst.TimeSpan)
            End If
        End Get
    End Property

    ReadOnly Property ElametDatetime() As DateTime
        Get
            If m_Struct.Elamet.CrossDay = True Then
                Return m_Date.AddDays(1).Add(m_Struct.Elamet.TimeSpan)
            Else
                Return m_Date.Add(m_Struct.Elamet.TimeSpan)
            End If
        End Get
    End Property

    ReadOnly Property ElpmstDatetime() As DateTime
        Get
            If m_Struct.Elpmst.CrossDay = True Then
                Return m_Date.AddDays(1).Add(m_Struct.Elpmst.TimeSpan)
            Else
                Return m_Date.Add(m_Struct.Elpmst.TimeSpan)
            End If
        End Get
    End Property

    ReadOnly Property ElpmetDatetime() As DateTime
        Get
            If m_Struct.Elpmet.CrossDay = True Then
                Return m_Date.AddDays(1).Add(m_Struct.Elpmet.TimeSpan)
            Else
                Return m_Date.Add(m_Struct.Elpmet.TimeSpan)
            End If
        End Get
    End Property

    ReadOnly Property NtamstDatetime() As DateTime
        Get
            Return m_Date.Add(m_Struct.Ntamst.TimeSpan)
        End Get
    End Property

    ReadOnly Property NtametDatetime() As DateTime
        Get
            If m_Struct.Ntamet.CrossDay = True Then
                Return m_Date.AddDays(1).Add(m_Struct.Ntamet.TimeSpan)
            Else
                Return m_Date.Add(m_Struct.Ntamet.TimeSpan)
            End If
        End Get
    End Property

    ReadOnly Property NtpmstDatetime() As DateTime
        Get
            If m_Struct.Ntpmst.CrossDay = True Then
                Return m_Date.AddDays(1).Add(m_Struct.Ntpmst.TimeSpan)
            Else
                Return m_Date.Add(m_Struct.Ntpmst.TimeSpan)
            End If
        End Get
    End Property

    ReadOnly Property NtpmetDatetime() As DateTime
        Get
            If m_Struct.Ntpmet.CrossDay = True Then
                Return m_Date.AddDays(1).Add(m_Struct.Ntpmet.TimeSpan)
            Else
                Return m_Date.Add(m_Struct.Ntpmet.TimeSpan)
            End If
        End Get
    End Property


    ''' <summary>
    ''' Compares Amst's clock time with Signstart's. If Amst is earlier, the sign window must have
    ''' opened the day before. With Amst 06:00 and Signstart 22:00, the result is 22:00 on the day
    ''' before m_Date.
    ''' </summary>
    ReadOnly Property SignstartDatetime() As DateTime
        Get
            If TimeSpan.Parse(Me.AmstDatetime.ToString("HH:mm")).CompareTo( _
                TimeSpan.Parse(m_Struct.Signstart.TimeSpanStr)) < 0 Then

                ' Uses m_Date.Date here, so any time part of the base date is dropped in this
                ' branch only.
                Return m_Date.Date.AddDays(-1).Date.Add(m_Struct.Signstart.TimeSpan)


            End If

            Return m_Date.Add(m_Struct.Signstart.TimeSpan)
        End Get
    End Property

    ''' <summary>
    ''' Uses the same Amst-versus-Signstart test as SignstartDatetime. When the window opened the
    ''' previous day, Signend is placed on m_Date without a cross-day shift. Otherwise the goCross
    ''' flag decides between m_Date and the next day. Continuing the example, a Signend of 18:00
    ''' gives 18:00 on m_Date.
    ''' </summary>
    ReadOnly Property SignendDatetime() As DateTime
        Get
            If TimeSpan.Parse(Me.AmstDatetime.ToString("HH:mm")).CompareTo( _
                TimeSpan.Parse(m_Struct.Signstart.TimeSpanStr)) < 0 Then

                Return m_Date.Add(m_Struct.Signend.TimeSpan)

            End If


            If m_Struct.Signend.CrossDay = True Then
                Return m_Date.AddDays(1).Add(m_Struct.Signend.TimeSpan)
            Else
                Return m_Date.Add(m_Struct.Signend.TimeSpan)
            End If


        End Get
    End Property

    ReadOnly Property AmstExtend() As Integer
        Get
            Return m_Struct.AmstExtend
        End Get
    End Property

    ReadOnly Property PmetExtend() As Integer
        Get
            Return m_Struct.PmetExtend
        End Get
    End Property


    ''' <summary>
    ''' Returns the struct's Boolean as an Integer, so callers get -1 for True and 0 for False.
    ''' </summary>
    ReadOnly Property IsToElpmet() As Integer
        Get
            Return m_Struct.IsToElpmet
        End Get
    End Property

    ''' <summary>
    ''' Default property. Fetches a user's note-detail rows between classetSdt and wkrecordSdt and
    ''' adds up what TimeCalculate.GetRangeMinutes returns for each row's start and end against that
    ''' same range. No rows give 0.
    ''' </summary>
    Default ReadOnly Property MinusEl(ByVal uid As Integer, ByVal classetSdt As DateTime, ByVal wkrecordSdt As DateTime) As Integer
        Get
            EZFn.DeBugWrite("uid=" & uid)
            EZFn.DeBugWrite("classetSdt=" & classetSdt.ToString("yyyy-MM-dd HH:mm"))
            EZFn.DeBugWrite("wkrecordSdt=" & wkrecordSdt.ToString("yyyy-MM-dd HH:mm"))

            Dim dt As DataTable = GetHumNoteDetail(uid, classetSdt, wkrecordSdt)
            Dim total As Integer = 0
            For Each dr As DataRow In dt.Rows

                EZFn.DeBugWrite("humnd_sdatetime=" & dr("humnd_sdatetime"))
                EZFn.DeBugWrite("humnd_edatetime=" & dr("humnd_edatetime"))
                ' The row columns are passed as Object and converted implicitly to the parameter
                ' types, so a DBNull start or end would fail here.
                total += TimeCalculate.GetRangeMinutes(dr("humnd_sdatetime"), dr("humnd_edatetime"), classetSdt, wkrecordSdt)
            Next
            Return total
        End Get
    End Property

    Protected Function GetHumNoteDetail(ByVal uid As Integer, ByVal classetSdt As DateTime, ByVal wkrecordSdt As DateTime) As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance

        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.hum_classset_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__uid", uid)
        db.ParametersAdd("@__sdatetime", classetSdt)
        db.ParametersAdd("@__edatetime", wkrecordSdt)

        Return db.GetDataTable("")

    End Function

End Class


''' <summary>
''' One clock time with a cross-day flag and a set-once marker showing whether a value was ever
''' assigned.
''' </summary>
Public Class TimeObject
    Private span_obj As TimeSpan
    Private __close As Boolean
    Private __hasSpan As Boolean
    Private __seat As String = ""

    ''' <summary>
    ''' Only the value 1 makes CrossDay True. 0 and any other integer mean same-day.
    ''' </summary>
    Private m_CrossDay As Integer = 0

    Public Sub New(ByVal crossDay As Integer)
        m_CrossDay = crossDay

        __close = False
        __hasSpan = False

    End Sub

    Public Property Seat() As String
        Get
            Return __seat
        End Get
        Set(ByVal Value As String)
            __seat = Value
        End Set
    End Property

    Public ReadOnly Property CrossDay() As Boolean
        Get
            If m_CrossDay = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Rounded by CInt, so 30 seconds or more round up to the next minute, with banker's rounding
    ''' at exactly half.
    ''' </summary>
    Public ReadOnly Property TotalMinutes() As Integer
        Get
            Return CInt(span_obj.TotalMinutes)
        End Get
    End Property


    Public Property IsClosed() As Boolean
        Get
            Return __close
        End Get
        Set(ByVal Value As Boolean)
            __close = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns "" until a value is set, then the TimeSpan's own format. Setting "08:30" reads back
    ''' as "08:30:00".
    ''' </summary>
    Public Property TimeSpanStr() As String
        Get
            If __hasSpan Then
                Return span_obj.ToString
            End If
            Return ""
        End Get
        Set(ByVal Value As String)
            ' A parse failure is swallowed, leaving the previous span and flag unchanged, so bad
            ' input never throws from the setter.
            Try
                span_obj = System.TimeSpan.Parse(Value)

                SetHasFlag()

            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Keeps only hours and minutes of the DateTime. Seconds and the date part are dropped before
    ''' parsing.
    ''' </summary>
    Public Sub SetTimeSpan(ByVal dated As DateTime)
        TimeSpanStr = dated.ToString("HH:mm")
    End Sub


    Public Property TimeSpan() As TimeSpan
        Get
            Return span_obj
        End Get
        Set(ByVal Value As TimeSpan)
            span_obj = Value

            SetHasFlag()

        End Set
    End Property

    ''' <summary>
    ''' Cross-day values are moved forward by TimeCalculate.DaySpan so they sort after same-day
    ''' times. All the cross-day comparisons above rely on this.
    ''' </summary>
    Public ReadOnly Property CTimeSpan() As TimeSpan
        Get
            If Me.CrossDay Then
                Return Me.TimeSpan.Add(Utility.TimeCalculate.DaySpan)
            Else
                Return Me.TimeSpan
            End If
        End Get
    End Property


    ''' <summary>
    ''' The flag is set once and never cleared, so HasSapn stays True after any successful
    ''' assignment.
    ''' </summary>
    Private Sub SetHasFlag()
        If __hasSpan = False Then
            __hasSpan = True
        End If
    End Sub

    Public ReadOnly Property HasSapn() As Boolean
        Get
            Return Me.__hasSpan
        End Get
    End Property

End Class

End Namespace
