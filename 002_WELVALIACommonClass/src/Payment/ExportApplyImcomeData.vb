' Builds a fixed-width annual income record file for one tax unit, then writes it to disk and
' mails it. ProcessAction queries the year's recipients and appends one header line and one line
' per recipient to the shared builder m_Str. Each recipient line takes its yearly totals and
' paid-month range from an ExportApplyImcomeDataDetail, and one more number from a second stored
' procedure. GetResultString and SendMail only read that builder, so ProcessAction must run first;
' otherwise the result string, the saved file and the attachment are all empty.
Imports Microsoft.VisualBasic
Imports System.Text
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.WELVALIA
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility.Mail
Imports System.IO
Namespace Payment

Public Class ExportApplyImcomeData
    Inherits ExportBase

    Private YearValue As Integer
    Private TaxunitDnumberValue As String
    Private TaxadministrationCodeValue As String
    Private TaxadministrationAddressValue As String
    ''' <summary>
    ''' Holds every line built by ProcessAction. It is never cleared, so calling ProcessAction twice
    ''' appends a second header and a second set of rows.
    ''' </summary>
    Private m_Str As New StringBuilder

    Public Sub New(ByVal year As Integer, ByVal taxunitDnumber As String, ByVal taxadministrationCode As String, ByVal taxadministrationAddress As String)
        TaxunitDnumberValue = taxunitDnumber
        YearValue = year
        TaxadministrationCodeValue = taxadministrationCode
        TaxadministrationAddressValue = taxadministrationAddress
    End Sub

    ''' <summary>
    ''' The directory setting and the file name are joined directly, so the configured directory
    ''' must already end with a path separator.
    ''' </summary>
    Private ReadOnly Property FilePath() As String
        Get
            Return CurrentForPayment.Application("ExportMonthSalaryFileDir") & FileName
        End Get
    End Property

    ''' <summary>
    ''' Only the first two characters of the configured income-item setting go into each row.
    ''' </summary>
    Private ReadOnly Property Incomeitems() As String
        Get
            Return Left(CurrentForPayment.Application("incomeitems"), 2)
        End Get
    End Property

    ''' <summary>
    ''' The tax unit number given to the constructor, used as is with no extension, names both the
    ''' saved file and the attachment.
    ''' </summary>
    Public ReadOnly Property FileName() As String
        Get
            Return TaxunitDnumberValue
        End Get
    End Property


    Public Function ProcessAction() As Boolean
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandText = "[WELVALIA.CommonClass.Payment.ExportApplyImcomeData_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__pypym_year", YearValue)
        Dim table As DataTable = db.GetDataTable
        ' With no rows nothing is appended, so the result string stays empty and the caller gets
        ' False.
        If table.Rows.Count = 0 Then
            Return False
        End If
        ' Header: tax administration code, eight blanks, tax unit number and a literal "1". Then
        ' the client name and the address follow, passed to the string utility with widths 36 and
        ' 52.
        m_Str.Append(TaxadministrationCodeValue)
        m_Str.Append(GetSpeicifyNumSpace(8))
        m_Str.Append(TaxunitDnumberValue)
        m_Str.Append("1")
        m_Str.Append(StringUtility.TransStringLenLimitFillStrByAscii(" ", CurrentForPayment.ClientName, 36, StringDirections.LEFT))
        m_Str.Append(StringUtility.TransStringLenLimitFillStrByAscii(" ", TaxadministrationAddressValue, 52, StringDirections.LEFT))
        m_Str.Append(vbNewLine)

        For Each row As DataRow In table.Rows
            ' The detail object runs its own query in its constructor, so each row costs one extra
            ' database call here plus another in GetMinUid.
            Dim detail As New ExportApplyImcomeDataDetail(YearValue, row("id"))
            m_Str.Append(TaxadministrationCodeValue)
            ' A scalar of 123 becomes "00000123"; values longer than eight digits are not cut.
            m_Str.Append(GetMinUid(row("id")).ToString.PadLeft(8, "0"))
            m_Str.Append(TaxunitDnumberValue)
            m_Str.Append(" ")
            m_Str.Append(Incomeitems)
            m_Str.Append(row("id"))
            m_Str.Append("0")
            ' Pay, tax and their difference each take ten zero-padded digits. For example, pay
            ' 500000 and tax 10000 give "0000500000", "0000010000" and "0000490000".
            m_Str.Append(detail.YearPay.ToString.PadLeft(10, "0"))
            m_Str.Append(detail.YearTax.ToString.PadLeft(10, "0"))
            m_Str.Append((detail.YearPay - detail.YearTax).ToString.PadLeft(10, "0"))
            m_Str.Append(row("id").ToString.PadRight(12, " "))
            m_Str.Append("B")
            m_Str.Append(" ")
            ' The year minus 1911, padded to three digits, so 2023 becomes "112".
            m_Str.Append((YearValue - 1911).ToString.PadLeft(3, "0"))
            m_Str.Append(FormatName(row("name")))
            m_Str.Append(FormatAddress(row("baddresscode"), row("baddress")))
            m_Str.Append(detail.PaymentMonthRange)
            ' These five blank runs add up to 56 spaces before the run date.
            m_Str.Append(GetSpeicifyNumSpace(49))
            m_Str.Append(GetSpeicifyNumSpace(1))
            m_Str.Append(GetSpeicifyNumSpace(2))
            m_Str.Append(GetSpeicifyNumSpace(2))
            m_Str.Append(GetSpeicifyNumSpace(2))
            ' Uses today's month and day, not any value from the data.
            m_Str.Append(Now.ToString("MMdd"))
            m_Str.Append(vbNewLine)

        Next
        Return True
    End Function

    ''' <summary>
    ''' Pads the trimmed name with spaces until it fills 40 bytes in the system default encoding, so
    ''' a character taking two bytes counts twice. For example, a 6-byte name gets 34 spaces. A name
    ''' of 40 bytes or more comes back trimmed but not shortened.
    ''' </summary>
    Default Public Property FormatName(ByVal name As String) As String
        Get
            Dim f As New StringBuilder
            Dim nameDouble As Integer = System.Text.Encoding.Default.GetBytes(Trim(name)).Length + 1
            For i As Integer = nameDouble To 40
                f.Append(" ")
            Next
            Return Trim(name) & f.ToString
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' Pads like FormatName, over the trimmed code and address joined together, up to 60 bytes. For
    ''' example, 45 bytes of text get 15 spaces.
    ''' </summary>
    Public Property FormatAddress(ByVal baddresscode As String, ByVal baddress As String) As String
        Get
            Dim f As New StringBuilder
            Dim sayDouble As Integer = System.Text.Encoding.Default.GetBytes(Trim(baddresscode) & Trim(baddress)).Length + 1
            For i As Integer = sayDouble To 60
                f.Append(" ")
            Next
            Return Trim(baddresscode) & Trim(baddress) & f.ToString
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' Returns the scalar from the second stored procedure for this id, implicitly converted to
    ''' Integer.
    ''' </summary>
    Private Function GetMinUid(ByVal id As String) As Integer
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("Payment")
        db.CommandText = "[WELVALIA.CommonClass.Payment.ExportApplyImcomeData_2]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__id", id)
        Return db.ExecuteScalar
    End Function

    Public Function GetResultString() As String
        Return m_Str.ToString
    End Function

    Public Sub SendMail()
        ' Creating and closing the file first empties any existing one, so the append-mode writer
        ' that follows leaves only this run's text.
        File.Create(FilePath).Close()
        Dim fs As New StreamWriter(FilePath, True, System.Text.Encoding.Default)
        fs.Write(GetResultString)
        fs.Close()

        Dim mailer As New MailSender(True)
        mailer.SetFrom(CurrentForPayment.PersonnelName, CurrentForPayment.PersonnelEmail)
        mailer.AddSendTo(CurrentForPayment.Application("ExportMonthSalaryEmail"))
        mailer.Subject = FileName & "薪津存款轉帳作業"
        mailer.MailBody = ""
        ' The attachment is named FileName, the message body is empty, and the subject is built
        ' from FileName.
        Dim attachment As New System.Net.Mail.Attachment(Mail.GetFile(FilePath), FileName)

        mailer.Attach(attachment)
        mailer.Send()
    End Sub

End Class
End Namespace
