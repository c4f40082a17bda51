' Sends one notice text message through the HiAir.HiNetSMS COM object for a data row holding
' language, vacation name, applicant name, flow state name and cell phone. SendSMS stores the row
' in a field that the read-only properties and Message then read. Because GetInstance shares one
' instance, the whole send runs under a lock on that instance.
Imports System.Text
Imports WELVALIA.CommonClassLocale

Namespace Flow.EdocUtility
Public Class EnterNoticeSMSAPI_HiNetSMS
    Inherits EnterNoticeSMSAPIBase

    Private RowValue As DataRow

    Protected ReadOnly Property Language() As String
        Get
            Return RowValue("language")
        End Get
    End Property

    Protected ReadOnly Property VacationName() As String
        Get
            Return RowValue("vacation_name")
        End Get
    End Property

    Protected ReadOnly Property ApplicantName() As String
        Get
            Return RowValue("applicant_name")
        End Get
    End Property

    Protected ReadOnly Property FlowStateName() As String
        Get
            Return RowValue("fst_name")
        End Get
    End Property

    Protected ReadOnly Property CellPhone() As String
        Get
            Return RowValue("cellPhone")
        End Get
    End Property

    Public Overrides Function SendSMS(ByVal row As DataRow) As Boolean
        ' RowValue is instance state on a shared object, so two unlocked calls could interleave
        ' and send one row's text to another row's phone.
        SyncLock Me
        RowValue = row

        Dim oHiNetSms
        Dim iStatus As Integer

        Dim strServerIP As String = SMSServerIP
        Dim nServerPort As String = SMSServerPort
        Dim strUserID As String = SMSUserID
        Dim strPassword As String = SMSPassword

        ' Late-bound COM creation needs the ProgID registered on the machine; StartCon, SendMsg,
        ' Get_Message and EndCon are resolved at run time.
        oHiNetSms = CreateObject("HiAir.HiNetSMS")

        iStatus = oHiNetSms.StartCon(strServerIP, nServerPort, strUserID, strPassword)

        Dim oLogger As New Log.LogWriter

        '程式說明:此 CASE 程式為單一門號發送範例
        Select Case iStatus
            ' StartCon returns 0 when connected. The SendMsg status is kept and decides the
            ' result returned after EndCon.
            Case (0)
                iStatus = oHiNetSms.SendMsg(CellPhone, Message)
                If oLogger.WriteLog(54014, Log.ExecType.Add, "發送簡訊到手機:" & CellPhone & "，HinetSMS回傳訊息:" & oHiNetSms.Get_Message) = 0 Then

                End If
            Case Else
                If oLogger.WriteLog(54014, Log.ExecType.Add, "發送簡訊到手機:" & CellPhone & "，HinetSMS回傳訊息:" & oHiNetSms.Get_Message) = 0 Then

                End If

                ' A failed connection is logged with the component's own message and reported as
                ' False.
                Return False
        End Select

        oHiNetSms.EndCon()

        ' True only when SendMsg returned 0.
        Return iStatus = 0
        End SyncLock

    End Function

    Protected ReadOnly Property Message() As String
        Get
            Dim sb As New StringBuilder

            ' SMSMessageFormat is a composite format with placeholders {0} to {4}: the localized
            ' Eflow text, the vacation name, the localized ApproveNoticeFrom text, the applicant
            ' name and the flow state name, in that order; both resource strings use the culture
            ' of the row's language column.
            sb.Append(String.Format(SMSMessageFormat, LocaleManager.GetMidResource("TimeLimit").GetString("Eflow", LocaleManager.GetCulture(Language)), _
                VacationName, LocaleManager.GetMidResource("TimeLimit").GetString("ApproveNoticeFrom", LocaleManager.GetCulture(Language)), _
                ApplicantName, FlowStateName))

            Return sb.ToString
        End Get
    End Property


End Class
End Namespace
