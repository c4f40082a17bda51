' Variants of the no-duty-code card-log processor that sort one day's punch rows into four slots:
' am sign-in (p_AttendAmst), am sign-out (p_AttendAmet), pm sign-in (p_AttendPmst) and pm sign-out
' (p_AttendPmet). The computed times such as Camet and Cpmet are then derived from those slots and
' the class schedule in Classset. AddItem drives the sorting. It runs an optional pm sign-out
' pre-step, then asks AmstTest, AmetTest and PmstTest in that order and stores the row in the
' first slot that accepts it. Camet and Cpmet only read the slots, so their results reflect only
' the rows added so far. The Lanroro line adds a morning cut-off and a fallback pm sign-out;
' BRATAREX, ALMELIA and Brimedor shift a window or the pm start.
Imports WELVALIA.CommonClass.Utility
Namespace CardLog
    Public Class CardLogProcessorWithoutDutycode3Card
        Inherits CardLogProcessorWithoutDutycode2Card
        Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classset As WELVALIA.CommonClass.hum_classset.HumClasssetStruct)
            MyBase.New(uid, dated, classset)
        End Sub
        Protected Overrides ReadOnly Property IsPmstElapse() As Boolean
            Get
                ' True only when the pm sign-in is strictly after PmstDatetime and no later than
                ' ElpmstDatetime. For example, with Pmst 13:30 and Elpmst 13:45, a 13:40 sign-in
                ' gives True, while 13:30 or 13:50 gives False. Both comparisons are always
                ' evaluated because And does not short-circuit.
                If Date.Compare(p_AttendPmst.Datetime, Classset.PmstDatetime) > 0 And Date.Compare(p_AttendPmst.Datetime, Classset.ElpmstDatetime) <= 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
        Protected Overrides ReadOnly Property Camet() As Date
            Get
                ' With neither pm punch stored, the Datetime of the empty pm sign-in slot is
                ' returned as is. With only a pm sign-in stored, control falls through and the
                ' empty pm sign-out is compared below.
                If Not p_AttendPmet.HasValue Then
                    If Not p_AttendPmst.HasValue Then
                        Return p_AttendPmst.Datetime
                    End If
                End If
                ' A pm sign-out earlier than the scheduled morning end becomes the am end itself.
                ' For example, a pmet of 11:50 against an AmetDatetime of 12:00 returns 11:50.
                If Date.Compare(p_AttendPmet.Datetime, p_Classset.AmetDatetime) < 0 Then
                    Return p_AttendPmet.Datetime
                Else
                    ' When the whole afternoon is marked out, the pm sign-out is weighed against
                    ' the morning end. That end is the grace time ElametDatetime only when the am
                    ' sign-in was late, and AmetDatetime otherwise.
                    If HumNoteDetail.PmOutComplete Then
                        If IsAmstElapse Then
                            Return TimeCalculate.Least_datetime(p_AttendPmet.Datetime, Classset.ElametDatetime)
                        Else
                            Return TimeCalculate.Least_datetime(p_AttendPmet.Datetime, Classset.AmetDatetime)
                        End If
                    Else
                        ' Without the full-afternoon note, a cross-noon note fixes the am end at
                        ' the schedule time. Failing that, the stored am sign-out punch is weighed
                        ' against AmetDatetime.
                        If HumNoteDetail.IsCrossNoon Then
                            Return Classset.AmetDatetime
                        Else
                            Return TimeCalculate.Least_datetime(p_AttendAmet.Datetime, Classset.AmetDatetime)
                        End If
                    End If
                End If
            End Get
        End Property

        Protected Overrides Function AmstTest(ByVal row As DataRow) As Boolean
            Return MyBase.AmstTest(row)
        End Function
        Protected Overrides Function PmstTest(ByVal row As DataRow) As Boolean
            ' Both sides of And are evaluated. The row is refused when the card setting needs no
            ' pm sign-in and that setting is enabled for the class set; a closed pm slot also
            ' takes no more punches.
            If Not cardnum.NeedPmst And cardnum.IsHumClasssetCardNumEnable Then Return False
            If p_AttendPmst.IsClosed Then Return False

            Dim tmpSigntime As Date = GetSigntime(row)
            ' Only punches inside the pm sign-in range count, and within it the earliest punch
            ' wins. For example, with 13:20 stored, a 13:10 punch returns True and a 13:25 punch
            ' returns False.
            If Not TimeCalculate.DatetimeBetween(tmpSigntime, p_Classset.PmstRangeDatetime, p_Classset.PmstRangeDatetimeEnd) Then
                Return False
            ElseIf Not p_AttendPmst.HasValue Then
                Return True
            ElseIf Date.Compare(tmpSigntime, p_AttendPmst.Datetime) < 0 Then
                Return True
            End If
            Return False
        End Function
        Protected Overrides Function PmetTest(ByVal row As DataRow) As Boolean
            ' With the afternoon fully out, any punch qualifies as pm sign-out. For a real class
            ' set (ClasssetId > 0), punches up to ElpmstDatetime are held back for pm sign-in;
            ' later punches go to the base rule.
            If HumNoteDetail.PmOutComplete Then
                Return True
            ElseIf Classset.ClasssetId > 0 AndAlso Not Date.Compare(GetSigntime(row), Classset.ElpmstDatetime) > 0 Then
                '如果pm簽到有逾時訖，則不論時間多晚都是pmst
                Return False
            Else
                Return MyBase.PmetTest(row)
            End If
        End Function
        Protected Overrides Sub AddItem(ByVal row As DataRow)
            ' This pre-step does not exit and only runs once an am sign-in exists. The same row
            ' may therefore also be stored as amst, amet or pmst by the tests below.
            If PmetTest(row) AndAlso p_AttendAmst.HasValue Then
                'pmet 若已有簽到，一定是到退為主
                p_AttendPmet.SetValue(GetSigntime(row), row("crdcl_doorid"))
            End If
            ' The first accepting test ends the call, so a row that fits several windows lands in
            ' the earliest slot in this order. In this class a row rejected by every test, and not
            ' taken by the pre-step, is dropped.
            If AmstTest(row) Then
                p_AttendAmst.SetValue(GetSigntime(row), row("crdcl_doorid"))
                Exit Sub
            End If
            If AmetTest(row) Then
                p_AttendAmet.SetValue(GetSigntime(row), row("crdcl_doorid"))
                Exit Sub
            End If

            If PmstTest(row) Then
                p_AttendPmst.SetValue(GetSigntime(row), row("crdcl_doorid"))
                Exit Sub
            End If

        End Sub

        Protected Overrides ReadOnly Property Cpmet() As Date
            Get
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Cpmet")
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("IsAmstElapse=" & IsAmstElapse)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("IsPmstElapse=" & IsPmstElapse)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendPmet.Datetime=" & p_AttendPmet.Datetime)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.ElpmetDatetime=" & p_Classset.ElpmetDatetime)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.PmetDatetime=" & p_Classset.PmetDatetime)
                ' Lateness on either half day moves the cap on the pm sign-out from PmetDatetime
                ' to the grace time ElpmetDatetime. The DeBugWrite calls only log the inputs.
                If IsAmstElapse Or IsPmstElapse Then
                    Return TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.ElpmetDatetime)
                Else
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.PmetDatetime)=" & TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.PmetDatetime).ToString)
                    Return TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.PmetDatetime)
                End If
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Inherits the Lanroro rules, not CardLogProcessorWithoutDutycode3Card. It widens the pm
    ''' sign-in window and restates PmetTest.
    ''' </summary>
    Public Class CardLogProcessorWithoutDutycode3Card_BRATAREX
        Inherits CardLogProcessorWithoutDutycode3CardLanroro
        Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classset As WELVALIA.CommonClass.hum_classset.HumClasssetStruct)
            MyBase.New(uid, dated, classset)
        End Sub

        ''' <summary>
        ''' MyBase.PmetTest runs the Lanroro version, which repeats these same two checks before
        ''' reaching the CardLogProcessorWithoutDutycode2Card rule.
        ''' </summary>
        Protected Overrides Function PmetTest(ByVal row As DataRow) As Boolean
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("======Classset.ClasssetId=====" & Classset.ClasssetId)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("======Date.Compare(GetSigntime(row), Classset.ElpmstDatetime)=====" & Date.Compare(GetSigntime(row), Classset.ElpmstDatetime))
            If HumNoteDetail.PmOutComplete Then
                Return True
            ElseIf Classset.ClasssetId > 0 AndAlso Not Date.Compare(GetSigntime(row), Classset.ElpmstDatetime) > 0 Then
                '如果pm簽到有逾時訖，則不論時間多晚都是pmst
                Return False
            Else
                Return MyBase.PmetTest(row)
            End If
        End Function

        Protected Overrides Function PmstTest(ByVal row As DataRow) As Boolean
            If Not cardnum.NeedPmst And cardnum.IsHumClasssetCardNumEnable Then Return False
            If p_AttendPmst.IsClosed Then Return False

            Dim tmpSigntime As Date = GetSigntime(row)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("tmpSigntime:" & tmpSigntime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.ElametDatetime:" & p_Classset.ElametDatetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.ElpmetDatetime:" & p_Classset.PmetDatetime)
            ' The range end here is 60 minutes later than in the other classes. For example, with
            ' PmstRangeDatetimeEnd at 14:00, a 14:45 punch still counts as pm sign-in.
            If Not TimeCalculate.DatetimeBetween(tmpSigntime, p_Classset.PmstRangeDatetime, p_Classset.PmstRangeDatetimeEnd.AddMinutes(60)) Then
                Return False
            ElseIf Not p_AttendPmst.HasValue Then
                Return True
            ElseIf Date.Compare(tmpSigntime, p_AttendPmst.Datetime) < 0 Then
                Return True
            End If
            Return False
        End Function

    End Class

    ''' <summary>
    ''' Has the same slot rules as CardLogProcessorWithoutDutycode3Card, plus a morning cut-off in
    ''' AmstTest and a fallback pm sign-out at the end of AddItem.
    ''' </summary>
    Public Class CardLogProcessorWithoutDutycode3CardLanroro
        Inherits CardLogProcessorWithoutDutycode2Card
        Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classset As WELVALIA.CommonClass.hum_classset.HumClasssetStruct)
            MyBase.New(uid, dated, classset)
        End Sub
        Protected Overrides ReadOnly Property IsPmstElapse() As Boolean
            Get
                ' This is the same late-within-grace test as in
                ' CardLogProcessorWithoutDutycode3Card.
                If Date.Compare(p_AttendPmst.Datetime, Classset.PmstDatetime) > 0 And Date.Compare(p_AttendPmst.Datetime, Classset.ElpmstDatetime) <= 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
        ''' <summary>
        ''' The am-end rules match CardLogProcessorWithoutDutycode3Card case for case.
        ''' </summary>
        Protected Overrides ReadOnly Property Camet() As Date
            Get
                If Not p_AttendPmet.HasValue Then
                    If Not p_AttendPmst.HasValue Then
                        Return p_AttendPmst.Datetime
                    End If
                End If
                If Date.Compare(p_AttendPmet.Datetime, p_Classset.AmetDatetime) < 0 Then
                    Return p_AttendPmet.Datetime
                Else
                    If HumNoteDetail.PmOutComplete Then
                        If IsAmstElapse Then
                            Return TimeCalculate.Least_datetime(p_AttendPmet.Datetime, Classset.ElametDatetime)
                        Else
                            Return TimeCalculate.Least_datetime(p_AttendPmet.Datetime, Classset.AmetDatetime)
                        End If
                    Else
                        If HumNoteDetail.IsCrossNoon Then
                            Return Classset.AmetDatetime
                        Else
                            Return TimeCalculate.Least_datetime(p_AttendAmet.Datetime, Classset.AmetDatetime)
                        End If
                    End If
                End If
            End Get
        End Property

        Protected Overrides Function AmstTest(ByVal row As DataRow) As Boolean
            ' A punch at or after ElametDatetime is refused as am sign-in when the class set is
            ' real, the person has no vacation at that time and AmOutPs is below NtAminps. Such a
            ' row is left for the later tests. Isvacation is only called when ClasssetId > 0,
            ' because of AndAlso.
            If Classset.ClasssetId > 0 AndAlso (Not humanly.HumanlyUtility.Isvacation(Uid, GetSigntime(row)) And HumNoteDetail.AmOutPs < Classset.NtAminps And Date.Compare(GetSigntime(row), Classset.ElametDatetime) >= 0) Then
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("上半天沒有請假，超過早上的Elamet,則不應為amst")
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("GetSigntime(row)=" & GetSigntime(row))
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Classset.ElametDatetime=" & Classset.ElametDatetime)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("HumNoteDetail.AmOutPs =" & HumNoteDetail.AmOutPs)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Classset.NtAminps =" & Classset.NtAminps)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>")
                Return False
            Else
                Return MyBase.AmstTest(row)
            End If
        End Function
        Protected Overrides Function PmstTest(ByVal row As DataRow) As Boolean
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("下午簽到的認定標準")


            If Not cardnum.NeedPmst And cardnum.IsHumClasssetCardNumEnable Then Return False
            If p_AttendPmst.IsClosed Then Return False

            Dim tmpSigntime As Date = GetSigntime(row)

            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("判斷該卡有無在認定範圍內")
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("tmpSigntime:" & tmpSigntime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.ElametDatetime:" & p_Classset.ElametDatetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.ElpmstDatetime:" & p_Classset.ElpmstDatetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.PmstRangeDatetime:" & p_Classset.PmstRangeDatetime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.PmstRangeDatetimeEnd:" & p_Classset.PmstRangeDatetimeEnd)

            ' The earliest punch inside the pm sign-in range wins, as in the
            ' CardLogProcessorWithoutDutycode3Card rule.
            If Not TimeCalculate.DatetimeBetween(tmpSigntime, p_Classset.PmstRangeDatetime, p_Classset.PmstRangeDatetimeEnd) Then
                Return False
            ElseIf Not p_AttendPmst.HasValue Then
                Return True
            ElseIf Date.Compare(tmpSigntime, p_AttendPmst.Datetime) < 0 Then
                Return True
            End If

            Return False
        End Function
        Protected Overrides Function PmetTest(ByVal row As DataRow) As Boolean
            If HumNoteDetail.PmOutComplete Then
                Return True
            ElseIf Classset.ClasssetId > 0 AndAlso Not Date.Compare(GetSigntime(row), Classset.ElpmstDatetime) > 0 Then
                '如果pm簽到有逾時訖，則不論時間多晚都是pmst
                Return False
            Else
                Return MyBase.PmetTest(row)
            End If
        End Function
        Protected Overrides Sub AddItem(ByVal row As DataRow)
            ' As in CardLogProcessorWithoutDutycode3Card, this pre-step does not exit, so the same
            ' row can also fill another slot below.
            If PmetTest(row) AndAlso p_AttendAmst.HasValue Then
                'pmet 若已有簽到，一定是到退為主
                p_AttendPmet.SetValue(GetSigntime(row), row("crdcl_doorid"))
            End If
            If AmstTest(row) Then
                p_AttendAmst.SetValue(GetSigntime(row), row("crdcl_doorid"))
                Exit Sub
            End If
            If AmetTest(row) Then
                p_AttendAmet.SetValue(GetSigntime(row), row("crdcl_doorid"))
                Exit Sub
            End If

            If PmstTest(row) Then
                p_AttendPmst.SetValue(GetSigntime(row), row("crdcl_doorid"))
                Exit Sub
            End If

            ' This is the last fallback, and it calls PmetTest a second time. The row is stored as
            ' pm sign-out only when PmetTest rejects it and there is still no am sign-in, so such
            ' a row is not dropped.
            If PmetTest(row) OrElse p_AttendAmst.HasValue Then
            Else
                p_AttendPmet.SetValue(GetSigntime(row), row("crdcl_doorid"))
            End If

        End Sub

        Protected Overrides ReadOnly Property Cpmet() As Date
            Get
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Cpmet")
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("IsAmstElapse=" & IsAmstElapse)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("IsPmstElapse=" & IsPmstElapse)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_AttendPmet.Datetime=" & p_AttendPmet.Datetime)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.ElpmetDatetime=" & p_Classset.ElpmetDatetime)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.PmetDatetime=" & p_Classset.PmetDatetime)
                ' Lateness on either half day switches the pm sign-out cap from PmetDatetime to
                ' ElpmetDatetime.
                If IsAmstElapse Or IsPmstElapse Then
                    Return TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.ElpmetDatetime)
                Else
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.PmetDatetime)=" & TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.PmetDatetime).ToString)
                    Return TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.PmetDatetime)
                End If
            End Get
        End Property

    End Class
    ''' <summary>
    ''' Lanroro rules with the morning cut-off and the start of the pm sign-in window moved to
    ''' AmetDatetime.
    ''' </summary>
    Public Class CardLogProcessorWithoutDutycode3CardALMELIA
        Inherits CardLogProcessorWithoutDutycode3CardLanroro
        Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classset As WELVALIA.CommonClass.hum_classset.HumClasssetStruct)
            MyBase.New(uid, dated, classset)
        End Sub
        Protected Overrides Function AmstTest(ByVal row As DataRow) As Boolean
            ' Unlike Lanroro, the cut-off here is AmetDatetime, although the debug lines below
            ' still print ElametDatetime.
            If Classset.ClasssetId > 0 AndAlso (Not humanly.HumanlyUtility.Isvacation(Uid, GetSigntime(row)) And HumNoteDetail.AmOutPs < Classset.NtAminps And Date.Compare(GetSigntime(row), Classset.AmetDatetime) >= 0) Then
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("上半天沒有請假，超過早上的Elamet,則不應為amst")
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("GetSigntime(row)=" & GetSigntime(row))
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Classset.ElametDatetime=" & Classset.ElametDatetime)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("HumNoteDetail.AmOutPs =" & HumNoteDetail.AmOutPs)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Classset.NtAminps =" & Classset.NtAminps)
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("<br>")
                Return False
            Else
                Return MyBase.AmstTest(row)
            End If
        End Function
        Protected Overrides Function PmstTest(ByVal row As DataRow) As Boolean
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("下午簽到的認定標準")


            If Not cardnum.NeedPmst And cardnum.IsHumClasssetCardNumEnable Then Return False
            If p_AttendPmst.IsClosed Then Return False

            Dim tmpSigntime As Date = GetSigntime(row)

            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("判斷該卡有無在認定範圍內")
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("tmpSigntime:" & tmpSigntime)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.AmetDatetime:" & p_Classset.AmetDatetime)

            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("p_Classset.PmstRangeDatetimeEnd:" & p_Classset.PmstRangeDatetimeEnd)
            ' The pm sign-in window opens at AmetDatetime instead of PmstRangeDatetime. A punch
            ' right at the scheduled morning end can therefore count as pm sign-in if AmstTest and
            ' AmetTest have refused it.
            If Not TimeCalculate.DatetimeBetween(tmpSigntime, p_Classset.AmetDatetime, p_Classset.PmstRangeDatetimeEnd) Then
                Return False
            ElseIf Not p_AttendPmst.HasValue Then
                Return True
            ElseIf Date.Compare(tmpSigntime, p_AttendPmst.Datetime) < 0 Then
                Return True
            End If

            Return False
        End Function

    End Class

    Public Class CardLogProcessorWithoutDutycode3CardBrimedor
        Inherits CardLogProcessorWithoutDutycode3Card
        Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classset As WELVALIA.CommonClass.hum_classset.HumClasssetStruct)
            MyBase.New(uid, dated, classset)
        End Sub

        Protected Overrides ReadOnly Property Cpmst() As Date
            Get
                ' The computed pm start is always the scheduled PmstDatetime, whatever punches are
                ' stored.
                Return p_Classset.PmstDatetime
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Adds nothing, so it behaves exactly as CardLogProcessorWithoutDutycode3Card.
    ''' </summary>
    Public Class CardLogProcessorWithoutDutycode4Card
        Inherits CardLogProcessorWithoutDutycode3Card
        Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classset As WELVALIA.CommonClass.hum_classset.HumClasssetStruct)
            MyBase.New(uid, dated, classset)
        End Sub
    End Class
    ''' <summary>
    ''' Adds nothing, so it behaves exactly as CardLogProcessorWithoutDutycode2Card.
    ''' </summary>
    Public Class CardLogProcessorWithoutDutycodeYm
        Inherits CardLogProcessorWithoutDutycode2Card
        Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classset As WELVALIA.CommonClass.hum_classset.HumClasssetStruct)
            MyBase.New(uid, dated, classset)
        End Sub

    End Class
End Namespace
