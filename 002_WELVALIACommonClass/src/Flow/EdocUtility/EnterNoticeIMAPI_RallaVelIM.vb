' Sends one flow notice as an instant message through the RallaVel web service. SendIM first
' stores the row in a field so the read-only properties and Message can read its columns. It then
' looks up the signer by user id and calls the service with the configured type, sender account
' and message. Finally it writes an operation log entry with the service result.
Imports WELVALIA.CommonClass.Flow.EdocUtility
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClassLocale

Namespace Flow.EdocUtility

    Public Class EnterNoticeIMAPI_RallaVelIM
        Inherits EnterNoticeIMAPIBase

#Region "傳遞row給取得Locale相關函式使用"
        ''' <summary>
        ''' Set at the start of each SendIM and read by every property below; it holds the current
        ''' row only while SendIM holds the lock.
        ''' </summary>
        Private RowValue As DataRow
#End Region

#Region "取得Locale"
        Protected ReadOnly Property Language() As String
            Get
                Return RowValue("language")
            End Get
        End Property
#End Region

#Region "取得VacationName"
        Protected ReadOnly Property VacationName() As String
            Get
                Return RowValue("vacation_name")
            End Get
        End Property
#End Region

#Region "取得ApplicantName"
        Protected ReadOnly Property ApplicantName() As String
            Get
                Return RowValue("applicant_name")
            End Get
        End Property
#End Region

#Region "取得FlowStateName"
        Protected ReadOnly Property FlowStateName() As String
            Get
                Return RowValue("fst_name")
            End Get
        End Property
#End Region

#Region "實作發送RallaVelIM"
        Public Overrides Function SendIM(ByVal row As System.Data.DataRow) As Boolean
            ' The single cached instance is shared between notice threads, so the lock keeps one
            ' row's RowValue from being replaced while another row's message is being built.
            SyncLock Me
            RowValue = row 'for Message使用

            Dim cudSigner As ClassUserData
            ' The recipient is the user in fsu_uid, and the message is addressed to that user's
            ' Email.
            cudSigner = New ClassUserData(CInt(row("fsu_uid")))

            '驗證SSL認證
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate

            Dim oaWs As New RallaVelService.User
            oaWs.Url = RallaVelWebServiceUrl
            Dim result As RallaVelService.im_result
            ' Message is built from RowValue at this point, after it was set above.
            result = oaWs.callImMsg(RallaVelIMType, RallaVelIMAccountFrom, cudSigner.Email, Message)

            '記錄收件者訊息發送log
            Dim logWriter As New CommonClass.Log.LogWriter
            ' Writes log code 54014 with the signer's name and account, the message text and the
            ' service's result value.
            If logWriter.WriteLog(54014, CommonClass.Log.ExecType.EmployeeID_Write, "cudSigner.Name=" & cudSigner.Name & "cudSigner.Account=" & cudSigner.Account & "Message:" & Message & "im_result:" & result.im_result1.ToString) = 0 Then
            End If
            ' Returns True whenever the call and the log write complete; failures show up only as
            ' exceptions, which EnterNotice logs.
            Return True
            End SyncLock
        End Function
#End Region

#Region "驗證SSL認證"
        Private Function ValidateCertificate( _
            ByVal sender As Object, _
            ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, _
            ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, _
            ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
            ' Accepts the server certificate only when there are no policy errors; the callback is
            ' set on the process-wide ServicePointManager, so it also applies to other HTTPS
            ' calls.
            Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
        End Function
#End Region

#Region "IM Message"
        Protected ReadOnly Property Message() As String
            Get
                Dim sb As New Text.StringBuilder
                ' Example: a format of "[{0}]={1}={2}{3}:{4}" gives the same shape as the mail
                ' subject, filled with the Eflow text, vacation name, ApproveNoticeFrom text,
                ' applicant and state name in that order.
                sb.Append(String.Format(IMMessageFormat, LocaleManager.GetMidResource("TimeLimit").GetString("Eflow", LocaleManager.GetCulture(Language)), VacationName, LocaleManager.GetMidResource("TimeLimit").GetString("ApproveNoticeFrom", LocaleManager.GetCulture(Language)), ApplicantName, FlowStateName))

                Return sb.ToString
            End Get
        End Property
#End Region

    End Class

End Namespace
