' Adjusts the two-card classifier in several places. The constructor swaps a free-card Cardnum for
' Cardnum(9), AmstTest adds a late-punch refusal before the base test, and PmetTest keeps the
' latest punch. Camet, Cpmst, Cpmet and IsPmstElapse redefine the derived times from the stored
' slots. Cpmet reads IsPmstElapse, so changing that rule also moves the Pmet cap.
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db

Namespace CardLog
Public Class CardLogProcessorWithoutDutycode2CardEllatec : Inherits CardLogProcessorWithoutDutycode2Card
    Public Sub New(ByVal uid As Integer, ByVal dated As DateTime, ByVal classset As hum_classset.HumClasssetStruct)
        MyBase.New(uid, dated, classset)
        ' Done after MyBase.New, so the later Need and IsHumClasssetCardNumEnable checks in this
        ' object read the Cardnum(9) settings.
        If cardnum.IfCardFree Then cardnum = New Cardnum(9)
    End Sub
    Protected Overrides Function AmstTest(ByVal row As DataRow) As Boolean
        If Classset.ClasssetId > 0 Then
            EZFn.DeBugWrite("HumanlyUtility.Isvacation=" & HumanlyUtility.Isvacation(Uid, Dated))

            '上班簽到是1 但是簽到時間 > 最晚上班簽到時間。
            If HumanlyUtility.GetCardnum(Uid, Dated) = 0 And GetSigntime(row) >= Classset.ElametDatetime And Not HumanlyUtility.Isvacation(Uid, Dated) Then
                Return False
            End If
        End If
        Return MyBase.AmstTest(row)
    End Function
    Protected Overrides Function PmetTest(ByVal row As System.Data.DataRow) As Boolean
        '没有时间返回false
        If Not cardnum.NeedPmet And cardnum.IsHumClasssetCardNumEnable Then Return False
        If p_AttendPmet.IsClosed Then Return False
        ' There is no window check: any punch later than the stored Pmet replaces it, so the
        ' latest tested punch is kept.
        If GetSigntime(row) > p_AttendPmet.Datetime Then
            Return True
        Else
            Return False
        End If
    End Function

    Protected Overrides ReadOnly Property Camet() As Date
        Get
            Return p_Classset.AmetDatetime   '未签到的情形  M:Dated 12:00
        End Get
    End Property

    Protected Overrides ReadOnly Property Cpmst() As Date
        Get
            ' Never earlier than PmstDatetime; e.g. Pmst 13:00 and a stored Amst of 13:20 give
            ' 13:20.
            Return TimeCalculate.Greatest_datetime(p_AttendAmst.Datetime, p_Classset.PmstDatetime)
        End Get
    End Property

    Protected Overrides ReadOnly Property Cpmet() As Date
        Get
            EZFn.DeBugWrite("<br>Cpmet")
            EZFn.DeBugWrite("<br>IsPmstElapse=" & IsPmstElapse)
            EZFn.DeBugWrite("<br>p_AttendPmet.Datetime=" & p_AttendPmst.Datetime)
            EZFn.DeBugWrite("<br>p_Classset.ElpmetDatetime=" & p_Classset.ElpmetDatetime)
            EZFn.DeBugWrite("<br>p_Classset.PmetDatetime=" & p_Classset.PmetDatetime)
            If IsPmstElapse Then
                ' When IsPmstElapse holds, the stored Pmet is capped at ElpmetDatetime; otherwise
                ' it is capped at PmetDatetime.
                Return TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.ElpmetDatetime)
            End If

            Return TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.PmetDatetime)
        End Get
    End Property

    Protected Overrides ReadOnly Property IsPmstElapse() As Boolean
        Get
            EZFn.DeBugWrite("p_AttendAmst.Datetime:" & p_AttendAmst.Datetime.ToString)
            EZFn.DeBugWrite("p_Classset.PmstDatetime:" & p_Classset.PmstDatetime.ToString)

            EZFn.DeBugWrite("DateTime.Compare" & DateTime.Compare(p_AttendAmst.Datetime, p_Classset.PmstDatetime).ToString)
            EZFn.DeBugWrite("==========================")
            EZFn.DeBugWrite("p_AttendAmst.Datetime:" & p_AttendAmst.Datetime.ToString)
            EZFn.DeBugWrite("p_Classset.ElpmstDatetime:" & p_Classset.ElpmstDatetime)

            EZFn.DeBugWrite("DateTime.Compare" & DateTime.Compare(p_AttendAmst.Datetime, p_Classset.ElpmstDatetime).ToString)
            ' Only the comparison with ElamstDatetime decides the result: True when the stored
            ' Amst is at or before it.
            Return DateTime.Compare(p_AttendAmst.Datetime, p_Classset.ElamstDatetime) <= 0
        End Get
    End Property

End Class
End Namespace
