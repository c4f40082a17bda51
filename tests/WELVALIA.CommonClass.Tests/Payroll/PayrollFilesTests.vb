Imports WELVALIA.CommonClass.Payment

Namespace Payroll
    ' The fixed-width files for the bank and the tax office, written to the configured folder and mailed.
    Public Class PayrollFilesTests
        ''' <summary>
        ''' The folder OutputFolder returns, also given as ExportMonthSalaryFileDir, so the files
        ''' are written where they are read back.
        ''' </summary>
        Private ReadOnly folder As String

        Public Sub New()
            ' Personnel.Email is the sender the mail checks look for; Lorvilix.ClientName is the
            ' company name in the income file header.
            Host("Personnel.Name", "人事室", "Personnel.Email", "hr@example.com", "Lorvilix.ClientName", "甲公司")
            ' Clears earlier messages so each test sees only its own single mail.
            Mailbox.Reset()
            folder = OutputFolder("files")
            PaymentSettings("ExportMonthSalaryFileDir", folder, "ExportMonthSalaryEmail", "bank@example.com", "incomeitems", "50A")
            ' Maps 峯 to 峰, which is why 林峯 appears as 林峰 in the file.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Utility.WELVALIA.CodeList_1", "eipcl_item TEXT, eipcl_code TEXT, eipcl_value TEXT", {"TBESW", "峯", "峰"})
        End Sub

        ''' <summary>
        ''' Registers the salary rows the monthly export reads; the export keeps only rows of its
        ''' own year and month.
        ''' </summary>
        Private Shared Function Salaries(ParamArray rows As Object()()) As Object()()
            StandIn.Rows("Payment", "WELVALIA.CommonClass.Payment.ExportMonthSalary_1",
                         "pypym_year INT, pypym_month INT, name TEXT, eippb_bankAccount TEXT, eipbc_bank TEXT, pypym_realPay INT", rows)
            Return rows
        End Function

        Private Shared Function Padded(text As String, width As Integer) As String
            ' Pads by byte count rather than characters, because the files are measured in the
            ' bytes Bytes reports.
            Return text & Space(width - Bytes(text))
        End Function

        ' Header "1", a "2" detail per salary and the "3" trailer, 180 bytes each, sharing bank, batch and date.
        <Fact>
        Public Sub MonthSalaryFileIsWrittenAndMailed()
            ' The April row is outside the export month and must not appear. The accounts have 21,
            ' 14 and 11 characters and are split differently.
            Salaries({2024, 5, "王大明", "004012300001234567890", "004", 35000}, {2024, 5, "林峯", "00123451234567", "005", 42000},
                     {2024, 5, "陳小華", "12345678901", "006", 1234}, {2024, 4, "舊月份", "00123451234567", "005", 9})
            ' Year, month, transfer date, bank 004, batch 0001, remittance name and 01.
            Dim export As New ExportMonthSalary(2024, 5, New Date(2024, 5, 10), "004", "0001", "甲公司", "01")
            Dim errors As New StringBuilder()

            Assert.True(export.ProcessAction(errors))
            Assert.Equal("", errors.ToString())
            Dim text = export.GetResultString()
            ' The 21-character account gives its first 7 as branch and last 14 as account. The
            ' 14-character one gives its first 7 as branch and all 14 as account. The 11-character
            ' one makes the branch from bank 006 plus its first 4 and is zero-padded to 14.
            ' Amounts carry two decimals in 14 digits (35000 is 00000003500000); the trailer
            ' counts 3 and totals 78234.
            Assert.Equal({"1004130510000100000130510" & Space(23) & Padded("甲公司", 68) & Space(64),
                          "2004130510000100001130510" & "0040123" & "01" & "00001234567890" & Padded("王大明", 68) & "00000003500000" & Space(50),
                          "2004130510000100002130510" & "0012345" & "01" & "00123451234567" & Padded("林峰", 68) & "00000004200000" & Space(50),
                          "2004130510000100003130510" & "0061234" & "01" & "00012345678901" & Padded("陳小華", 68) & "00000000123400" & Space(50),
                          "3004130510000199999130510" & "0003" & "00000007823400" & Space(137)}, Lines(text))
            ' Every record, header and trailer included, is 180 bytes.
            Assert.All(Lines(text), Sub(line) Assert.Equal(180, Bytes(line)))

            export.SendMail()
            ' The name is R, the 10-character batch 1305100001, and .txt.
            Assert.Equal("R1305100001.txt", export.FileName)
            ' The file is written in Big5.
            Assert.Equal(text, File.ReadAllText(folder & "R1305100001.txt", StandIn.Big5))
            Dim mail = Mailbox.Messages().Single()
            Assert.Equal("R1305100001.txt薪津存款轉帳作業", mail.Subject)
            Assert.Contains("bank@example.com", mail.Header("To"))
            Assert.Contains("hr@example.com", mail.Header("From"))
            ' The mail body carries the file text, the trailer included.
            Assert.Contains(Lines(text)(4), mail.Body)
        End Sub

        ' A detail failing a width check goes to the error text, still using its sequence number and
        ' counting in the trailer; a month without salaries gives no file text.
        <Fact>
        Public Sub RejectedDetailsGoToTheErrors()
            ' The 5-character account 12345 becomes a 5-character branch, failing the 7 required.
            Salaries({2024, 5, "王大明", "004012300001234567890", "004", 35000}, {2024, 5, "林峯", "12345", "005", 100})
            Dim export As New ExportMonthSalary(2024, 5, New Date(2024, 5, 10), "004", "0001", "甲公司", "01")
            Dim errors As New StringBuilder()

            Assert.False(export.ProcessAction(errors))
            Assert.Equal("2004130510000100002130510" & "12345" & "01" & "00000000012345" & Padded("林峰", 68) & "00000000010000" & Space(50) & vbCrLf &
                         "[解款行需7碼]: 12345<br>", errors.ToString())
            ' Only the header, the accepted record and the trailer are in the file.
            Dim lines = PayrollHost.Lines(export.GetResultString())
            Assert.Equal(3, lines.Length)
            Assert.StartsWith("2004130510000100001", lines(1))
            ' Count 2 and total 35000 + 100 = 35100 include the rejected record.
            Assert.Equal("3004130510000199999130510" & "0002" & "00000003510000" & Space(137), lines(2))

            ' A bank code that is not 3 characters and a batch that does not make 10 are reported on every detail.
            errors.Clear()
            ' Batch 01 gives 13051001, only 8 characters.
            Assert.False(New ExportMonthSalary(2024, 5, New Date(2024, 5, 10), "04", "01", "甲公司", "01").ProcessAction(errors))
            Assert.Contains("[匯款行放臺銀分行代號需3碼]: 04<br>[批號需10碼]: 13051001<br>", errors.ToString())
            ' There are no June rows.
            Assert.False(New ExportMonthSalary(2024, 6, New Date(2024, 6, 10), "004", "0001", "甲公司", "01").ProcessAction(errors))
        End Sub

        ' The remittance name is padded after trimming, so one typed with spaces keeps the header at 180 bytes.
        <Fact>
        Public Sub RemittanceNameIsTrimmed()
            Salaries({2024, 5, "王大明", "004012300001234567890", "004", 35000})
            Dim export As New ExportMonthSalary(2024, 5, New Date(2024, 5, 10), "004", "0001", " 甲公司 ", "01")
            Assert.True(export.ProcessAction(New StringBuilder()))
            Assert.Equal("1004130510000100000130510" & Space(23) & Padded("甲公司", 68) & Space(64), Lines(export.GetResultString())(0))
        End Sub

        ' The tax office's header and one line per person with the year's pay, tax and months.
        <Fact>
        Public Sub IncomeDeclarationFileIsWrittenAndMailed()
            ' The postcode 100 is joined in front of the address in the person's record.
            StandIn.Rows("Payment", "WELVALIA.CommonClass.Payment.ExportApplyImcomeData_1", "pypym_year INT, id TEXT, name TEXT, baddresscode TEXT, baddress TEXT",
                         {2023, "A123456789", "王大明", "100", "台北市中正區重慶南路1段"})
            ' minuid 42 becomes the 00000042 in the record.
            StandIn.Rows("Payment", "WELVALIA.CommonClass.Payment.ExportApplyImcomeData_2", "minuid INT, id TEXT", {42, "A123456789"})
            StandIn.Rows("Payment", "WELVALIA.CommonClass.Payment.ExportApplyImcomeDataDetail_1",
                         "id TEXT, pypym_year INT, pypym_month TEXT, MonthPay1 INT, MonthPay2 INT, MonthPay3 INT, MonthPay4 INT, MonthTax1 INT, MonthTax2 INT",
                         {"A123456789", 2023, "01", 40000, 1000, 500, 2000, 1500, 0}, {"A123456789", 2023, "12", 40000, 1000, 500, 0, 1500, 300})
            ' Year, tax ID 12345678 (also the file name), A03, and the header address.
            Dim export As New ExportApplyImcomeData(2023, "12345678", "A03", "台北市中正區1號")

            Assert.True(export.ProcessAction())
            ' Pay 79000, tax 2700 and their difference 76300 take 10 digits each; 11201 and 11212
            ' are the first and last detail months.
            Dim text = export.GetResultString()
            ' Pay per month 1 + 4 - 2 - 3: 40500 + 38500; tax 1 - 2: 1500 + 1200.
            Assert.Equal({"A03" & Space(8) & "12345678" & "1" & Padded("甲公司", 36) & Padded("台北市中正區1號", 52),
                          "A03" & "00000042" & "12345678" & " " & "50" & "A123456789" & "0" & "0000079000" & "0000002700" & "0000076300" &
                          "A123456789  " & "B" & " " & "112" & Padded("王大明", 40) & Padded("100台北市中正區重慶南路1段", 60) & "11201" & "11212" &
                          Space(56) & Date.Now.ToString("MMdd"), ""}, Lines(text))

            export.SendMail()
            ' The file is named 12345678 with no extension and written in Big5.
            Assert.Equal(text, File.ReadAllText(folder & "12345678", StandIn.Big5))
            Dim mail = Mailbox.Messages().Single()
            Assert.Equal("12345678薪津存款轉帳作業", mail.Subject)
            Assert.Contains("bank@example.com", mail.Header("To"))
            Assert.Contains(Lines(text)(1), mail.Body)

            ' A year without payments gives nothing to send.
            Dim other As New ExportApplyImcomeData(2022, "12345678", "A03", "")
            ' There are no 2022 rows, so the result is False and the text is empty.
            Assert.False(other.ProcessAction())
            Assert.Equal("", other.GetResultString())
        End Sub
    End Class
End Namespace
