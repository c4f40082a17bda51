' Builds a fixed-width salary remittance file for one pay month and mails it. ProcessAction
' queries the month's payments and writes three kinds of record into m_Str: a header starting "1",
' one record starting "2" per payment via PaymentStruct, and a trailer starting "3". Each payment
' record is checked for field lengths; a record that fails goes, with its messages, into the
' caller's errorMessage instead of m_Str. CountValue and RealPayAmountValue are running state
' across these steps, so ProcessAction should run once per instance and before GetResultString or
' SendMail.
Imports Microsoft.VisualBasic
Imports System.Text
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.WELVALIA
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility.Mail
Imports System.IO
Namespace Payment

Public Class ExportMonthSalary
    Inherits ExportBase

    ''' <summary>
    ''' Sequence counter shown by FormatCount. The header gets 0 and payment records get 1 upward;
    ''' it goes up for every payment record, whether or not that record is kept.
    ''' </summary>
    Private CountValue As Integer = 0
    Private RealPayAmountValue As Integer = 0
    Private SalaryYearValue As Integer
    Private SalaryMonthValue As Integer
    Private RemittanceDateValue As DateTime
    Private RemittanceBankCodeValue As String
    Private BatchNumValue As String
    Private RemittanceNameValue As String
    Private RemittanceTypeValue As String
    Private m_Str As New StringBuilder

    Public Sub New(ByVal salaryYear As Integer, ByVal salaryMonth As Integer, ByVal remittanceDate As DateTime, ByVal remittanceBankCode As String, ByVal batchNum As String, ByVal remittanceName As String, ByVal remittanceType As String)
        RemittanceDateValue = remittanceDate
        SalaryYearValue = salaryYear
        SalaryMonthValue = salaryMonth
        RemittanceBankCodeValue = remittanceBankCode
        BatchNumValue = batchNum
        RemittanceNameValue = remittanceName
        RemittanceTypeValue = remittanceType

    End Sub

    ''' <summary>
    ''' Five zero-padded digits, e.g. 7 becomes "00007".
    ''' </summary>
    Protected ReadOnly Property FormatCount() As String
        Get
            Return CountValue.ToString.PadLeft(5, "0")
        End Get
    End Property

    ''' <summary>
    ''' Last two digits of the year minus 1911, then month and day. For 2024-03-05 the year gives
    ''' 113, so the result is "13" &amp; "03" &amp; "05" = "130305".
    ''' </summary>
    Protected ReadOnly Property FormatRemittanceDate() As String
        Get
            Return Microsoft.VisualBasic.Right((RemittanceDateValue.Year - 1911).ToString, 2) & RemittanceDateValue.ToString("MM") & RemittanceDateValue.ToString("dd")
        End Get
    End Property

    ''' <summary>
    ''' Date plus batch number. Payment records require this to be ten characters, so the batch
    ''' number must be four characters long.
    ''' </summary>
    Protected ReadOnly Property FormatBatchNum() As String
        Get
            Return FormatRemittanceDate & BatchNumValue
        End Get
    End Property

    ''' <summary>
    ''' Pads the trimmed name to 68 bytes in the system default encoding, as PaymentStruct.Payee
    ''' does, and logs the name length and each loop step.
    ''' </summary>
    Protected ReadOnly Property FormatRemittanceName() As String
        Get
            Dim strSpace As New StringBuilder
            Cron.CronUtility.Log("ExportMonthSalary", "RemittanceNameValue.Length=" & RemittanceNameValue.Length.ToString)
            Dim nameDouble As Integer = System.Text.Encoding.Default.GetBytes(Trim(RemittanceNameValue)).Length + 1
            For i As Integer = nameDouble To 68
                strSpace.Append(" ")
                Cron.CronUtility.Log("ExportMonthSalary", "i=" & i.ToString)
            Next
            Return Trim(RemittanceNameValue) & strSpace.ToString
        End Get
    End Property

    ''' <summary>
    ''' Uses the same directory setting as the income export, joined directly to FileName.
    ''' </summary>
    Private ReadOnly Property FilePath() As String
        Get
            Return CurrentForPayment.Application("ExportMonthSalaryFileDir") & FileName
        End Get
    End Property

    ''' <summary>
    ''' Date 2024-03-05 with batch "0001" gives "R1303050001.txt".
    ''' </summary>
    Public ReadOnly Property FileName() As String
        Get
            Return "R" & FormatRemittanceDate & BatchNumValue & ".txt"
        End Get
    End Property


    Public Function ProcessAction(ByRef errorMessage As StringBuilder) As Boolean
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandText = "[WELVALIA.CommonClass.Payment.ExportMonthSalary_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__pypym_year", SalaryYearValue)
        db.ParametersAdd("@__pypym_month", SalaryMonthValue)
        Dim table As DataTable = db.GetDataTable("")

        If table.Rows.Count = 0 Then
            Return False
        End If

        Cron.CronUtility.Log("ExportMonthSalary", "總筆數=" & table.Rows.Count)

        ' Header: "1", bank code, batch, sequence 00000, date, 23 blanks, remitter name and 64
        ' blanks.
        m_Str.Append("1")
        m_Str.Append(RemittanceBankCodeValue)
        m_Str.Append(FormatBatchNum)
        m_Str.Append(FormatCount)
        CountValue += 1
        m_Str.Append(FormatRemittanceDate)
        m_Str.Append(GetSpeicifyNumSpace(23))
        m_Str.Append(FormatRemittanceName)
        m_Str.Append(GetSpeicifyNumSpace(64))
        m_Str.Append(vbNewLine)

        For Each row As DataRow In table.Rows
            Dim str2used As New StringBuilder
            Dim strDetail As New StringBuilder
            strDetail.Append("2")
            ' Each failed check adds a message to str2used. The field is still appended, so the
            ' rejected record can be shown in errorMessage.
            If RemittanceBankCodeValue.Length <> 3 Then
                str2used.Append("[匯款行放臺銀分行代號需3碼]: " & RemittanceBankCodeValue)
                str2used.Append(Symbol.HtmlBreak)
            End If
            strDetail.Append(RemittanceBankCodeValue)
            If FormatBatchNum.Length <> 10 Then
                str2used.Append("[批號需10碼]: " & FormatBatchNum)
                str2used.Append(Symbol.HtmlBreak)
            End If
            strDetail.Append(FormatBatchNum)
            strDetail.Append(FormatCount)
            CountValue += 1
            strDetail.Append(FormatRemittanceDate)

            ' The escort code, account, payee and amount all come from this row through
            ' PaymentStruct.
            Dim payment As New PaymentStruct(row)
            If payment.BankAccountEscort.Length <> 7 Then
                str2used.Append("[解款行需7碼]: " & payment.BankAccountEscort)
                str2used.Append(Symbol.HtmlBreak)
            End If
            strDetail.Append(payment.BankAccountEscort)
            strDetail.Append(RemittanceTypeValue)
            ' Account numbers shorter than 14 characters are zero-filled on the left.
            strDetail.Append(payment.BankAccount.PadLeft(14, "0"))
            strDetail.Append(payment.Payee)
            If payment.FormatRealPay.Length <> 14 Then
                str2used.Append("[匯款金額需14碼]: " & payment.FormatRealPay)

                str2used.Append(vbNewLine)
            End If
            strDetail.Append(payment.FormatRealPay)
            ' The amount is added before the keep-or-reject decision, so rejected records still
            ' count toward the trailer total.
            RealPayAmountValue += payment.RealPay
            strDetail.Append(GetSpeicifyNumSpace(50))
            strDetail.Append(vbNewLine)


            ' If there is any message, the full record text and its messages go to errorMessage.
            ' Only records with no message reach the file.
            If str2used.ToString.Length > 0 Then
                errorMessage.Append(strDetail.ToString)
                errorMessage.Append(str2used.ToString)
            Else

                m_Str.Append(strDetail.ToString)
            End If
        Next

        ' Trailer: "3", bank code, batch, fixed sequence "99999", date, row count in four digits,
        ' then the total in twelve digits plus "00" and 137 blanks. No line break follows it.
        m_Str.Append("3")
        m_Str.Append(RemittanceBankCodeValue)
        m_Str.Append(FormatBatchNum)
        m_Str.Append("99999")
        CountValue += 1
        m_Str.Append(FormatRemittanceDate)
        ' Counts every returned row, including rows diverted to errorMessage.
        m_Str.Append(table.Rows.Count.ToString.PadLeft(4, "0"))
        m_Str.Append((RealPayAmountValue.ToString.PadLeft(12, "0") & "00"))
        m_Str.Append(GetSpeicifyNumSpace(137))

        ' Checks the whole builder, so any text the caller put there before the call also makes
        ' this return False, even though m_Str is complete.
        If errorMessage.ToString.Length > 0 Then
            Return False
        End If
        Return True
    End Function

    Public Function GetResultString() As String
        Return m_Str.ToString
    End Function

    Public Sub SendMail()
        ' Emptying the file first means the append-mode writer leaves only this run's output.
        File.Create(FilePath).Close()
        Dim fs As New StreamWriter(FilePath, True, System.Text.Encoding.Default)
        fs.Write(GetResultString)
        fs.Close()

        Dim mailer As New MailSender(True)
        mailer.SetFrom(CurrentForPayment.PersonnelName, CurrentForPayment.PersonnelEmail)
        mailer.AddSendTo(CurrentForPayment.Application("ExportMonthSalaryEmail"))
        mailer.Subject = FileName & "薪津存款轉帳作業"
        mailer.MailBody = ""
        Dim attachment As New System.Net.Mail.Attachment(Mail.GetFile(FilePath), FileName)

        mailer.Attach(attachment)
        mailer.Send()
    End Sub

End Class
End Namespace
