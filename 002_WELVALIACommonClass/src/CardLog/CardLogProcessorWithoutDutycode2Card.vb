' Picks which of a day's card-clock rows count as the morning sign-in (Amst) and the afternoon
' sign-out (Pmet) for a two-swipe shift, and derives the credited times Camet, Cpmst and Cpmet and
' the afternoon minutes PmInps from them. It does this by overriding hooks of
' CardLogProcessorWithoutDutycode. AmstTest and PmetTest accept or reject individual rows, and
' ProcessNoSetSigntime places a lone swipe that neither test assigned. The computed properties
' read the shared p_AttendAmst, p_AttendAmet and p_AttendPmet slots against the p_Classset shift
' times, so their results depend on what the row handling has stored in those slots. Three
' subclasses change these time rules for particular sites.
Imports WELVALIA.CommonClass.Human
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Tools
Imports WELVALIA.CommonClass.DatabaseUtility
Imports Newtonsoft.Json.Linq
Imports LumenWorks.Framework.IO.Csv

Namespace CardLog

    ''' <summary>
    ''' Two-swipe variant: the rules below judge a morning sign-in and an afternoon sign-out only,
    ''' and treat any further card rows through the inherited logic.
    ''' </summary>
    Public Class CardLogProcessorWithoutDutycode2Card
        Inherits CardLogProcessorWithoutDutycode

        ''' <summary>
        ''' Passes employee id, work date and shift settings unchanged to the base constructor; the
        ''' class adds no state of its own.
        ''' </summary>
        Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classset As hum_classset.HumClasssetStruct)
            MyBase.New(uid, dated, classset)
        End Sub

        ''' <summary>
        ''' Returns True when this row should become, or replace, the morning sign-in held in
        ''' p_AttendAmst, and False to leave the row for other slots.
        ''' </summary>
        Protected Overrides Function AmstTest(ByVal row As DataRow) As Boolean
            Dim tmpAmst As Date
            Dim tmpAmet As Date
            Dim tmpPmst As Date

            '不需要計算卡鐘 及 卡緇無資料or卡緇enalbe==false者
            If Not cardnum.NeedAmst And cardnum.IsHumClasssetCardNumEnable Then
                Return False
            End If

            '早上簽到時段過了就不可以再簽
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendAmst.IsClosed=" & Me.p_AttendAmst.IsClosed)
            ' Once the morning sign-in slot is closed, no later row can take it, whatever its
            ' time.
            If Me.p_AttendAmst.IsClosed Then
                '早上簽到時段過了就不可以再簽
                Return False
            End If

            '處理因請假後，抓不到時段csAmetDatetime問題
            '當卡鈡刷一筆，卡緇為未出勤，當天不是請假，而且已經超過簽到時間才刷卡，卡緇有刷表示有出勤，不可以丟掉有時段的那一筆
            If Me.Classset.ClasssetId > 0 And WELVALIA.CommonClass.Param.Current.Application("CardLogProcessor.JudgeELamet") = "1" Then
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("HumanlyUtility.Isvacation=" & WELVALIA.CommonClass.humanly.HumanlyUtility.Isvacation(Me.Uid, Me.Dated))
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("HumanlyUtility.GetCardnum(Uid, Dated)=" & WELVALIA.CommonClass.humanly.HumanlyUtility.GetCardnum(Me.Uid, Me.Dated))
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Date.Compare(GetSigntime(row), Classset.ElametDatetime)" & Date.Compare(CardLogProcessorBase.GetSigntime(row), Classset.ElametDatetime))
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("HumNoteDetail.AmOutPs=" & Me.HumNoteDetail.AmOutPs)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Classset.NtAminps=" & Me.Classset.NtAminps)

                ' VB And does not short-circuit, so GetCardnum and Isvacation run even when
                ' CardLogHt.Count is not 1. With one swipe on a 未出勤 non-vacation day, a swipe at
                ' or after ElametDatetime is refused as sign-in while AmOutPs is below NtAminps.
                If Me.CardLogHt.Count = 1 And WELVALIA.CommonClass.humanly.HumanlyUtility.GetCardnum(Me.Uid, Me.Dated) = EnumCardnumValue.未出勤 And Date.Compare(CardLogProcessorBase.GetSigntime(row), Me.Classset.ElametDatetime) >= 0 And Not WELVALIA.CommonClass.humanly.HumanlyUtility.Isvacation(Me.Uid, Me.Dated) And Me.HumNoteDetail.AmOutPs < Me.Classset.NtAminps Then
                    Return False
                End If

                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Me.CardLogHt.Count=" & Me.CardLogHt.Count)

                ' This block runs for any single-swipe 未出勤 day without vacation, and it can reject
                ' the row even when the check above let it pass.
                If WELVALIA.CommonClass.humanly.HumanlyUtility.GetCardnum(Me.Uid, Me.Dated) = EnumCardnumValue.未出勤 And Me.CardLogHt.Count = 1 And Not WELVALIA.CommonClass.humanly.HumanlyUtility.Isvacation(Me.Uid, Me.Dated) Then
                    'Me.CardLogHt.Count == 1未出勤即為一筆卡鐘，且未請假

                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("HumNoteDetail.PmOutComplete=" & Me.HumNoteDetail.PmOutComplete)
                    ' With the whole afternoon on leave, the sign-in limit starts one minute
                    ' before the morning end (for example 11:59 for a 12:00 Amet).
                    If Me.HumNoteDetail.PmOutComplete Then
                        '下午完全請假
                        tmpAmet = Me.Classset.AmetDatetime.AddMinutes(-1)
                        If Not Me.HumNoteDetail.MinSdateTime Is Nothing Then
                            If Not Me.HumNoteDetail.AmOutComplete Then
                                ' A leave start time narrows the limit only when the morning is
                                ' not also fully on leave; otherwise the one-minute-early limit
                                ' stays.
                                tmpAmet = TimeCalculate.Least_datetime(CDate(Me.HumNoteDetail.MinSdateTime), tmpAmet)
                            End If
                        End If
                        ' A swipe later than the limit is refused as sign-in, so a lone late swipe
                        ' stays free for the sign-out test.
                        If Date.Compare(CardLogProcessorBase.GetSigntime(row), tmpAmet) > 0 Then
                            '刷卡時間要>上班時間
                            Return False
                        End If
                    End If
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("HumNoteDetail.PmOutComplete=" & Me.HumNoteDetail.PmOutComplete)

                    ' With the whole morning on leave, the limit is the afternoon start, moved
                    ' through Greatest_datetime with the leave end time when the afternoon is not
                    ' fully on leave.
                    If Me.HumNoteDetail.AmOutComplete Then
                        tmpPmst = Me.Classset.PmstDatetime
                        If Not Me.HumNoteDetail.MaxEdateTime Is Nothing Then
                            If Not Me.HumNoteDetail.PmOutComplete Then
                                tmpPmst = TimeCalculate.Greatest_datetime(CDate(Me.HumNoteDetail.MaxEdateTime), tmpPmst)
                            End If
                        End If
                        ' A swipe after that limit is refused as sign-in.
                        If Date.Compare(CardLogProcessorBase.GetSigntime(row), tmpPmst) > 0 Then
                            '刷卡時間要<下班時間
                            Return False
                        End If

                    End If
                End If
            End If

            tmpAmst = CardLogProcessorBase.GetSigntime(row)

            ' With no sign-in stored yet, the first row that reaches here is accepted.
            If Not Me.p_AttendAmst.HasValue Then Return True

            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.ClasssetId=" & p_Classset.ClasssetId)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("tmpSigntime=" & tmpAmst)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendAmst.Datetime=" & Me.p_AttendAmst.Datetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.AmstDatetime=" & Me.p_Classset.AmstDatetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendAmst.Datetime.ToString(""mm:ss"")=" & Me.p_AttendAmst.Datetime.ToString("mm:ss"))
            ' With no shift assigned (ClasssetId 0), an existing sign-in can be replaced unless
            ' the new swipe is exactly the shift start time.
            If Me.p_Classset.ClasssetId = 0 And Date.Compare(tmpAmst, Me.p_Classset.AmstDatetime) <> 0 Then
                '非卡鐘時間相等時，才可替換
                If p_AttendAmst.Datetime.ToString("HH:mm:ss") = "00:00:00" Then
                    Return True
                End If
                ' Otherwise only an earlier swipe replaces it.
                If Date.Compare(tmpAmst, Me.p_AttendAmst.Datetime) < 0 Then
                    Return True
                End If
            End If
            ' The general rule keeps the earliest swipe. For example, with a stored sign-in of
            ' 08:40 and a morning end of 12:00, a row at 08:25 replaces it, but a row at 08:50 or
            ' 12:10 does not.
            If Date.Compare(tmpAmst, Me.p_AttendAmst.Datetime) < 0 And Date.Compare(tmpAmst, Me.p_Classset.AmetDatetime) < 0 Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Returns True when the row may serve as the afternoon sign-out. After the guards and the
        ''' single-swipe rules below, the decision falls through to the base test.
        ''' </summary>
        Protected Overrides Function PmetTest(ByVal row As DataRow) As Boolean
            Dim tmpAmet As Date
            Dim tmpPmst As Date
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("PmetTest")
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("GetSigntime(row)=" & GetSigntime(row))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Classset.AmstDatetime=" & Classset.AmstDatetime)

            '早上都沒上班，那麼不可以抓下班卡鐘 2014-1-7  
            If Date.Compare(CardLogProcessorBase.GetSigntime(row), Me.Classset.AmstDatetime) < 0 Then
                Return False
            End If

            '下班卡鐘要大於開始下班卡鐘，或大於已取得的下班前五分鐘
            If Date.Compare(CardLogProcessorBase.GetSigntime(row), Me.p_AttendAmst.Datetime.AddMinutes(5)) < 0 Then
                Return False
            End If

            '處理當天只有一筆卡鐘紀錄，卡鐘鐘要判斷下班卡鐘 2011/08/15
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Me.CardLogHt.Count=" & Me.CardLogHt.Count)
            ' This is the same single-swipe, 未出勤, non-vacation case as in AmstTest, gated by the
            ' same JudgeELamet setting. Here it can accept the row outright instead of only
            ' rejecting it.
            If WELVALIA.CommonClass.humanly.HumanlyUtility.GetCardnum(Me.Uid, Me.Dated) = EnumCardnumValue.未出勤 And Me.CardLogHt.Count = 1 And Not WELVALIA.CommonClass.humanly.HumanlyUtility.Isvacation(Me.Uid, Me.Dated) And WELVALIA.CommonClass.Param.Current.Application("CardLogProcessor.JudgeELamet") = "1" Then
                '未出勤且只有一筆卡鐘 

                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("HumNoteDetail.PmOutComplete=" & Me.HumNoteDetail.PmOutComplete)
                If Me.HumNoteDetail.PmOutComplete Then
                    '下午完全請假時 上午可以有一筆上班卡
                    tmpAmet = Me.Classset.AmetDatetime.AddMinutes(-1)
                    If Not Me.HumNoteDetail.MinSdateTime Is Nothing Then
                        ' Unlike AmstTest, the leave start time replaces the limit outright
                        ' instead of being combined with it, and the AmOutComplete state is not
                        ' checked.
                        tmpAmet = CDate(Me.HumNoteDetail.MinSdateTime)
                    End If
                    If Date.Compare(CardLogProcessorBase.GetSigntime(row), tmpAmet) > 0 Then
                        Return True
                    End If
                End If
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("HumNoteDetail.PmOutComplete=" & Me.HumNoteDetail.PmOutComplete)

                If Me.HumNoteDetail.AmOutComplete Then
                    '上午完全請假
                    tmpPmst = Me.Classset.PmstDatetime
                    If Not Me.HumNoteDetail.MaxEdateTime Is Nothing Then
                        tmpPmst = CDate(Me.HumNoteDetail.MaxEdateTime)
                    End If
                    ' A lone swipe after the afternoon start, or after the leave end when one
                    ' exists, is accepted as sign-out.
                    If Date.Compare(CardLogProcessorBase.GetSigntime(row), tmpPmst) > 0 Then
                        Return True
                    End If
                End If

            End If

            ' Rows not accepted above are judged by the inherited sign-out test.
            Return MyBase.PmetTest(row)
        End Function

        ''' <summary>
        ''' Credited morning end. It is derived from the stored sign-out and sign-in slots and the
        ''' shift's Amet and Elamet times, plus the schedule's extra morning minutes.
        ''' </summary>
        Protected Overrides ReadOnly Property Camet() As Date
            Get
                '如果刷卡時間小於上班時間，且還未寫入刷卡時間
                If Date.Compare(Me.p_AttendPmet.Datetime, Me.p_Classset.AmetDatetime) < 0 Then
                    Return Me.p_AttendPmet.Datetime
                End If

                '如果刷卡時間大於上班時間，且還未寫入刷卡時間

                Dim tmpCamet As Date = Me.p_Classset.ElametDatetime
                tmpCamet = tmpCamet.AddMinutes(ClasssetSchedule.AminpsPlusMinutes)  '加上彈性時數 2011-06-18
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("IsAmstElapse=" & IsAmstElapse)
                ' After a flexible late morning start with the afternoon fully on leave, the
                ' sign-out is passed to Least_datetime with Elamet plus the extra minutes.
                If IsAmstElapse Then
                    If Me.HumNoteDetail.PmOutComplete Then
                        '早上彈性遲到and下午完全請假，下班怪動，下班時間不能算第二天凌晨一二點的怪動
                        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("早上彈性遲到and下午完全請假")
                        Return TimeCalculate.Least_datetime(Me.p_AttendPmet.Datetime, tmpCamet)
                    End If
                End If


                '20091009 處理無請假卡片異常靠左問題
                ' export 出勤狀況為 未出勤 非國定假日 無 掃描 無 補登 無 ，正常排程應為上班時間08:30 下班17:30
                'Amst(null - 無排時)，戳記時間16:00，應為 24:00-(17:30-16:00)=22:30
                tmpCamet = Me.p_Classset.AmetDatetime
                ' ClasssetSchedule.AminpsPlusMinutes shifts the morning end. For example, a 12:00
                ' Amet with 10 extra minutes gives 12:10.
                tmpCamet = tmpCamet.AddMinutes(ClasssetSchedule.AminpsPlusMinutes)  '加上彈性時數 2011-06-18
                ' A sign-out after Elamet credits the adjusted morning end directly, without
                ' looking at the stored morning sign-out.
                If Date.Compare(Me.p_AttendPmet.Datetime, Me.p_Classset.ElametDatetime) > 0 Then
                    '20080424未過最早上班方法，但過最爸上班方法，則只要不要大於Tim
                    '那最小的值，則就不能小於最早的值
                    Return tmpCamet
                End If

                ' Otherwise the stored morning sign-out p_AttendAmet is passed to Least_datetime
                ' together with the adjusted morning end.
                Return TimeCalculate.Least_datetime(Me.p_AttendAmet.Datetime, tmpCamet)
            End Get
        End Property

        ''' <summary>
        ''' Credited afternoon start. When the sign-in falls after the credited morning end, it
        ''' comes from Greatest_datetime of the sign-in and the afternoon sign-start time; otherwise
        ''' the base rule applies.
        ''' </summary>
        Protected Overrides ReadOnly Property Cpmst() As Date
            Get
                If Date.Compare(Me.p_AttendAmst.Datetime, Me.Camet) > 0 Then
                    Return TimeCalculate.Greatest_datetime(Me.p_AttendAmst.Datetime, Me.p_Classset.PmstSignStartDatetime)
                End If

                Return MyBase.Cpmst

            End Get
        End Property

        ''' <summary>
        ''' True when the morning sign-in actually falls inside the flexible afternoon start window;
        ''' the debug lines have no effect on the result.
        ''' </summary>
        Protected Overrides ReadOnly Property IsPmstElapse() As Boolean
            Get
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendAmst.Datetime:" & p_AttendAmst.Datetime.ToString)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.PmstDatetime:" & p_Classset.PmstDatetime.ToString)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("DateTime.Compare" & DateTime.Compare(p_AttendAmst.Datetime, p_Classset.PmstDatetime).ToString)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("==========================")
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendAmst.Datetime:" & p_AttendAmst.Datetime.ToString)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.ElpmstDatetime:" & p_Classset.ElpmstDatetime)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("DateTime.Compare" & DateTime.Compare(p_AttendAmst.Datetime, p_Classset.ElpmstDatetime).ToString)

                ' Both bounds are inclusive. For example, with Pmst 13:00 and Elpmst 13:30,
                ' sign-ins at 13:00, 13:10 and 13:30 give True, and 13:31 gives False.
                If Date.Compare(p_AttendAmst.Datetime, p_Classset.PmstDatetime) >= 0 And Date.Compare(p_AttendAmst.Datetime, p_Classset.ElpmstDatetime) <= 0 Then
                    Return True
                End If

                Return False
            End Get
        End Property

        ''' <summary>
        ''' Credited afternoon end, built from the stored sign-out and a limit that depends on
        ''' whether either flexible-start flag is set.
        ''' </summary>
        Protected Overrides ReadOnly Property Cpmet() As Date
            Get
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Cpmet")
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("IsAmstElapse=" & IsAmstElapse)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("IsPmstElapse=" & IsPmstElapse)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendPmet.Datetime=" & p_AttendPmet.Datetime)
                '20100602 add
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.ElpmetDatetime=" & p_Classset.ElpmetDatetime)

                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.PmetDatetime=" & p_Classset.PmetDatetime)

                ' Or evaluates both properties, so IsAmstElapse and IsPmstElapse are both read
                ' here as well as in the debug lines above.
                If IsAmstElapse Or IsPmstElapse Then
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("下午彈性遲到")
                    Dim csAmstSignStartDatetime As Date = p_Classset.ElpmetDatetime
                    csAmstSignStartDatetime = csAmstSignStartDatetime.AddMinutes(ClasssetSchedule.PminpsPlusMinutes)  '加上彈性時數 2011-06-18
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("增減時數後csAmstSignStartDatetime" & csAmstSignStartDatetime)
                    ' For a flexible start, the limit is the flexible end time Elpmet plus
                    ' PminpsPlusMinutes; the variable name does not reflect what it holds.
                    Return TimeCalculate.Least_datetime(Me.p_AttendPmet.Datetime, csAmstSignStartDatetime)
                Else
                    Dim tmpCpmet As Date = p_Classset.PmetDatetime
                    ' For a normal start, the limit is the regular Pmet plus the same extra
                    ' afternoon minutes.
                    tmpCpmet = tmpCpmet.AddMinutes(ClasssetSchedule.PminpsPlusMinutes)  '加上彈性時數 2011-06-18
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.PmetDatetime)=" & TimeCalculate.Least_datetime(Me.p_AttendPmet.Datetime, tmpCpmet).ToString)
                    Return TimeCalculate.Least_datetime(Me.p_AttendPmet.Datetime, tmpCpmet)
                End If

            End Get
        End Property

        ''' <summary>
        ''' Places a row that neither test assigned, but only when it is the day's only card log and
        ''' both the sign-in and sign-out slots are still empty; otherwise it does nothing.
        ''' </summary>
        Protected Overrides Sub ProcessNoSetSigntime(ByVal row As DataRow)
            Dim tmpSigntime As Date = GetSigntime(row)
            Dim tmpDoorid As String = CType(row("crdcl_doorid"), String)
            If CardlogNumber = 1 And Not Me.p_AttendAmst.HasValue And Not Me.p_AttendPmet.HasValue Then
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("只有一筆刷卡紀錄且未被當作各時段刷卡，若較靠近上班則為上班卡")
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("OnlyOneSigntime=" & tmpSigntime.ToString("yyyy-MM-dd HH:mm"))
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Classset.AmstDatetime=" & Classset.AmstDatetime.ToString("yyyy-MM-dd HH:mm"))
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Classset.PmetDatetime=" & Classset.PmetDatetime.ToString("yyyy-MM-dd HH:mm"))
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("OnlyOneSigntime.Subtract(Classset.AmstDatetime).TotalMinutes=" & tmpSigntime.Subtract(Classset.AmstDatetime).TotalMinutes)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Classset.PmetDatetime.Subtract(OnlyOneSigntime).TotalMinutes=" & Classset.PmetDatetime.Subtract(tmpSigntime).TotalMinutes)

                ' The swipe goes to whichever end of the shift it is nearer. For example, with
                ' 08:30 to 17:30 and a swipe at 16:00, it is 450 minutes after the start and 90
                ' before the end, so 450 > 90 stores it as sign-out. A swipe exactly midway ties
                ' and becomes the sign-in.
                If tmpSigntime.Subtract(Classset.AmstDatetime).TotalMinutes > Classset.PmetDatetime.Subtract(tmpSigntime).TotalMinutes Then
                    '放近下班卡
                    Me.p_AttendPmet.SetValue(tmpSigntime, tmpDoorid)
                Else
                    Me.p_AttendAmst.SetValue(tmpSigntime, tmpDoorid)
                End If
            End If
        End Sub

        ''' <summary>
        ''' 下午實到時間
        ''' </summary>
        Protected Overrides ReadOnly Property PmInps() As Integer
            Get
                ' Without a morning sign-in, no afternoon minutes are credited; otherwise the base
                ' calculation is used.
                If Not Me.p_AttendAmst.HasValue Then
                    Return 0
                End If
                Return MyBase.PmInps

            End Get
        End Property

    End Class

    ''' <summary>
    ''' Site variant: widens the afternoon flexible-start test, and changes Camet, Cpmet and PmInps.
    ''' </summary>
    Public Class CardLogProcessorWithoutDutycode2Card_BRATAREX
        Inherits CardLogProcessorWithoutDutycode2Card

        Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classset As hum_classset.HumClasssetStruct)
            MyBase.New(uid, dated, classset)
        End Sub
        Protected Overrides ReadOnly Property IsPmstElapse() As Boolean
            Get

                ' An extra True case is added: a sign-in after the shift start but no later than
                ' the latest flexible morning start Elamst. For example, with Amst 08:30 and
                ' Elamst 09:00, a sign-in at 08:45 counts, while 08:30 itself does not.
                If Date.Compare(Me.p_AttendAmst.Datetime, Me.p_Classset.AmstDatetime) > 0 And Date.Compare(Me.p_AttendAmst.Datetime, Me.p_Classset.ElamstDatetime) <= 0 Then
                    Return True
                End If
                ' The inherited window test for the afternoon start is kept unchanged as a second
                ' way to get True.
                If Date.Compare(Me.p_AttendAmst.Datetime, Me.p_Classset.PmstDatetime) >= 0 And Date.Compare(Me.p_AttendAmst.Datetime, Me.p_Classset.ElpmstDatetime) <= 0 Then
                    Return True
                End If

                Return False
            End Get
        End Property

        ''' <summary>
        ''' Same shape as the parent Camet, but with no extra flexible minutes and no IsAmstElapse
        ''' condition.
        ''' </summary>
        Protected Overrides ReadOnly Property Camet() As Date
            Get
                '如果刷卡時間小於上班時間，且還未寫入刷卡時間
                If Date.Compare(Me.p_AttendPmet.Datetime, Me.p_Classset.AmetDatetime) < 0 Then
                    Return Me.p_AttendPmet.Datetime
                End If

                '如果刷卡時間大於上班時間，且還未寫入刷卡時間
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("===========================Camet===========================")
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendPmet.Datetime=====" & Me.p_AttendPmet.Datetime.ToString)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.AmetDatetime=====" & p_Classset.AmetDatetime)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.ElametDatetime=====" & p_Classset.ElametDatetime)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("===========================Camet===========================")
                ' With the afternoon fully on leave, the sign-out is passed to Least_datetime with
                ' Elamet, before the Elamet comparison below is reached.
                If Me.HumNoteDetail.PmOutComplete Then
                    Return TimeCalculate.Least_datetime(Me.p_AttendPmet.Datetime, p_Classset.ElametDatetime)
                End If
                ' A sign-out after Elamet credits the plain morning end Amet.
                If Date.Compare(Me.p_AttendPmet.Datetime, p_Classset.ElametDatetime) > 0 Then
                    '20080424未過最早上班方法，但過最爸上班方法，則只要不要大於Tim
                    '那最小的值，則就不能小於最早的值

                    Return p_Classset.AmetDatetime
                End If
                ' Otherwise the stored morning sign-out is passed to Least_datetime with Amet.
                Return TimeCalculate.Least_datetime(Me.p_AttendAmet.Datetime, p_Classset.AmetDatetime)

            End Get
        End Property

        Protected Overrides ReadOnly Property Cpmet() As Date
            Get
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Cpmet")
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("IsAmstElapse=" & IsAmstElapse)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("IsPmstElapse=" & IsPmstElapse)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendPmet.Datetime=" & p_AttendPmet.Datetime)
                '20100602 add
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.ElpmetDatetime=" & p_Classset.ElpmetDatetime)

                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.PmetDatetime=" & p_Classset.PmetDatetime)

                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("HumNoteDetail.PmOutComplete== " & Me.HumNoteDetail.PmOutComplete)

                ' Both branches make the same call, so the result is Least_datetime of the
                ' sign-out and Elpmet whatever the flags hold; the flags are read only for
                ' logging.
                If IsAmstElapse And IsPmstElapse Then
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.ElpmetDatetime)=" & TimeCalculate.Least_datetime(Me.p_AttendPmet.Datetime, p_Classset.ElpmetDatetime).ToString)
                    Return TimeCalculate.Least_datetime(Me.p_AttendPmet.Datetime, p_Classset.ElpmetDatetime)
                Else
                    Return TimeCalculate.Least_datetime(Me.p_AttendPmet.Datetime, p_Classset.ElpmetDatetime)
                End If
            End Get
        End Property

        '不論彈性上下班皆可補助
        Protected Overrides ReadOnly Property PmInps() As Integer
            Get
                ' When the card state is 請假 and Isvacation is also true, no afternoon minutes are
                ' credited.
                If cardnum.CardnumValue = EnumCardnumValue.請假 And WELVALIA.CommonClass.humanly.HumanlyUtility.Isvacation(Me.Uid, Me.Dated) Then
                    '請假時不計算實到時數2014-1-7
                    Return 0
                End If

                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>PmInps")
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>Cpmst=" & Me.Cpmst)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>Cpmet=" & Me.Cpmet)
                ' The minutes come from the span between the credited afternoon start Cpmst and
                ' end Cpmet, which in turn read Camet and the stored slots.
                Dim ts As TimeSpan = TimeCalculate.DateTimeDiff(Me.Cpmst, Me.Cpmet)

                ' CInt rounds fractional minutes to the nearest whole number, with halves going to
                ' the even value.
                Dim tmpPmInps As Integer = CInt(ts.TotalMinutes)
                ' A negative span, for example when the end lies before the start, credits zero.
                If tmpPmInps < 0 Then Return 0

                ' The result is capped so that morning plus afternoon never exceeds the shift's
                ' WorkMinutes. For example, with 480 work minutes, 240 morning minutes and a
                ' 270-minute span, 240 is returned.
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("=======================ttttttttttttttttttttttttttt=======================")
                '傳回最小值2014-01-07 舊ewautility正常為排時時數，彈性打卡時才為最大時數
                Return Math.Min(Me.p_Classset.ClassSetObj.WorkMinutes - Me.AmInps, tmpPmInps)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Site variant: only Camet changes, adding a special case for the shift named "L制".
    ''' </summary>
    Public Class CardLogProcessorWithoutDutycode2Card_Ralvivel101
        Inherits CardLogProcessorWithoutDutycode2Card

        Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classset As hum_classset.HumClasssetStruct)
            MyBase.New(uid, dated, classset)
        End Sub

        '調整L制上班時間
        Protected Overrides ReadOnly Property Camet() As Date

            Get
                '如果刷卡時間小於上班時間，且還未寫入刷卡時間
                If Date.Compare(Me.p_AttendPmet.Datetime, Me.p_Classset.AmetDatetime) < 0 Then
                    ' As in the parent, a sign-out before the morning end is credited as the
                    ' morning end.
                    Return Me.p_AttendPmet.Datetime
                End If


                ' Only a flexible late start combined with a fully taken afternoon leave reaches
                ' the shift-name check below.
                If (IsAmstElapse) Then
                    If Me.HumNoteDetail.PmOutComplete Then
                        ' The match is an exact string comparison on ClasssetName, so any other
                        ' name, spelling or spacing skips this case.
                        If Me.p_Classset.ClasssetName = "L制" Then
                            WELVALIA.CommonClass.Utility.EZFn.Write("L制")
                            '為了要判斷上班卡到底是哪一筆
                            WELVALIA.CommonClass.Utility.EZFn.Write("p_AttendAmst.HasValue=" & Me.p_AttendAmst.HasValue)
                            If Me.p_AttendAmst.HasValue Then
                                ' Fixed 08:30 and 09:00 times of day are compared against the
                                ' sign-in's TimeSpan, regardless of the shift's own start times.
                                Dim tmpSt As TimeSpan = TimeSpan.Parse("08:30")
                                Dim tmpEt As TimeSpan = TimeSpan.Parse("09:00")

                                WELVALIA.CommonClass.Utility.EZFn.Write("上午簽到 p_AttendAmst.TimeSpan=" & Me.p_AttendAmst.TimeSpan.ToString)
                                ' A sign-in inside that window credits the plain morning end Amet.
                                ' Outside it, the code falls through to the Elamet rule below.
                                If WELVALIA.CommonClass.Utility.TimeCalculate.TimeSpanBetweenEdge(Me.p_AttendAmst.TimeSpan, tmpSt, tmpEt) Then
                                    WELVALIA.CommonClass.Utility.EZFn.Write("上午簽退 p_Classset.AmetDatetime=" & Me.p_Classset.AmetDatetime.ToString("HH:mm"))
                                    Return Me.p_Classset.AmetDatetime
                                End If

                            End If
                        End If
                        ' Other names, or sign-ins outside the window, pass the sign-out and
                        ' Elamet to Least_datetime.
                        Return TimeCalculate.Least_datetime(Me.p_AttendPmet.Datetime, p_Classset.ElametDatetime)
                    End If
                End If

                '20080424未過最早上班方法，但過最爸上班方法，則只要不要大於Tim
                '那最小的值，則就不能小於最早的值
                If Date.Compare(Me.p_AttendPmet.Datetime, p_Classset.ElametDatetime) > 0 Then
                    ' A sign-out after Elamet credits Amet, with no extra flexible minutes, unlike
                    ' the parent class.
                    Return p_Classset.AmetDatetime
                End If

                ' Otherwise the stored morning sign-out is passed to Least_datetime with Amet.
                Return TimeCalculate.Least_datetime(Me.p_AttendAmet.Datetime, p_Classset.AmetDatetime)

            End Get
        End Property
    End Class

    ''' <summary>
    ''' Site variant: narrows the morning flexible-start test, and adds a late-arrival branch to
    ''' Camet and Cpmet.
    ''' </summary>
    Public Class CardLogProcessorWithoutDutycode2CardDaldara
        Inherits CardLogProcessorWithoutDutycode2Card

        Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classset As hum_classset.HumClasssetStruct)
            MyBase.New(uid, dated, classset)
        End Sub


        Protected Overrides ReadOnly Property IsAmstElapse() As Boolean
            Get
                ' True only for a sign-in strictly after the shift start and no later than Elamst.
                ' For example, with 08:30 and 09:00, a sign-in at 08:30 gives False, 08:45 gives
                ' True and 09:05 gives False.
                If Date.Compare(Me.p_AttendAmst.Datetime, Me.p_Classset.AmstDatetime) > 0 And Date.Compare(Me.p_AttendAmst.Datetime, Me.p_Classset.ElamstDatetime) <= 0 Then
                    Return True
                End If

                Return False
            End Get
        End Property

        ''' <summary>
        ''' The order of the checks matters: the early sign-out case comes first, then the flexible
        ''' start with afternoon leave, then a sign-in beyond the flexible window, and finally the
        ''' sign-out after Elamet.
        ''' </summary>
        Protected Overrides ReadOnly Property Camet() As Date
            Get
                '  Camet = (datEt 且 晚於每日最早上班方法) 或 (datSfActm 且 早於每日最晚上班方法),TIM,min(datBhActm,TIM),"Camet") );
                '如果刷卡時間小於上班時間，且還未寫入刷卡時間
                If Date.Compare(Me.p_AttendPmet.Datetime, Me.p_Classset.AmetDatetime) < 0 Then
                    Return Me.p_AttendPmet.Datetime
                End If
                If (IsAmstElapse) Then
                    If Me.HumNoteDetail.PmOutComplete Then
                        ' A flexible late start with the whole afternoon on leave passes the
                        ' sign-out and Elamet to Least_datetime.
                        Return TimeCalculate.Least_datetime(Me.p_AttendPmet.Datetime, p_Classset.ElametDatetime)
                    End If
                End If
                ' A sign-in later than Elamst credits the shift's Ntamet time, before the sign-out
                ' is considered at all.
                If Date.Compare(Me.p_AttendAmst.Datetime, p_Classset.ElamstDatetime) > 0 Then
                    Return p_Classset.NtametDatetime
                End If
                ' A sign-out after Elamet credits the plain morning end.
                If Date.Compare(Me.p_AttendPmet.Datetime, p_Classset.ElametDatetime) > 0 Then
                    Return p_Classset.AmetDatetime
                End If

                ' Otherwise the stored morning sign-out is passed to Least_datetime with Amet.
                Return TimeCalculate.Least_datetime(Me.p_AttendAmet.Datetime, p_Classset.AmetDatetime)
            End Get
        End Property

        Protected Overrides ReadOnly Property Cpmet() As Date
            Get

                '  Cpmet=  (下班彈性遲到 且 剛進入下班區間) 或 (上班彈性遲到 且 下班遲到),TIM,Min(datBhPctm,CStr(intPminps-intAminps)+"MI",TIM),Min(datBhPctm,CHTime("NtPmet"),TIM),min(datBhPctm,CHTime("Pmet"),TIM),"Cpmet") );
                If (IsAmstElapse Or IsPmstElapse) Then
                    '  Cpmst = (上班彈性遲到 且 剛進入上班區間) Min(datBhPctst,CStr(intPminps-intAminps)+"MI",TIM),min(datBhPctst,CHTime("NtAmst")
                    Return TimeCalculate.Least_datetime(Me.p_AttendPmet.Datetime, p_Classset.ElpmetDatetime)
                Else
                    '下班彈性遲到 且 上班非彈性遲時則補充簽到
                    If Date.Compare(Me.p_AttendAmst.Datetime, Me.p_Classset.ElamstDatetime) > 0 Then
                        ' Without a flexible start, a sign-in later than Elamst is limited by
                        ' Ntpmet instead of the regular afternoon end.
                        Return TimeCalculate.Least_datetime(Me.p_AttendPmet.Datetime, p_Classset.NtpmetDatetime)
                    End If
                    ' An on-time sign-in uses the regular afternoon end Pmet, with no extra
                    ' minutes added.
                    Return TimeCalculate.Least_datetime(Me.p_AttendPmet.Datetime, p_Classset.PmetDatetime)
                End If

            End Get
        End Property

    End Class

End Namespace
