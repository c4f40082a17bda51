' Validates an overtime request for one user and one start–end span. It turns the span into
' counted minutes, then checks it against time-order, scale, schedule, overlap, daily, monthly and
' working-hour rules read from Param.Current.Application and an OvertimeSet. The full constructor
' stores the vacation type, user, span, overtime set, charge mode and an optional same-day
' override. DinnerMins must be set before the minute properties are read, because every one of
' them subtracts it. Check and CheckRange each return a RangeReturn whose Flag names the first
' rule that failed, or Pass = True with Flag "1". The minute properties all write the shared
' appl_mins field, and the day lookup and overlap table are cached per instance, so one instance
' serves one request.
Imports Microsoft.VisualBasic
Imports WELVALIA.CommonClass.Utility

Namespace dayoff.range

''' <summary>
''' Derived classes supply only Vaid; Check uses it to decide whether the leave-overlap test
''' applies. Every other rule lives here and reads the span, user and vacation data held by
''' RangeCheckBase.
''' </summary>
Public MustInherit Class RangeCheckOvertimeBase
  Inherits RangeCheckBase

  ''' <summary>
  ''' The overtime set supplies the hour limits (Day, Holiday, Month and their money counterparts)
  ''' and the switches that steer Check. The limits are stored in hours and are multiplied by 60
  ''' wherever they are compared with minutes.
  ''' </summary>
  Protected overtimeset As WELVALIA.CommonClass.Overtime.OvertimeSet         '加班設定

#Region " == 加班費計算 == "
  ''' <summary>
  ''' Charge mode: 1, 2 and 3 all make IsCharge true. Only 3 also passes the charge minutes through
  ''' OvertimeChargeBase.Value in ApplChargeMins and ApplChargeMinsLaborLaw.
  ''' </summary>
  Protected m_overtimeCharge As Integer = 0
  ''' <summary>
  ''' Same-day override: a positive ApplyMins or ChargeMins here replaces the minutes computed from
  ''' the span. Zero or a negative value falls back to the computed minutes.
  ''' </summary>
  Protected m_applMinsSameDayObj As Overtime.ApplySameDayMinsStruct = New Overtime.ApplySameDayMinsStruct()

  ''' <summary>
  ''' When this setting is non-zero, the AlreadyAppl* properties return 0, so the daily limits see
  ''' only the current request. Integer.Parse throws if the setting is missing or not numeric.
  ''' </summary>
  Private Shared ReadOnly Property DayCountMode() As Integer     '計算累計模式
    Get
      Return Integer.Parse(Param.Current.Application("OverAppl.DayCountMode"))
    End Get
  End Property
#End Region
  ''' <summary>
  ''' Subtracted from the raw span in all four minute properties. The caller must set it before
  ''' reading ApplMins, because Check reads ApplMins first.
  ''' </summary>
  Public DinnerMins As Integer = 0  '晚餐時間

  ''' <summary>
  ''' The vacation id of the derived form. Check looks it up in CheckOverlapDayoffVaidHashTable to
  ''' decide whether overlapping leave forms block the request.
  ''' </summary>
  Protected MustOverride ReadOnly Property Vaid() As Integer

  ''' <summary>
  ''' This constructor leaves overtimeset as Nothing. Check, CheckRange and the month totals
  ''' dereference it, so they need the full constructor.
  ''' </summary>
  Public Sub New()
  End Sub

  Public Sub New(ByVal vacation_info As ClassVacationData, _
                 ByVal user_info As ClassUserData, _
                 ByVal Sdatetime As DateTime, _
                 ByVal Edatetime As DateTime, _
                 ByVal overtimeset As WELVALIA.CommonClass.Overtime.OvertimeSet, _
                 ByVal overtimeCharge As Integer, Optional ByVal applMinsSameDayObj As Overtime.ApplySameDayMinsStruct = Nothing)
    MyBase.New(vacation_info, user_info, Sdatetime, Edatetime)
    Me.overtimeset = overtimeset
    Me.m_overtimeCharge = overtimeCharge
    ' A missing override is replaced by a fresh struct, so later reads of ApplyMins and ChargeMins
    ' never face Nothing and just fall back to the span.
    Me.m_applMinsSameDayObj = IIf(applMinsSameDayObj Is Nothing, New Overtime.ApplySameDayMinsStruct(), applMinsSameDayObj)
  End Sub

  ''' <summary>
  ''' Written by each of the four minute properties, and it stays -1 until one of them runs.
  ''' ApplChargeMins logs this field before recomputing it, so the log shows whatever the previous
  ''' property left.
  ''' </summary>
  Dim appl_mins As Integer = -1
  ''' <summary>
  ''' Cache for the day's already-applied overtime. It is filled by whichever OvertimeApplied
  ''' overload runs first.
  ''' </summary>
  Private OvertimeAppliedVal As WELVALIA.CommonClass.Overtime.OvertimeApplied
  ''' <summary>
  ''' Cache for the parsed vaid table behind CheckOverlapDayoffVaidHashTable.
  ''' </summary>
  Private CheckOverlapDayoffVaidHashTableValue As Hashtable

  '傳回加班時數
  Overrides ReadOnly Property ApplMins() As Integer
    Get
      EZFn.deBugWrite("DinnerMins====="&DinnerMins.ToString())
      ' Real-minute mode applies when RealHoursChop is "1", or when SpecialRealHoursChop is "1"
      ' and the user's Postid is in SpecialAddatUnitPostcodeHashTable. Otherwise the result is cut
      ' to whole hours.
      If Param.Current.Application("OverAppl.RealHoursChop") = "1" Or _
        (Param.Current.Application("OverAppl.SpecialRealHoursChop") = "1" And _
         WELVALIA.CommonClass.Overtime.OvertimeUtility.SpecialAddatUnitPostcodeHashTable.Contains(user_info.Postid.ToString())) Then
#Region "真實時數計算，減去晚餐時數"
        appl_mins = CalculateApplMins - DinnerMins
#End Region
      Else
        ' Example: 10:00–13:45 with DinnerMins 30 gives 225 − 30 = 195. Real-minute mode keeps
        ' 195; here Fix(195/60) = 3, giving 180. Fix truncates toward zero, so a dinner deduction
        ' longer than the span, such as −50, becomes 0.
        appl_mins = Fix((CalculateApplMins - DinnerMins) / 60) * 60  '累計時數為向下取整數
      End If

#Region " == 計算金額計算加班時數 == "
      ' The override wins only when positive. The computed appl_mins is still stored first, so the
      ' field reflects the span even when the override is returned.
      If m_applMinsSameDayObj.ApplyMins > 0 Then
        Return m_applMinsSameDayObj.ApplyMins
      Else
        Return appl_mins
      End If
#End Region

    End Get
  End Property

  ''' <summary>
  ''' 勞基法規定的記加班時數
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Overridable ReadOnly Property ApplMinsLaborLaw() As Integer
    Get
      EZFn.deBugWrite("DinnerMins====="&DinnerMins.ToString())
      If Param.Current.Application("OverAppl.RealHoursChop") = "1" Or _
        (Param.Current.Application("OverAppl.SpecialRealHoursChop") = "1" And _
         WELVALIA.CommonClass.Overtime.OvertimeUtility.SpecialAddatUnitPostcodeHashTable.Contains(user_info.Postid.ToString())) Then
#Region "真實時數計算，減去晚餐時數"
        ' Same rounding rule as ApplMins. The labour-law figure starts from the same base and then
        ' removes rest-day minutes.
        appl_mins = CalculateApplMins - DinnerMins
#End Region
      Else
        appl_mins = Fix((CalculateApplMins - DinnerMins) / 60) * 60  '累計時數為向下取整數
      End If

      #Region " == 計算金額計算加班時數 == "
      Dim calculateApplValue As Integer
      ' A positive same-day ApplyMins replaces the span-derived value here, as in ApplMins.
      If m_applMinsSameDayObj.ApplyMins > 0 Then calculateApplValue = m_applMinsSameDayObj.ApplyMins Else calculateApplValue = appl_mins
      #End Region

      #Region "計算例假日時數"
      Dim obj As New Humanly.HumHolidayClass(Sdatetime, Edatetime)  '例假日時數
      ' The HumHolidayClass indexer gives the rest-day minutes inside the span for this user,
      ' called with False as its second argument.
      Dim holidayMin As Integer = obj(user_info.Uid, False)  'default includeLimit 為 true
      If holidayMin > 0 Then
        ' The rest-day minutes are first capped at the overtime being counted, and at most 480 of
        ' them are then deducted. Example: 600 applied and 540 rest-day minutes gives min(540,
        ' 600) = 540, then 600 − 480 = 120. With 300 applied, the cap gives 300 and the result is
        ' 0.
        holidayMin = Math.Min(holidayMin, calculateApplValue) '所申請的例假日時數不可以大於加班時數
        Utility.EZFn.DeBugWrite("加班例假日時數holidayMin:" & holidayMin)
        calculateApplValue -= Math.Min(holidayMin, 480)
      End If
      #End Region

      Return calculateApplValue
    End Get
  End Property

  ''' <summary>
  ''' Minutes counted toward the money limits. The rounding matches ApplMins, but the override used
  ''' is ChargeMins rather than ApplyMins.
  ''' </summary>
  Overridable ReadOnly Property ApplChargeMins() As Integer
    Get
      EZFn.deBugWrite("=====appl_mins=====" & appl_mins)
      If Param.Current.Application("OverAppl.RealHoursChop") = "1" Or _
        (Param.Current.Application("OverAppl.SpecialRealHoursChop") = "1" And _
         WELVALIA.CommonClass.Overtime.OvertimeUtility.SpecialAddatUnitPostcodeHashTable.Contains(user_info.Postid.ToString())) Then
#Region "真實時數計算，減去晚餐時數"
        appl_mins = CalculateApplMins - DinnerMins
#End Region
      Else
        appl_mins = Fix((CalculateApplMins - DinnerMins) / 60) * 60  '累計時數為向下取整數
      End If

#Region " == 計算金額計算加班時數 == "
      Dim res As Integer = 0
      If m_applMinsSameDayObj.ChargeMins > 0 Then
        res = m_applMinsSameDayObj.ChargeMins
      Else
        res = appl_mins
      End If
#End Region

#Region " == 計費 == "
      ' Only mode 3 converts the minutes through the charge calculator, for this user, the start
      ' date and this vaid. It passes the Updating status, an empty Hashtable and −1. Modes 1 and
      ' 2 keep the raw minutes.
      Select Case m_overtimeCharge
        Case 3 ' 若開啟加班費計算，且加班記核定時數
          res = OvertimeChargeUtility.OvertimeChargeBase.GetOvertimeChargeInstance().Value(res, user_info, Sdatetime.Date, vacation_info.Vacation.Vaid, OvertimeChargeUtility.OvertimeChargeBase.ApplyStatuss.Updating, New Hashtable, -1)
        Case Else

      End Select
#End Region

      Return res
    End Get

  End Property

  ''' <summary>
  ''' Charge minutes under the labour-law count: the charge conversion of ApplChargeMins, followed
  ''' by the same rest-day deduction as ApplMinsLaborLaw.
  ''' </summary>
  Overridable ReadOnly Property ApplChargeMinsLaborLaw() As Integer
    Get
      EZFn.deBugWrite("=====appl_mins=====" & appl_mins)
      If Param.Current.Application("OverAppl.RealHoursChop") = "1" Or _
        (Param.Current.Application("OverAppl.SpecialRealHoursChop") = "1" And _
         WELVALIA.CommonClass.Overtime.OvertimeUtility.SpecialAddatUnitPostcodeHashTable.Contains(user_info.Postid.ToString())) Then
#Region "真實時數計算，減去晚餐時數"
        appl_mins = CalculateApplMins - DinnerMins
#End Region
      Else
        appl_mins = Fix((CalculateApplMins - DinnerMins) / 60) * 60  '累計時數為向下取整數
      End If

#Region " == 計算金額計算加班時數 == "
      Dim res As Integer = 0
      If m_applMinsSameDayObj.ChargeMins > 0 Then
        res = m_applMinsSameDayObj.ChargeMins
      Else
        res = appl_mins
      End If
#End Region

#Region " == 計費 == "
      Select Case m_overtimeCharge
        Case 3 ' 若開啟加班費計算，且加班記核定時數
          res = OvertimeChargeUtility.OvertimeChargeBase.GetOvertimeChargeInstance().Value(res, user_info, Sdatetime.Date, vacation_info.Vacation.Vaid, OvertimeChargeUtility.OvertimeChargeBase.ApplyStatuss.Updating, New Hashtable, -1)
        Case Else
      End Select
#End Region

      ' The rest-day deduction runs after the mode-3 conversion, so it subtracts raw rest-day
      ' minutes, capped at 480, from the already converted figure.
      Dim obj As New Humanly.HumHolidayClass(Sdatetime, Edatetime)  '例假日時數
      Dim holidayMin As Integer = obj(user_info.Uid, False)  'default includeLimit 為 true
      If holidayMin > 0 Then
        holidayMin = Math.Min(holidayMin, res) '所申請的例假日時數不可以大於加班時數
        Utility.EZFn.DeBugWrite("加班例假日時數holidayMin:" & holidayMin)
        res -= Math.Min(holidayMin, 480)
      End If

      Return res

    End Get

  End Property

  '起訖時間相差分鐘數
  Public ReadOnly Property CalculateApplMins() As Integer
    Get
      ' The raw span in minutes from TimeCalculate.DateTimeDiff, before the dinner deduction and
      ' hour rounding.
      Return CInt(Utility.TimeCalculate.DateTimeDiff(Sdatetime, Edatetime).TotalMinutes)
    End Get
  End Property

  '當日已申請之加班資料
  Private ReadOnly Property OvertimeApplied() As WELVALIA.CommonClass.Overtime.OvertimeApplied
    Get
      Dim dayStartDate, dayEndDate As DateTime
      ' GetRange with RangeType.DayLimit sets the day window around Sdatetime's date. The lookup
      ' then covers this user and this vaid, and later reads reuse the cached object.
      If OvertimeAppliedVal Is Nothing Then
        Utility.ProcessUtility.GetRange(dayStartDate, dayEndDate, Sdatetime.Date, RangeType.DayLimit, 1, 12)
        OvertimeAppliedVal = New WELVALIA.CommonClass.Overtime.OvertimeApplied(user_info.Uid, vacation_info.Vacation.Vaid, dayStartDate, dayEndDate, False)
      End If
      Return OvertimeAppliedVal
    End Get
  End Property

  ''' <summary>
  ''' Shares the OvertimeAppliedVal cache with the parameterless version. Whichever runs first
  ''' decides the contents, so a later call with another noteid returns the cached object unchanged.
  ''' </summary>
  Private ReadOnly Property OvertimeApplied(ByVal noteid As Integer) As WELVALIA.CommonClass.Overtime.OvertimeApplied
    Get
      Dim dayStartDate, dayEndDate As DateTime
      If OvertimeAppliedVal Is Nothing Then
        Utility.ProcessUtility.GetRange(dayStartDate, dayEndDate, Sdatetime.Date, RangeType.DayLimit, 1, 12)
        OvertimeAppliedVal = New WELVALIA.CommonClass.Overtime.OvertimeApplied(user_info.Uid, vacation_info.Vacation.Vaid, dayStartDate, dayEndDate, False, noteid)
      End If
      Return OvertimeAppliedVal
    End Get
  End Property

  '當日已申請之加班時數
  Public ReadOnly Property AlreadyApplMins() As Integer
    Get
      ' Only DayCountMode 0 adds the day's earlier forms; any other mode reports 0.
      If DayCountMode = 0 Then
        Return OvertimeApplied.ApplyMins
      Else
        Return 0
      End If
    End Get
  End Property

  Public ReadOnly Property AlreadyApplMins(ByVal noteid As Integer) As Integer
    Get
      If DayCountMode = 0 Then
        Return OvertimeApplied(noteid).ApplyMins
      Else
        Return 0
      End If
    End Get
  End Property

  '當日已申請之計費加班時數
  Public ReadOnly Property AlreadyApplyMinsMoney() As Integer
    Get
      ' Same mode rule as AlreadyApplMins, but it reports the money-counted minutes from the
      ' cached day lookup.
      If DayCountMode = 0 Then
        Return OvertimeApplied.ApplyMinsMoney
      Else
        Return 0
      End If
    End Get
  End Property

  Public ReadOnly Property AlreadyApplyMinsMoney(ByVal noteid As Integer) As Integer
    Get
      If DayCountMode = 0 Then
        Return OvertimeApplied(noteid).ApplyMinsMoney
      Else
        Return 0
      End If
    End Get
  End Property

  Shared ReadOnly Property IsCheckApplTimeWithDatetime() As Boolean
    '188 檢查是否有判斷限定幾天以前或以後 email
    Get
      ' Any value other than "0" yields True. The date-window checks then compare exact times with
      ' fractional days instead of whole dates.
      Dim res As Boolean = If(Param.Current.Application("RangeCheckOvertime.IsCheckApplTimeWithDatetime") = "0", False, True)
      Return res
    End Get
  End Property

  Shared ReadOnly Property IsInHoliday() As Boolean
    '189 限定幾天以前或以後若檢查的是in_holiday, 
    '則以所計算出時間減去因上班而不被算入的時間後再跟vacation 裏的before, after 數字去作比較
    '       (ex. weekend 可設定為不計算)
    Get
      ' Any value other than "0" yields True. The past-date check then skips subtracting
      ' GetInHolidy's day count.
      Dim res As Boolean = If(Param.Current.Application("RangeCheckOvertime.IsInHoliday") = "0", False, True)
      Return res
    End Get
  End Property

  '加班單---------------------------------
  Overridable Function CheckRange() As RangeReturn
    'Call super Check Function 檢查通用規則
    Dim classsetID As Integer = Humanly.HumanlyUtility.GetClasssetidisSchedule(user_info.Uid, Sdatetime.Date, CheckWkrecordMode)
    Dim room As New RangeReturn
    Dim res As Integer

    ' Time order comes first: equal times give flag 3 and an end before the start gives flag 4.
    ' Both return before any minute property is trusted.
    If Sdatetime = Edatetime Then ' 檢查 起始時間 與 結束時間
      room.Flag = 3
      Return room
    ElseIf Sdatetime > Edatetime Then
      room.Flag = 4
      Return room
    ElseIf ApplMins = 0 Then '檢查 加班時間是否為 0
      ' With zero counted minutes, CheckZero decides. If it returns False, the request skips the
      ' scale and minimum checks and continues.
      If CheckZero() Then
        room.Flag = 7
        Return room
      End If
    Else
      '檢查最小刻度 與 充抵時數
      '無充抵時數
      '若最小刻度 = 1，則充抵時數的值自動設定為最小刻度 = 1。
      If BaseTimeMins <> 0 AndAlso ApplMins Mod BaseTimeMins > 0 Then '若系統最小刻度不為1或0，則檢查
        room.Flag = 5
        Return room
      End If
      '檢查 最小充抵時數
      If MinimumMins <> 0 AndAlso ApplMins < MinimumMins Then
        room.Flag = 8
        Return room
      End If
    End If


    '0 不檢查
    '1 check 不能跨天
    If Param.Current.Application("OverAppl.IsCrossedDay").ToString() = "0" Then
      EZFn.deBugWrite("有判斷是否跨天")
      If Not user_info.HumClasssetStruct.IsSameDay(SDatetime, EDatetime) Then
        room.Flag = 37 '跨天
        Return room
      End If
    End If

#Region "檢查此時間是否可排班 在 workrecord 表格中輸入之前 TempSigncode = 0 之時間中"
    ' The schedule tests run only when the overtime set forbids working time and the user has a
    ' shift id for the start date.
    If Not overtimeset.MayWorktime Then '
      If classsetID > 0 Then
        If hum_wkrecord.HumWkrecordStruct.InWorkClassset(user_info.Uid, Sdatetime.Date, Sdatetime, Edatetime) Then '加班期間與班別時間重疊
          EZFn.deBugWrite("加班期間與班別時間重疊")
          room.Flag = 40
          Return room
        End If

        ' The sign-range test is skipped on a vacation day whose first isSchedule row is "0".
        ' Otherwise both the start and the end must fall inside the shift, giving 38 or 39.
        ' Rows(0) expects at least one row.
        If overtimeset.IsCheckClasssetSignRange AndAlso (Not (Humanly.HumanlyUtility.Isvacation(user_info.Uid, Sdatetime) AndAlso PeopleLdap.PeopleLdapUtility.GetReceiverLanguageByUid(user_info.Uid).Rows(0).Item("isSchedule") = "0")) Then
          If Not hum_wkrecord.HumWkrecordStruct.InClassset(user_info.Uid, Sdatetime.Date, Sdatetime) Then  '加班起始小時時段不可在班別時段外
            room.Flag = 38
            Return room
          End If
          If Not hum_wkrecord.HumWkrecordStruct.InClassset(user_info.Uid, Sdatetime.Date, Edatetime) Then  '加班結束小時時段不可在班別時段外
            room.Flag = 39
            Return room
          End If
        End If

        If Not overtimeset.IsCanNoonOvertime Then '檢查是否可以在中午休息時間加班
          If Not (Humanly.HumanlyUtility.Isvacation(user_info.Uid, Sdatetime)) Then '不能在中午休息時間加班-包含假日及非假日
            If hum_wkrecord.HumWkrecordStruct.InMoon(user_info.Uid, Sdatetime, Edatetime) Then '加班時間與中午休息時間重疊
              room.Flag = 40
              Return room
            End If
          End If
        End If
      End If

    End If
#End Region

#Region "檢查此時間是否有申請加班單"
    '有重疊申請的加班單
    Dim dt As DataTable = Utility.ProcessUtility.OverlapVacation(user_info.Uid, Sdatetime, Edatetime, "1|2")
    If dt.Rows.Count > 0 Then
      Dim sb As New Text.StringBuilder
      sb.Append(user_info.Name & "之起訖時間目前已申請下列加班單" & delimiter)
      For i As Integer = 0 To dt.Rows.Count - 1
        sb.Append("[" & dt.Rows(i).Item("humva_name").ToString() & "] " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_sdatetime")) & " ~ " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_edatetime")) & delimiter)
      Next
      room.Information = sb.ToString()
      room.Flag = "11" '加班
      Return room
    End If

#Region "檢查此時間是否已安排增時數的排班"
    dt = Utility.ProcessUtility.OverlapVacation(user_info.Uid, Sdatetime, Edatetime, "85")
    If dt.Rows.Count > 0 Then
      Dim sb As New Text.StringBuilder
      sb.Append(user_info.Name & "與排班增時數重疊" & delimiter)
      For i As Integer = 0 To dt.Rows.Count - 1
        sb.Append("[" & dt.Rows(i).Item("humva_name").ToString() & "] " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_sdatetime")) & " ~ " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_edatetime")) & delimiter)
      Next
      room.Information = sb.ToString()
      room.Flag = "53"
      Return room
    End If
#End Region

    ' In CheckRange the configured leave ids are always checked. Check gates this same test on
    ' Vaid.
    dt = Utility.ProcessUtility.OverlapVacation(user_info.Uid, Sdatetime, Edatetime, CheckOverlapDayoffVaidList)
    '有重疊申請的請假單
    If dt.Rows.Count > 0 Then
      Dim sb As New Text.StringBuilder
      sb.Append(user_info.Name & "之起訖時間目前已申請下列請假單" & delimiter)
      For i As Integer = 0 To dt.Rows.Count - 1
        sb.Append("[" & dt.Rows(i).Item("humva_name").ToString() & "] " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_sdatetime")) & " ~ " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_edatetime")) & delimiter)
      Next
      room.Information = sb.ToString()
      room.Flag = "44"
      Return room
    End If
    dt = OnDuty.OnDutyUtility.OverlapOnDuty(user_info.Uid, Sdatetime, Edatetime)
    '有重疊申請的值班單
    If dt.Rows.Count > 0 Then
      Dim sb As New Text.StringBuilder
      sb.Append(user_info.Name & "之起訖時間目前已安排下列值班" & delimiter)
      For i As Integer = 0 To dt.Rows.Count - 1
        sb.Append("[" & dt.Rows(i).Item("humva_name").ToString() & "] " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnt_sdatetime")) & " ~ " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnt_edatetime")) & delimiter)
      Next
      room.Information = sb.ToString()
      room.Flag = "42"
      Return room
    End If
#End Region

#Region "檢查25小時/單日限制"
    EZFn.deBugWrite("=========overtimeset=========")
    EZFn.deBugWrite("AlreadyApplMins========"&AlreadyApplMins.ToString())
    EZFn.deBugWrite("ApplMins========"&ApplMins.ToString())
    EZFn.deBugWrite("overtimeset.Holiday========"&(overtimeset.Holiday * 60).ToString())
    EZFn.deBugWrite("=========overtimeset=========")

    If Humanly.HumanlyUtility.Isvacation(user_info.Uid, Sdatetime.Date) Then    '判斷例假日，如果是例假日 （假日非例假日不能說是例假日）

      ' CheckRange tests only what is already on file: once the day's total reaches Holiday hours,
      ' any further request fails with 28, whatever its own length.
      If (AlreadyApplMins >= (overtimeset.Holiday * 60)) Then ' ---[ 例假日加班超過上限 ]---
        room.Flag = "28"  'already applied mins, over overtimeset hholiday
        Return room
      End If

      ' The money limits apply only when CheckOvertimeMoney is "1" and the charge mode is 1, 2 or
      ' 3.
      If (CheckMoney And IsCharge) Then
        EZFn.deBugWrite("AlreadyApplyMinsMoney=" & AlreadyApplyMinsMoney)
        EZFn.deBugWrite("ApplChargeMins=" & ApplChargeMins)
        EZFn.deBugWrite("overtimeset.Holmt * 60=" & (overtimeset.Holmt * 60))
        If AlreadyApplyMinsMoney >= (overtimeset.Holmt * 60) Then ' ---[ 例假日加班超過上限 ]---
          room.Flag = "34" ' already Applied Mins Money, over overtimeset holmt
          Return room
        End If
      End If
    Else
      EZFn.deBugWrite("=====AlreadyApplMins====="&AlreadyApplMins.ToString())
      EZFn.deBugWrite("=====ApplMins====="&ApplMins.ToString())
      If AlreadyApplMins >= (overtimeset.Day * 60) Then '---[ 假日加班超過上限 ]---
        room.Flag = "29"   'already applied mins, over overtimeset day
        Return room
      End If

      If (CheckMoney And IsCharge) Then
        EZFn.deBugWrite("AlreadyApplyMinsMoney=" & AlreadyApplyMinsMoney)
        EZFn.deBugWrite("ApplChargeMins=" & ApplChargeMins)
        EZFn.deBugWrite("overtimeset.Daymt * 60=" & (overtimeset.Daymt * 60))
        If AlreadyApplyMinsMoney >= (overtimeset.Daymt * 60) Then '---[ 假日加班超過上限 ]---
          room.Flag = "35" ' already Applied Mins Money, over overtimeset daymt 
          Return room
        End If
      End If
    End If

    ''24H/M or 12H/M 確認
    Dim monthStartDate, monthEndDate As DateTime
    Utility.ProcessUtility.GetRange(monthStartDate, monthEndDate, Sdatetime.Date, RangeType.MonthLimit, 1, 12)
    ' The debug lines call GetMonthUsedMins and the charge properties, so they run the same
    ' lookups as the real test.
    EZFn.deBugWrite("GetMonthUsedMins(sdate, edate)="&GetMonthUsedMins(monthStartDate, monthEndDate))
    EZFn.deBugWrite("ApplMins="&ApplMins.ToString())
    EZFn.deBugWrite("overtimeset.Month * 60="&(overtimeset.Month * 60).ToString())
    res = GetMonthUsedMins(monthStartDate, monthEndDate) ' 取得目前參考日月份，已申請加班單的加班時數

    ' In CheckRange the month limit fails only when the minutes already on file reach Month × 60.
    If (res >= (overtimeset.Month * 60)) Then
      room.Flag = "30"   'already applied mins, over month mins
      Return room
    Else
      ' The hour text puts the leftover minutes after a dot. For example, 605 minutes shows "10.5"
      ' and 630 shows "10.30", both meaning hours and minutes, not decimal hours.
      Dim totalHour As Double = res \ 60
      Dim str = totalHour.ToString() & If(res Mod 60 > 0, "." & (res Mod 60).ToString(), "")
      room.TotalHourInfo = String.Concat(Humanly.HumanlyUtility.GetNameByUid(user_info.Uid).ToString, " ", DatePart(DateInterval.Month, monthStartDate).ToString("00"), "月 累計申請", str, "小時<br>")
      If CheckMoney And IsCharge Then
        EZFn.deBugWrite("GetMonthUsedMinsCharge(sdate, edate)="&GetMonthUsedMinsCharge(monthStartDate, monthEndDate))
        EZFn.deBugWrite("ApplChargeMins="&ApplChargeMins.ToString())
        EZFn.deBugWrite("overtimeset.Monthmt * 60="&(overtimeset.Monthmt * 60).ToString())
        If GetMonthUsedMinsCharge(monthStartDate, monthEndDate) >= (overtimeset.Monthmt * 60) Then
          room.Flag = "36"
          Return room
        End If
      End If
    End If
#End Region

#Region "檢查是否每月工時為 208 小時內, 逾者不可申請"
    '依加班單起始時間 月份累計工時(含請假時數/扣除補休時數,不排除全勤假) 不能超過208 小時(不含加班時數) 
    '依加班單起始時間  加班時間 與遲到早退(如果相同時間有遲到、早退時間,則遲到早退那段時間不算) 相加不能超過8小時
    If overtimeset.IsCheckWorkHours Then '檢查是否檢查每月208小時
      ' The limit is in hours and is compared as res2 × 60. A limit of 0 turns the test off.
      Dim res2 As Integer = Humanly.HumanlyUtility.GetOverTimeApplLimit() ' 208小時 or 240小時
      If res2 <> 0 Then

        Dim Td As TimeSpan
        Dim thisEdatetime As Date = Edatetime
        Dim thisSdatetime As Date = Sdatetime
        Td = Edatetime.Subtract(Sdatetime)
        EZFn.deBugWrite("加班時間的起始日"&thisSdatetime.ToString())
        EZFn.deBugWrite("加班時間的結束日"&thisEdatetime.ToString())
        Dim min As Integer = 0
        EZFn.deBugWrite("班別mode"&CheckWkrecordMode)
        ' The shift's required work time for the day is added as minutes, together with this
        ' request's minutes and the value from GetADTimebyVaid85_86.
        Dim res3 As Integer = Humanly.HumanlyUtility.GetNeedWorkTimeByClassset(classsetID)
        Dim diffMins As Integer = Td.Hours * 60
        EZFn.deBugWrite("班別id"&classsetID.ToString())
        EZFn.deBugWrite("應上班時間"&res3.ToString())
        EZFn.deBugWrite("當日加班時數"&ApplMins.ToString())
        min = Humanly.HumanlyUtility.GetADTimebyVaid85_86(user_info.Uid, Sdatetime)
        EZFn.deBugWrite("ADTimes"&min.ToString())
        ' Example: ApplMins 180, min 30 and res3 480 give 690. A limit of 8 hours is 480, so this
        ' fails with flag 46.
        If ApplMins + min + res3 > res2 * 60 Then
          room.Flag = "46"   '當日時數加上遲到早退的時數超過  forovertime applmisc
          Return room
        End If
      End If
    End If

#End Region

#Region "檢查是否限定幾天以前或以後"
    If IsCheckApplTimeWithDatetime Then
      If (IsInHoliday) Then '年休假
        ' Exact-time mode. Example: now is Wednesday 09:00, the start is Monday 18:00 and After is
        ' 2. This gives 1.625 days, so the request passes; at Thursday 09:00 it is 2.625 days and
        ' fails with flag 10.
        If (System.DateTime.Now.CompareTo(SDatetime) = 1) Then ' 過去日期
          Dim beforeInterVal As TimeSpan = System.DateTime.Now.Subtract(SDatetime)
          If (beforeInterVal.TotalDays > vacation_info.Vacation.After) Then
            room.Flag = "10"
            Return room
          End If
        ElseIf (System.DateTime.Now.CompareTo(SDatetime) = -1) Then ' 將來日期
          Dim afterInterVal As TimeSpan = SDatetime.Subtract(System.DateTime.Now)
          If (afterInterVal.TotalDays > vacation_info.Vacation.Before) Then
            room.Flag = "9"
            Return room
          End If
        End If
      Else  '當計算一般請假 
        If (System.DateTime.Now.CompareTo(SDatetime) = 1) Then ' 過去日期
          Dim beforeInterVal As TimeSpan = System.DateTime.Now.Subtract(SDatetime)
          ' Outside IsInHoliday, the past interval first loses the number of days GetInHolidy
          ' returns for the start date. The future check has no such deduction.
          If (beforeInterVal.TotalDays - GetInHolidy(SDatetime) > vacation_info.Vacation.After) Then
            room.Flag = "10"
            Return room
          End If
        ElseIf (System.DateTime.Now.CompareTo(SDatetime) = -1) Then ' 將來日期
          Dim afterInterVal As TimeSpan = SDatetime.Subtract(System.DateTime.Now)
          If (afterInterVal.TotalDays > vacation_info.Vacation.Before) Then
            room.Flag = "9"
            Return room
          End If
        End If
      End If
    Else
      If (IsInHoliday) Then '年休假
        ' Date-only mode compares whole days. In the example above, Wednesday 09:00 against Monday
        ' 18:00 counts as 2 days, which does not exceed After = 2.
        If (System.DateTime.Now.Date.CompareTo(SDatetime.Date) = 1) Then ' 過去日期
          Dim beforeInterVal As TimeSpan = System.DateTime.Now.Date.Subtract(SDatetime.Date)
          If (beforeInterVal.TotalDays > vacation_info.Vacation.After) Then
            room.Flag = "10"
            Return room
          End If
        ElseIf (System.DateTime.Now.Date.CompareTo(SDatetime.Date) = -1) Then ' 將來日期
          Dim afterInterVal As TimeSpan = SDatetime.Date.Subtract(System.DateTime.Now.Date)
          If (afterInterVal.TotalDays > vacation_info.Vacation.Before) Then
            room.Flag = "9"
            Return room
          End If
        End If
      Else  '當計算一般請假 
        If (System.DateTime.Now.Date.CompareTo(SDatetime.Date) = 1) Then ' 過去日期
          Dim beforeInterVal As TimeSpan = System.DateTime.Now.Date.Subtract(SDatetime.Date)
          If (beforeInterVal.TotalDays - GetInHolidy(SDatetime) > vacation_info.Vacation.After) Then
            room.Flag = "10"
            Return room
          End If
        ElseIf (System.DateTime.Now.Date.CompareTo(SDatetime.Date) = -1) Then ' 將來日期
          Dim afterInterVal As TimeSpan = SDatetime.Date.Subtract(System.DateTime.Now.Date)
          If (afterInterVal.TotalDays > vacation_info.Vacation.Before) Then
            room.Flag = "9"
            Return room
          End If
        End If
      End If
    End If
#End Region
    room.Pass = true
    room.Flag = "1"
    Return room
  End Function

  Protected ReadOnly Property CheckOverlapDayoffVaidList() As String
    Get
     ' The vaid list handed to OverlapVacation. It comes from a separate setting from the one
     ' parsed into CheckOverlapDayoffVaidHashTable, which only gates the test.
     Return Param.Current.Application("RangeCheckOvertime.CheckOverlapDayoffVaidList")
    End Get
  End Property

  ''' <summary>
  ''' The parsed table is cached after the first read. Every non-empty "|"-separated piece must
  ''' convert with CInt, and a repeated id makes Hashtable.Add throw; an empty setting gives an
  ''' empty table. Keys are stored as Integer so that Contains(Vaid) can match.
  ''' </summary>
  Private ReadOnly Property CheckOverlapDayoffVaidHashTable() As Hashtable
    Get
      If Not CheckOverlapDayoffVaidHashTableValue Is Nothing Then
        Return CheckOverlapDayoffVaidHashTableValue
      Else
        Dim table As New Hashtable
        Dim v As Integer
        Dim vArray As String() = CheckOverlapDayoffVaidArray()
        Dim i As Integer = 0
        While i < vArray.Length
          v = CInt(vArray(i))
          table.Add(v, v)

          i += 1
        End While
        CheckOverlapDayoffVaidHashTableValue = table
        Return table
      End If
    End Get
  End Property
  Private Function CheckOverlapDayoffVaidArray() As String()
    ' RemoveEmptyEntries drops blank pieces, so "3||5|" yields "3" and "5".
    Return me.CheckOverlapDayoffVaid().Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
  End Function

  ''' <summary>
  ''' 檢查是否重疊之 Overlap 假單，根據 overlapCheckVaid 進行判斷
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private ReadOnly Property CheckOverlapDayoffVaid() As String
    Get
      ' This setting feeds only the gating table; the search itself uses
      ' CheckOverlapDayoffVaidList.
      If Param.Current.Application("RangeCheckOvertime.CheckOverlapDayoffOvertimeVaid") isnot String.Empty Then
       Return Param.Current.Application("RangeCheckOvertime.CheckOverlapDayoffOvertimeVaid")
      Else
        Return String.Empty
      End If
    End Get
  End Property
  '以下設定班別為固定班別
  Protected ReadOnly Property CheckWkrecordMode() As String
    Get
      ' Passed to GetClasssetidisSchedule to pick the shift id that the schedule and work-hour
      ' checks use.
      Return Param.Current.Application("RangeCheckOvertime.CheckWkrecordMode")
    End Get
  End Property

  Overrides Function Check() As RangeReturn
    'Call super Check Function 檢查通用規則
    Dim classsetID As Integer = Humanly.HumanlyUtility.GetClasssetidisSchedule(user_info.Uid, Sdatetime.Date, CheckWkrecordMode)
    Dim room As New RangeReturn
    Dim res As Integer

#Region "檢查起訖時間關係"
    '起始時間 與 結束時間 不能相同
    '結束時間 不可早於 起始時間
    If Sdatetime = Edatetime Then ' 檢查 起始時間 與 結束時間
      room.Flag = 3
      Return room
    ElseIf Sdatetime > Edatetime Then
      room.Flag = 4
      Return room
    ElseIf ApplMins = 0 Then '檢查 加班時間是否為 0
      If CheckZero() Then
        room.Flag = 7
        Return room
      End If
    Else
      '檢查時數刻度及充抵時數
      '無充抵時數
      '若最小刻度 = 1，則充抵時數的值自動設定為最小刻度 = 1。
      '檢查 最小刻度(基本刻度) 與 充抵時數(最小充抵工時)
      If BaseTimeMins <> 0 AndAlso ApplMins Mod BaseTimeMins > 0 Then ' 檢查是最小請假刻度且大於0分鐘
        room.Flag = 5
        Return room
      End If

      '檢查 最小充抵時數
      If MinimumMins <> 0 AndAlso ApplMins < MinimumMins Then
        room.Flag = 8
        Return room
      End If
    End If
#End Region

#Region "檢查限定幾天以前,或以後 email"
    ' 	"限定幾天以前,或以後"
    ' 	"若檢查的是 Application ，則以計算出時間為主，計算出時間超過限定幾天以前,或後以後，(過去)則不能申請；(未來)算出時間與今日時間相差超過限定幾天，則不能申請。(請假)相反
    ' 	"若檢查的是 in_holiday, 則以所計算出時間減去因上班而不被算入的時間後再跟vacation 裏的before, after 數字去作比較(ex. weekend 可設定為不計算)"
    ' 	'(至workrecord 計算整段上班時間，整段休息時間, signcode 為 0 者, 則不算入)
    If IsCheckApplTimeWithDatetime Then
      If (IsInHoliday) Then '年休假
        If (System.DateTime.Now.CompareTo(SDatetime) = 1) Then ' 過去日期
          Dim beforeInterVal As TimeSpan = System.DateTime.Now.Subtract(SDatetime)
          If (beforeInterVal.TotalDays > vacation_info.Vacation.After) Then
            room.Flag = 10
            Return room
          End If
        ElseIf (System.DateTime.Now.CompareTo(SDatetime) = -1) Then ' 將來日期
          Dim afterInterVal As TimeSpan = SDatetime.Subtract(System.DateTime.Now)
          If (afterInterVal.TotalDays > vacation_info.Vacation.Before) Then
            room.Flag = 9
            Return room
          End If
        End If
      Else  '當計算一般請假 
        If (System.DateTime.Now.CompareTo(SDatetime) = 1) Then ' 過去日期
          Dim beforeInterVal As TimeSpan = System.DateTime.Now.Subtract(SDatetime)
          If (beforeInterVal.TotalDays - GetInHolidy(SDatetime) > vacation_info.Vacation.After) Then
            room.Flag = 10
            Return room
          End If
        ElseIf (System.DateTime.Now.CompareTo(SDatetime) = -1) Then ' 將來日期
          Dim afterInterVal As TimeSpan = SDatetime.Subtract(System.DateTime.Now)
          If (afterInterVal.TotalDays > vacation_info.Vacation.Before) Then
            room.Flag = 9
            Return room
          End If
        End If
      End If
    Else
      If (IsInHoliday) Then '年休假
        If (System.DateTime.Now.Date.CompareTo(SDatetime.Date) = 1) Then ' 過去日期
          Dim beforeInterVal As TimeSpan = System.DateTime.Now.Date.Subtract(SDatetime.Date)
          If (beforeInterVal.TotalDays > vacation_info.Vacation.After) Then
            room.Flag = 10
            Return room
          End If
        ElseIf (System.DateTime.Now.Date.CompareTo(SDatetime.Date) = -1) Then ' 將來日期
          Dim afterInterVal As TimeSpan = SDatetime.Date.Subtract(System.DateTime.Now.Date)
          If (afterInterVal.TotalDays > vacation_info.Vacation.Before) Then
            room.Flag = 9
            Return room
          End If
        End If
      Else  '當計算一般請假 
        If (System.DateTime.Now.Date.CompareTo(SDatetime.Date) = 1) Then ' 過去日期
          Dim beforeInterVal As TimeSpan = System.DateTime.Now.Date.Subtract(SDatetime.Date)
          If (beforeInterVal.TotalDays - GetInHolidy(SDatetime) > vacation_info.Vacation.After) Then
            room.Flag = 10
            Return room
          End If
        ElseIf (System.DateTime.Now.Date.CompareTo(SDatetime.Date) = -1) Then ' 將來日期
          Dim afterInterVal As TimeSpan = SDatetime.Date.Subtract(System.DateTime.Now.Date)
          If (afterInterVal.TotalDays > vacation_info.Vacation.Before) Then
            room.Flag = 9
            Return room
          End If
        End If
      End If
    End If
#End Region

    '0 不檢查
    '1 check 不能跨天
    If Param.Current.Application("OverAppl.IsCrossedDay").ToString() = "0" Then
      If Not user_info.HumClasssetStruct.IsSameDay(SDatetime, EDatetime) Then
        room.Flag = 37 '跨天
        Return room
      End If
    End If

#Region "檢查加班時間不可與已排的班別時間重疊"
    '有記錄到workrecord 之班表時間即不可加班
    If Not overtimeset.MayWorktime Then
      If classsetID > 0 Then
        If hum_wkrecord.HumWkrecordStruct.InWorkClassset(user_info.Uid, Sdatetime.Date, Sdatetime, Edatetime) Then '加班期間與班別時間重疊
          EZFn.deBugWrite("加班期間與班別時間重疊")
          room.Flag = 40
          Return room
        End If

        If overtimeset.IsCheckClasssetSignRange AndAlso (Not (Humanly.HumanlyUtility.Isvacation(user_info.Uid, Sdatetime) AndAlso PeopleLdap.PeopleLdapUtility.GetReceiverLanguageByUid(user_info.Uid).Rows(0).Item("isSchedule") = "0")) Then
          If Not hum_wkrecord.HumWkrecordStruct.InClassset(user_info.Uid, Sdatetime.Date, Sdatetime) Then  '加班起始小時時段不可在班別時段外
            room.Flag = 38
            Return room
          End If
          If Not hum_wkrecord.HumWkrecordStruct.InClassset(user_info.Uid, Sdatetime.Date, Edatetime) Then  '加班結束小時時段不可在班別時段外
            room.Flag = 39
            Return room
          End If
        End If
        ' On non-vacation days, overlap with the noon break also gives flag 40, the same flag as
        ' overlap with shift time.
        If Not overtimeset.IsCanNoonOvertime Then '檢查是否可以在中午休息時間加班
          If Not Humanly.HumanlyUtility.IsVacation(user_info.Uid, Sdatetime) Then '不能在中午休息時間加班-包含假日及非假日
            If hum_wkrecord.HumWkrecordStruct.InMoon(user_info.Uid, Sdatetime, Edatetime) Then '加班時間與中午休息時間重疊
              EZFn.deBugWrite("InMoon")
              room.Flag = 40
              Return room
            End If
          End If
        End If
      End If

    End If
#End Region
#Region "檢查加班時間不可與已申請的加班單時間重疊"
    '有重疊申請的加班單
    Dim dt As DataTable = Utility.ProcessUtility.OverlapVacation(user_info.Uid, Sdatetime, Edatetime, "1|2")
    If dt.Rows.Count > 0 Then
      Dim sb As New Text.StringBuilder
      sb.Append(user_info.Name & "之起訖時間目前已申請下列加班單" & delimiter)
      For i As Integer = 0 To dt.Rows.Count - 1
        sb.Append("[" & dt.Rows(i).Item("humva_name").ToString() & "] " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_sdatetime")) & " ~ " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_edatetime")) & delimiter)
      Next
      room.Information = sb.ToString()
      room.Flag = "11"
      Return room
    End If
#End Region

#Region "檢查加班時間不可與已排的增時數的排班重疊"
    dt = Utility.ProcessUtility.OverlapVacation(user_info.Uid, Sdatetime, Edatetime, "85")
    If dt.Rows.Count > 0 Then
      Dim sb As New Text.StringBuilder
      sb.Append(user_info.Name & "與排班增時數重疊" & delimiter)
      For i As Integer = 0 To dt.Rows.Count - 1
        sb.Append("[" & dt.Rows(i).Item("humva_name").ToString() & "] " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_sdatetime")) & " ~ " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_edatetime")) & delimiter)
      Next
      room.Information = sb.ToString()
      room.Flag = "53"
      Return room
    End If
#End Region

    ' The leave-overlap search runs only for derived classes whose Vaid appears in the configured
    ' table. An empty setting therefore skips it.
    If CheckOverlapDayoffVaidHashTable.Contains(Vaid) Then
      '有重疊申請的請假單
      dt = Utility.ProcessUtility.OverlapVacation(user_info.Uid, Sdatetime, Edatetime, CheckOverlapDayoffVaidList)
      If dt.Rows.Count > 0 Then
        Dim sb As New Text.StringBuilder
        sb.Append(user_info.Name & "之起訖時間目前已申請下列請假單" & delimiter)
        For i As Integer = 0 To dt.Rows.Count - 1
          sb.Append("[" & dt.Rows(i).Item("humva_name").ToString() & "] " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_sdatetime")) & " ~ " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnd_edatetime")) & delimiter)
        Next
        room.Information = sb.ToString()
        room.Flag = "44"
        Return room
      End If
    End If
    '有重疊申請的值班單
    dt = OnDuty.OnDutyUtility.OverlapOnDuty(user_info.Uid, Sdatetime, Edatetime)
    If dt.Rows.Count > 0 Then
      Dim sb As New Text.StringBuilder
      sb.Append(user_info.Name & "之起訖時間目前已安排下列值班" & delimiter)
      For i As Integer = 0 To dt.Rows.Count - 1
        sb.Append("[" & dt.Rows(i).Item("humva_name").ToString() & "] " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnt_sdatetime")) & " ~ " & Humanly.HumanlyUtility.DbAutoDatetime(dt.Rows(i).Item("humnt_edatetime")) & delimiter)
      Next
      room.Information = sb.ToString()
      room.Flag = "42"
      Return room
    End If

#Region "檢查25小時/單日限制"
    EZFn.deBugWrite("=========overtimeset=========")
    EZFn.deBugWrite("AlreadyApplMins========"&AlreadyApplMins.ToString())
    EZFn.deBugWrite("ApplMins========"&ApplMins.ToString())
    EZFn.deBugWrite("overtimeset.Holiday========"&(overtimeset.Holiday * 60).ToString())
    EZFn.deBugWrite("=========overtimeset=========")

    If Humanly.HumanlyUtility.Isvacation(user_info.Uid, Sdatetime.Date) Then    '判斷例假日，如果是例假日 （假日非例假日不能說是例假日）

      ' Check adds this request to what is on file. Example: Holiday 12 gives a limit of 720; 600
      ' already applied plus 180 requested is 780, so the result is flag 28.
      If (AlreadyApplMins + ApplMins > overtimeset.Holiday * 60) Then ' ---[ 例假日加班超過上限 ]---
        room.Flag = "28"  'already applied mins, over overtimeset hholiday
        Return room
      End If

      If CheckMoney And IsCharge Then
        EZFn.deBugWrite("AlreadyApplyMinsMoney=" & AlreadyApplyMinsMoney)
        EZFn.deBugWrite("ApplChargeMins=" & ApplChargeMins)
        EZFn.deBugWrite("overtimeset.Holmt * 60=" & (overtimeset.Holmt * 60))
        If AlreadyApplyMinsMoney + ApplChargeMins > overtimeset.Holmt * 60 Then ' ---[ 例假日加班超過上限 ]---
          room.Flag = "34" ' already Applied Mins Money, over overtimeset holmt
          Return room
        End If
      End If
    Else

      EZFn.deBugWrite("=====AlreadyApplMins====="&AlreadyApplMins.ToString())
      EZFn.deBugWrite("=====ApplMins====="&ApplMins.ToString())
      EZFn.deBugWrite("=====overtimeset.Day=====" & overtimeset.Day.ToString())
      ' Working days use overtimeset.Day with the same sum. The money limit that follows uses
      ' Daymt together with ApplChargeMins.
      If AlreadyApplMins + ApplMins > overtimeset.Day * 60 Then '---[ 假日加班超過上限 ]---
        room.Flag = "29"   'already applied mins, over overtimeset day
        Return room
      End If

      If CheckMoney And IsCharge Then
        EZFn.deBugWrite("AlreadyApplyMinsMoney=" & AlreadyApplyMinsMoney)
        EZFn.deBugWrite("ApplChargeMins=" & ApplChargeMins)
        EZFn.deBugWrite("overtimeset.Daymt * 60=" & (overtimeset.Daymt * 60))
        If AlreadyApplyMinsMoney + ApplChargeMins > overtimeset.Daymt * 60 Then '---[ 假日加班超過上限 ]---
          room.Flag = "35" ' already Applied Mins Money, over overtimeset daymt 
          Return room
        End If
      End If
    End If

    ''24H/M or 12H/M 確認
    Dim monthStartDate, monthEndDate As DateTime
    Utility.ProcessUtility.GetRange(monthStartDate, monthEndDate, Sdatetime.Date, RangeType.MonthLimit, 1, 12)
    EZFn.deBugWrite("GetMonthUsedMins(sdate, edate)="&GetMonthUsedMins(monthStartDate, monthEndDate))
    EZFn.deBugWrite("ApplMins="&ApplMins.ToString())
    EZFn.deBugWrite("overtimeset.Month * 60="&(overtimeset.Month * 60).ToString())
    res = GetMonthUsedMins(monthStartDate, monthEndDate) ' 取得目前參考日月份，已申請加班單的加班時數

    ' IIf is an ordinary function, so both ApplMinsLaborLaw and ApplMins are evaluated before one
    ' is chosen. Each evaluation rewrites appl_mins and reads the rest-day data.
    If (res + IIf(overtimeset.IsLabourLawCount, ApplMinsLaborLaw, ApplMins) > overtimeset.Month * 60) Then
      room.Flag = "30"   'already applied mins, over month mins
      Return room
    Else
      Dim totalHour As Double = res \ 60
      Dim str = totalHour.ToString() & If(res Mod 60 > 0, "." & (res Mod 60).ToString(), "")
      room.TotalHourInfo = String.Concat(Humanly.HumanlyUtility.GetNameByUid(user_info.Uid).ToString, " ", DatePart(DateInterval.Month, monthStartDate).ToString("00"), "月 累計申請", str, "小時<br>")
      If CheckMoney And IsCharge Then
        EZFn.deBugWrite("GetMonthUsedMinsCharge(sdate, edate)="&GetMonthUsedMinsCharge(monthStartDate, monthEndDate))
        EZFn.deBugWrite("ApplChargeMins="&ApplChargeMins.ToString())
        EZFn.deBugWrite("overtimeset.Monthmt * 60="&(overtimeset.Monthmt * 60).ToString())
        ' The monthly money test adds the already-charged minutes to the chosen charge figure and
        ' compares the sum with Monthmt × 60, giving flag 36.
        If GetMonthUsedMinsCharge(monthStartDate, monthEndDate) + IIf(overtimeset.IsLabourLawCount, ApplChargeMinsLaborLaw, ApplChargeMins) > overtimeset.Monthmt * 60 Then
          room.Flag = "36"
          Return room
        End If
      End If
    End If
#End Region

#Region "檢查是否每月工時為 208 小時內, 逾者不可申請"
    '依加班單起始時間 月份累計工時(含請假時數/扣除補休時數,不排除全勤假) 不能超過208 小時(不含加班時數) 
    '依加班單起始時間  加班時間 與遲到早退(如果相同時間有遲到、早退時間,則遲到早退那段時間不算) 相加不能超過8小時
    If overtimeset.IsCheckWorkHours Then '檢查是否檢查每月208小時
      Dim res2 As Integer = Humanly.HumanlyUtility.GetOverTimeApplLimit() ' 208小時 or 240小時
      If res2 <> 0 Then

        Dim Td As TimeSpan
        Dim thisEdatetime As Date = Edatetime
        Dim thisSdatetime As Date = Sdatetime
        Td = Edatetime.Subtract(Sdatetime)
        EZFn.deBugWrite("加班時間的起始日"&thisSdatetime.ToString())
        EZFn.deBugWrite("加班時間的結束日"&thisEdatetime.ToString())
        Dim min As Integer = 0
        EZFn.deBugWrite("班別mode"&CheckWkrecordMode)
        Dim res3 As Integer = Humanly.HumanlyUtility.GetNeedWorkTimeByClassset(classsetID)
        Dim diffMins As Integer = Td.Hours * 60
        EZFn.deBugWrite("班別id"&classsetID.ToString())
        EZFn.deBugWrite("應上班時間"&res3.ToString())
        EZFn.deBugWrite("當日加班時數"&ApplMins.ToString())
        min = Humanly.HumanlyUtility.GetADTimebyVaid85_86(user_info.Uid, Sdatetime)
        EZFn.deBugWrite("ADTimes"&min.ToString())
        If ApplMins + min + res3 > res2 * 60 Then
          room.Flag = "46"   '當日時數加上遲到早退的時數超過  forovertime applmisc
          Return room
        End If
      End If
    End If

#End Region

    room.Pass = true
    room.Flag = "1"
    Return room
  End Function

  Public ReadOnly Property OverTimeDayLimit() As Integer
    Get
      ' In hours; the checks compare it as Day × 60.
      Return overtimeset.Day
    End Get
  End Property

   ''' <summary>
   ''' Counts this vaid's minutes in the window, using ApplyMinsLabourLaw when IsLabourLawCount is
   ''' set and ApplyMins otherwise, then applies the merge settings.
   ''' </summary>
   Function GetMonthUsedMins(ByVal sdate As DateTime, ByVal edate As DateTime) As Integer
    Dim _total As Integer = 0
    Dim obj As WELVALIA.CommonClass.Overtime.OvertimeApplied
    obj = New WELVALIA.CommonClass.Overtime.OvertimeApplied(user_info.Uid, vacation_info.Vacation.Vaid, sdate, edate, false)
    If overtimeset.IsLabourLawCount Then
      _total += obj.ApplyMinsLabourLaw
    Else
      _total += obj.ApplyMins
    End If

    '增加檢查參數 20120719 #6 增加月結查詢相關mode
    If Param.Current.Application("OverAppl.IsSysconfigMerge").ToString() = "1" Then ' 1 為,與請假共用
      If Param.Current.Application("OverAppl.IsMonthLimitMergedWithProject").ToString() = "0" Then
        return _total            ' 不限定合併專案時。傳回查詢時數
      Else
        ' In merged-with-project mode, the result is ApplyMins for vaids 1 and 2 only. The value
        ' built above is dropped, and the labour-law choice no longer applies.
        Dim obj2 As New WELVALIA.CommonClass.Overtime.OvertimeApplied(user_info.Uid, 1, sdate, edate, false)
        Dim obj3 As New WELVALIA.CommonClass.Overtime.OvertimeApplied(user_info.Uid, 2, sdate, edate, false)
        return obj2.ApplyMins + obj3.ApplyMins
      End If
    Else
      ' Without the system merge, a positive Master adds the minutes of the vaid that
      ' GetMergedVaid resolves from it.
      If overtimeset.Master > 0 Then
        Dim obj2 As New WELVALIA.CommonClass.Overtime.OvertimeApplied(user_info.Uid, GetMergedVaid(overtimeset.Master), sdate, edate, false)
        _total += obj2.ApplyMins
      End If
      Return _total
    End If
  End Function

  Private Function GetMergedVaid(overtimeSetId As Integer) As Integer

    Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance()
    database.NewCommand("humanly")
    database.CommandType = CommandType.StoredProcedure
    database.CommandText = "[WELVALIA.CommonClass.dayoff.range.RangeCheckOvertimeBase_1]"
    database.ParametersAdd("@__overtimeSetId", overtimeSetId)
    ' The stored procedure's scalar result is returned as the vaid and is converted implicitly to
    ' Integer.
    return database.ExecuteScalar()
  End Function
   '取得日期為例假日的日期數 傳回整數
  Private Function GetInHolidy(ByVal baseDatetime As DateTime) As Integer
    Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance()
    database.NewCommand("humanly")
    database.CommandText = "[WELVALIA.CommonClass.dayoff.range.RangeCheckOvertimeBase_2]"
    database.CommandType = CommandType.StoredProcedure
    database.ParametersAdd("@__Sdatetime", baseDatetime)
    Dim dt As DataTable = database.GetDataTable("")
    ' Only the number of rows matters. It is the count of days the date-window check subtracts
    ' from the past interval.
    Return dt.Rows.Count
  End Function

  '傳回加班時數已申請時數
  Function GetMonthUsedMinsCharge(ByVal sdate As DateTime, ByVal edate As DateTime ) As Integer
    Return GetMonthUsedMinsCharge( sdate , edate , user_info.Uid )
  End Function

  ''' <summary>
  ''' Same merge rules as GetMonthUsedMins but with ApplyMinsMoney and without the labour-law
  ''' variant. The uid can differ from this user, while the vaid and overtime set still come from
  ''' this instance.
  ''' </summary>
  Function GetMonthUsedMinsCharge(ByVal sdate As DateTime, ByVal edate As DateTime ,ByVal uid as Integer ) As Integer
    Dim _total As Integer = 0
    Dim obj As WELVALIA.CommonClass.Overtime.OvertimeApplied
    obj = New WELVALIA.CommonClass.Overtime.OvertimeApplied(uid, vacation_info.Vacation.Vaid, sdate, edate, false)
    _total += obj.ApplyMinsMoney

    '增加檢查參數 20120719 #6 增加月結查詢相關mode
    If Param.Current.Application("OverAppl.IsSysconfigMerge").ToString() = "1" Then ' 1 為,與請假共用
      If Param.Current.Application("OverAppl.IsMonthLimitMergedWithProject").ToString() = "0" Then
        return _total            ' 不限定合併專案時。傳回查詢時數
      Else
        Dim obj2 As New WELVALIA.CommonClass.Overtime.OvertimeApplied(uid, 1, sdate, edate, false)
        Dim obj3 As New WELVALIA.CommonClass.Overtime.OvertimeApplied(uid, 2, sdate, edate, false)
        return obj2.ApplyMinsMoney + obj3.ApplyMinsMoney
      End If
    Else
      If overtimeset.Master > 0 Then
        Dim obj2 As New WELVALIA.CommonClass.Overtime.OvertimeApplied(uid, GetMergedVaid(overtimeset.Master), sdate, edate, false)
        _total += obj2.ApplyMinsMoney
      End If
      Return _total
    End If
  End Function
#Region " == 計費 == "
  ''' <summary>
  ''' 傳回已申請之金額
  ''' </summary>
  ''' <param name="sdate"></param>
  ''' <param name="edate"></param>
  ''' <returns></returns>
  ''' <remarks>20120412 resolve</remarks>
  Function GetMonthUsedMinsMoney(ByVal sdate As DateTime, ByVal edate As DateTime) As Integer
    ' Money-minute total for the window. It uses ApplyMinsLabourLawMoney under the labour-law
    ' count, otherwise ApplyMinsMoney, then follows the same merge branches as GetMonthUsedMins.
    Dim _total As Integer = 0
    Dim obj As WELVALIA.CommonClass.Overtime.OvertimeApplied
    obj = New WELVALIA.CommonClass.Overtime.OvertimeApplied(user_info.Uid, vacation_info.Vacation.Vaid, sdate, edate, false)
    If overtimeset.IsLabourLawCount Then
      _total += obj.ApplyMinsLabourLawMoney
    Else
      _total += obj.ApplyMinsMoney
    End If

    '增加檢查參數 20120719 #6 增加月結查詢相關mode
    If Param.Current.Application("OverAppl.IsSysconfigMerge").ToString() = "1" Then ' 1 為,與請假共用
      If Param.Current.Application("OverAppl.IsMonthLimitMergedWithProject").ToString() = "0" Then
        return _total            ' 不限定合併專案時。傳回查詢時數
      Else
        Dim obj2 As New WELVALIA.CommonClass.Overtime.OvertimeApplied(user_info.Uid, 1, sdate, edate, false)
        Dim obj3 As New WELVALIA.CommonClass.Overtime.OvertimeApplied(user_info.Uid, 2, sdate, edate, false)
        return obj2.ApplyMinsMoney + obj3.ApplyMinsMoney
      End If
    Else
      If overtimeset.Master > 0 Then
        Dim obj2 As New WELVALIA.CommonClass.Overtime.OvertimeApplied(user_info.Uid, GetMergedVaid(overtimeset.Master), sdate, edate, false)
        _total += obj2.ApplyMinsMoney
      End If
      Return _total
    End If
  End Function
  ''' <summary>
  ''' 是否檢查加班金額
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property CheckMoney() As Boolean
    Get
      ' Only the exact value "1" turns the money checks on.
      Return If(Param.Current.Application("OverAppl.CheckOvertimeMoney") = "1", True, False)
    End Get
  End Property
  ''' <summary>
  ''' 是否為計費
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Protected ReadOnly Property IsCharge() As Boolean
    Get
      ' Modes 1, 2 and 3 count as charged, and any other value does not. Only mode 3 changes how
      ' the charge minutes are computed.
      If m_overtimeCharge = 1 Then
        Return True
      ElseIf m_overtimeCharge = 2 Then
        Return True
      ElseIf m_overtimeCharge = 3 Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property
#End Region
End Class
End Namespace
