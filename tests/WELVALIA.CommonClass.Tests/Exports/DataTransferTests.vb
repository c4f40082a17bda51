Imports System.Drawing
Imports WELVALIA.CommonClass.data_transfer

Namespace Exports
    ' The travel-card banks' leave files, uploaded quotas and on-duty and salary files, photos and zips.
    Public Class DataTransferTests
        ''' <summary>
        ''' Each test gets a fresh instance, so each gets this folder newly emptied by OutputFolder,
        ''' ending in a separator so file names can be appended directly.
        ''' </summary>
        Private ReadOnly folder As String
        ''' <summary>
        ''' File names and mail subjects carry the current day as yyyyMMdd, so the expected names
        ''' are built from this value rather than written out.
        ''' </summary>
        Private ReadOnly today As String = Date.Today.ToString("yyyyMMdd")

        Public Sub New()
            Host("Personnel.Name", "人事室", "Personnel.Email", "hr@example.com", "Lorvilix.ClientName", "甲鄉公所",
                 "DataTransfer.Email", "travel@example.com", "DataTransfer.YMOfficialCode", "37600", "DataTransfer.YMUnitCode", "01",
                 "DataTransfer.NTCardOfficialCode", "376", "DataTransfer.NTCardOfficialZipCode", "95001", "DataTransfer.UnitCodeForESunBank", "U01",
                 "DataTransferBrimedor.OfficialCode", "37601", "DataTransferBrimedor.UnitCode", "02", "DataTransferBrimedor.PostCodeString", "1,2",
                 "ApplicationPath", AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/")
            ' Settings are applied only after Host, because Host clears them; the jobs then write
            ' their files into this empty folder.
            folder = OutputFolder("transfer")
            StandIn.Settings("DataTransfer.FileDir", folder)
        End Sub

        ''' <summary>
        ''' Returns the info column of every log row whose classname matches, in query order, so a
        ''' test can compare the exact messages a job logged.
        ''' </summary>
        Private Shared Function Log(classname As String) As String()
            Return StandIn.Exec("WELVALIA", "select info from [WELVALIA.CronService.CronBase_1] where classname = @p0", classname).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
        End Function

        ''' <summary>
        ''' Joins the lines with CRLF and encodes them as Big5 bytes, so the parsers read the same
        ''' bytes an uploaded Big5 file would give; the stream starts at position 0.
        ''' </summary>
        Private Shared Function Upload(ParamArray lines As String()) As Stream
            Return New MemoryStream(StandIn.Big5.GetBytes(String.Join(vbCrLf, lines)))
        End Function

        ' One "D" row per leave day that is not a day off, numbered in turn, and the "T" count of the "D" rows.
        <Fact>
        Public Sub TravelCardLeaveFileIsWrittenAndMailed()
            ' Clears captured mail so the Single call below sees only this test's message.
            Mailbox.Reset()
            ' uid 7 has three leave days and uid 8 one; only uid 7 is asked for below, so uid 8's
            ' day must not appear.
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.DayoffExport_1", "uid INT, id TEXT, humnd_date DATETIME",
                         {7, "A123456789", #2024-05-10#}, {7, "A123456789", #2024-05-11#}, {7, "A123456789", #2024-05-13#}, {8, "B223456789", #2024-05-13#})
            ' Marks the second of uid 7's days as a day off, so it drops out; the serials stay
            ' consecutive (00001, 00002) instead of skipping.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.humanly.HumanlyUtility_5", "isvacation INT, uid INT, date DATETIME", {1, 7, #2024-05-11#})
            Dim export As New DayoffExportProcessor()

            ' Returns True when rows were found for the uid.
            Assert.True(export.ProcessAction(7, "1,2"))
            ' Each "D" row is serial, official code, unit code, id, "0" plus the year less 1911
            ' (113 for 2024) with MMdd, then "A 1 ". The "T" line repeats the last serial and has
            ' no CRLF after it.
            Assert.Equal("D 00001 37600 01 A123456789  01130510 A 1 " & vbCrLf & "D 00002 37600 01 A123456789  01130513 A 1 " & vbCrLf & "T 00002", export.GetResultString())
            export.SendMail()
            ' SendMail writes the same text, Big5-encoded, to a file named by today's date.
            Assert.Equal(export.GetResultString(), File.ReadAllText(folder & today & ".txt", StandIn.Big5))
            Dim mail = Mailbox.Messages().Single()
            Assert.Equal(today & "甲鄉公所國旅卡休假匯出", mail.Subject)
            Assert.Contains("travel@example.com", mail.Header("To"))
            Assert.Contains("D 00002 37600 01", mail.Body)
            ' uid 9 has no rows, so ProcessAction returns False.
            Assert.False(New DayoffExportProcessor().ProcessAction(9))
        End Sub

        ' The two banks: Cathay's "!"-separated rows to the office and the bank; E.SUN's header, additions, cancellations.
        <Fact>
        Public Sub BankVariantsOfTheLeaveFile()
            Mailbox.Reset()
            ' No day-off rows exist in this instance, so both days are kept.
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.DayoffExport_1", "uid INT, id TEXT, humnd_date DATETIME", {7, "A123456789", #2024-05-10#}, {7, "A123456789", #2024-05-11#})
            Dim cathay As New CathaybkDayoffExportProcessor()
            Assert.True(cathay.ProcessAction(7))
            ' The "!" rows use the NTCard official code and zip code and a seven-digit date, end
            ' with "! !", and each row ends with CRLF, the last included; there is no total line.
            Assert.Equal("376!95001!A!A123456789!1130510! !" & vbCrLf & "376!95001!A!A123456789!1130511! !" & vbCrLf, cathay.GetResultString())
            cathay.SendMail()
            ' The file name is the NTCard official code, today, and "01".
            Assert.True(File.Exists(folder & "376" & today & "01.txt"))
            Dim mail = Mailbox.Messages().Single()
            Assert.Equal(today & "甲鄉公所國旅卡休假匯出", mail.Subject)
            Assert.Contains("travel@example.com", mail.Header("To"))
            ' This variant also mails a second recipient besides the DataTransfer.Email setting.
            Assert.Contains("cardservice@bank.example", mail.Header("To"))

            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.DayoffExportProcessorESunBankBrimedor_1", "uid INT, id TEXT, humnd_date DATETIME", {7, "A123456789", #2024-05-10#})
            ' These rows are the cancellations; the first query gives the additions.
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.DayoffExportProcessorESunBankBrimedor_2", "id TEXT, humnd_date DATETIME", {"B223456789", #2024-04-30#}, {"C123456789", #2024-05-02#})
            Dim esun As New DayoffExportProcessorESunBankBrimedor()
            Assert.True(esun.ProcessAction(7))
            ' After the "H" header (bank unit code, today, "I P"), additions are marked "A" and
            ' cancellations "D". One serial runs through both groups, so "T 00003" counts all
            ' three.
            Assert.Equal("H U01 " & today & " I P" & vbCrLf & "D 00001 37601 02 A123456789  01130510 A 1 " & vbCrLf &
                         "D 00002 37601 02 B223456789  01130430 D 1 " & vbCrLf & "D 00003 37601 02 C123456789  01130502 D 1 " & vbCrLf & "T 00003", esun.GetResultString())
            esun.SendMail()
            ' The file name is the bank unit code, today, and "01I.txt".
            Assert.Equal("U01" & today & "01I.txt", esun.FileName)
            Assert.Equal(esun.GetResultString(), File.ReadAllText(folder & esun.FileName, StandIn.Big5))
            ' Last is used because the earlier variant's mail is still in the mailbox; this
            ' subject's office name differs from the first mail's.
            Assert.Equal(today & "乙鄉公所國旅卡休假匯出", Mailbox.Messages().Last().Subject)
        End Sub

        ' The approved minutes of each note, then the overtime minutes, retried while the procedure reports -1.
        <Fact>
        Public Sub UploadedQuotasAreAppliedAndRetried()
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.VacationDataUpload_8", "result INT, admin INT, fid INT, addat INT", {1, 3, 501, 3})
            ' fid 501 succeeds, while fid 502 keeps returning -1.
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.VacationDataUpload_7", "result INT, admin INT, fid INT, addmut INT", {1, 3, 501, 120}, {-1, 3, 502, 60})
            Dim addmut As New Hashtable From {{501, "120"}, {502, "60"}}
            ' Takes the minutes to add per fid (as strings), the admin id that matches the rows'
            ' admin column, and the per-fid values for the other result set.
            Call New Hum_Ovrecord(addmut, 3, New Hashtable From {{501, "3"}}).UpdateAddmut()
            ' Only the failing fid is logged, with its minutes, after the retries; 501 leaves no
            ' log.
            Assert.Equal({"fid=502, addmut=60,update fail"}, Log("Hum_Ovrecord.UpdateAddmut()"))
            ' A note the procedure returns nothing for stops the update.
            Assert.Throws(Of ArgumentNullException)(Sub() Call New Hum_Ovrecord(New Hashtable From {{503, "30"}}, 3, New Hashtable()).UpdateAddmut())
        End Sub

        ' The on-duty file's rows (the line under the column names is passed over) and each row's checks in order.
        <Fact>
        Public Sub OnDutyUploadIsParsedAndValidated()
            ' Maps employee numbers to uid, id, name and department, which the parser copies onto
            ' each row.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_3", "workId TEXT, uid INT, id TEXT, name TEXT, depdn TEXT, depname TEXT",
                         {"E001", 7, "A123456789", "王大明", "ou=d1", "總務處"}, {"E002", 8, "B223456789", "林美", "ou=d2", "會計室"})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.humanly.HumanlyUtility_7", "eiprc_name TEXT, uid INT", {"職員", 7})
            ' Supplies the kind names that fill VacName.
            StandIn.Rows("humanly", "WELVALIA.CommonClass.dayoff.VacationData_1", "vaid INT, humva_name TEXT", {1, "值班"}, {3, "專案加班"}, {5, "夜間值勤"}, {6, "其他"})
            Dim csv As New OnDutyDataUploadUnit.ParseOnDutyDataUploadFile()
            ' The first line names the columns and the second, holding display names, is passed
            ' over; five data rows follow.
            Assert.True(csv.Load(Upload("id,vaid,vacDate,sTime,eTime,hours,reason,place,allow,addmut,memo",
                                        "員工編號,類別,日期,開始,結束,時數,事由,地點,核准,補休時數,備註",
                                        "E001,5,2024/05/06,22:00,06:00,8,夜間值勤,大樓,1,4,",
                                        "E404,3,2024/05/07,18:00,20:00,2,加班,,1,,",
                                        "E002,1,2024/05/08,08:00,12:00,4,值班,,1",
                                        "E001,3,2024/05/09,18:00,21:00,3,加班,,1,x,備註",
                                        "E002,6,2024/05/10,09:00,10:00,1,其他,,0,,")))
            ' The unknown employee and the non-numeric rest hours do not stop a row from parsing.
            Assert.Equal(5, csv.Count)
            Dim night = csv(0)
            ' The end (06:00) is earlier than the start (22:00), so it falls on the next day. 8
            ' hours becomes 480 minutes and 4 rest hours become 240.
            Assert.Equal({"7", "王大明", "總務處", "夜間值勤", "2024-05-06 22:00", "2024-05-07 06:00", "480", "240", "1", ""},
                         {CStr(night.Uid), night.PlName, night.PlDeptName, night.VacName, night.Sdatetime.ToString("yyyy-MM-dd HH:mm"), night.Edatetime.ToString("yyyy-MM-dd HH:mm"),
                          CStr(night.Hours), CStr(night.Addmut), CStr(night.Allow), night.Memo})
            ' The unknown employee number gives uid 0, and the rest hours "x" give 0.
            Assert.Equal({0, 0}, {csv(1).Uid, csv(3).Addmut})

            ' These are the importable kinds, keyed by string; kind 6 is absent.
            Dim vaids As New Hashtable From {{"1", 1}, {"3", 3}, {"5", 5}}
            ' Builds a validator from the row, the importable kinds, the uids the importer may act
            ' on, and the cover flag.
            Dim check = Function(i As Integer, cover As Boolean) New OnDutyDataUploadUnit.ValidationOnDutyData(csv(i), vaids, New Hashtable From {{"7", 7}, {"8", 8}}, cover).Validate()
            Assert.Equal(OnDutyDataUploadUnit.ValidateReturn.ValidateTypes.Ok, check(0, False).Flag)
            ' The message carries the unknown employee number after "<br>".
            Assert.Equal("此人員不是在職人員<br>E404", check(1, False).GetValidateMessage)
            Assert.Equal(OnDutyDataUploadUnit.ValidateReturn.ValidateTypes.SpoverIsNotRegist, check(2, False).Flag)
            ' Row 4 is kind 6, which is not importable.
            Assert.Equal("不是可匯入假別<br>", check(4, False).GetValidateMessage)
            ' Only uid 8 may be acted on here, so uid 7's row is refused.
            Assert.Equal(OnDutyDataUploadUnit.ValidateReturn.ValidateTypes.NotAuthorized,
                         New OnDutyDataUploadUnit.ValidationOnDutyData(csv(0), vaids, New Hashtable From {{"8", 8}}, False).Validate().Flag)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.OnDuty.OverlapOnDuty_1", "uid INT, humnt_id INT", {8, 90})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.Overtime.OvertimeUtility_1", "uid INT, humor_id INT", {7, 91})
            ' The same row that gave SpoverIsNotRegist now reports the on-duty overlap, so the
            ' overlap result takes precedence.
            Assert.Equal(OnDutyDataUploadUnit.ValidateReturn.ValidateTypes.OverlapOnDuty, check(2, False).Flag)
            Assert.Equal(OnDutyDataUploadUnit.ValidateReturn.ValidateTypes.OverlapOvertime, check(3, False).Flag)

            ' Duplicates: refused, or with cover an earlier import is cancelled unless its rest hours are used.
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.VacationDataUpload_4", "uid INT, vaid INT, humnt_id INT", {7, 5, 80})
            ' Without cover, an existing record of the same kind is refused.
            Assert.Equal("已有該筆差假資料(含補登)<br>", check(0, False).GetValidateMessage)
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.VacationDataUpload_3", "uid INT, vaid INT, humnt_id INT", {7, 5, 80})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_userest.UserestInfo_1", "[from] INT, humur_days INT", {80, 0})
            ' With cover, earlier import 80 has no rest hours used, so it can be cancelled and the
            ' row passes.
            Assert.Equal(OnDutyDataUploadUnit.ValidateReturn.ValidateTypes.Ok, check(0, True).Flag)
            StandIn.Rows("humanly", "WELVALIA.CommonClass.hum_userest.UserestInfo_1", "[from] INT, humur_days INT", {80, 60})
            ' Once rest hours are recorded against import 80, cancelling it fails.
            Assert.Equal(OnDutyDataUploadUnit.ValidateReturn.ValidateTypes.CancelReduplicationFail, check(0, True).Flag)
            StandIn.Rows("humanly", "WELVALIA.humanly.data_transfer.VacationDataUpload_2", "uid INT, vaid INT, humnt_id INT", {7, 5, 70})
            ' A record that is not a backfill is refused even with cover.
            Assert.Equal("已經有非補登資料<br>", check(0, True).GetValidateMessage)

            ' A row that does not parse fails the load; the rows before it stay.
            Dim bad As New OnDutyDataUploadUnit.ParseOnDutyDataUploadFile()
            ' The kind "夜" cannot be read as a number, so Load returns False; the good row before
            ' it is kept.
            Assert.False(bad.Load(Upload("id,vaid,vacDate,sTime,eTime,hours,reason,place,allow", "說明", "E001,5,2024/05/06,08:00,09:00,1,,,1", "E001,夜,2024/05/06,08:00,09:00,1,,,1")))
            Assert.Equal(1, bad.Count)
        End Sub

        ' The salary file under its title line, with the columns the caller names, marks removed, allowance = (salary + bonus + duty pay) / 240.
        <Fact>
        Public Sub SalaryUploadIsParsedByTheCallersColumns()
            Dim csv As New SalaryDataUpload.ParseSalaryDataUploadFile()
            ' The file starts with a title line. The caller names the column for each field, and
            ' "代碼" is not in the file.
            Assert.True(csv.Load(Upload("113年度薪資資料", "身分證字號,月薪,三節獎,職務加給,點數,津貼", "A123456789,""30,000"",2000,$4000,170,1500", "B223456789,30100,,,,"),
                                 "身分證字號", "月薪", "三節獎", "職務加給", "點數", "津貼", "代碼"))
            Dim first = csv(0)
            ' The comma and "$" are stripped. The allowance is (30000 + 2000 + 4000) / 240 = 150.
            ' The missing code column gives "無資料".
            Assert.Equal({"A123456789", "30000", "2000", "4000", "170", "1500", "150", "無資料"},
                         {first.GetID, first.GetSalary, first.GetPro, first.GetManage, first.GetPoint, first.GetPay, first.GetMoney, first.GetCrkCode})
            ' An empty bonus stays empty, and this row's allowance becomes "無資料".
            Assert.Equal({"30100", "", "無資料"}, {csv(1).GetSalary, csv(1).GetPro, csv(1).GetMoney})
            Assert.Equal(2, csv.Count)
        End Sub

        ' The person's photo, else the template image, saved under the given path and name.
        <Fact>
        Public Sub PhotoIsSavedFromTheDatabaseOrTheTemplate()
            Dim photo As New MemoryStream()
            Using b As New Bitmap(20, 30)
                b.Save(photo, Imaging.ImageFormat.Png)
            End Using
            ' Stores a 20×30 PNG as uid 7's photo blob.
            StandIn.Rows("WELVALIA", "WELVALIA.humanly.personnel_photo_1", "uid INT, photo BLOB", {7, photo.ToArray()})

            Dim export As New PeoplePhotoExport With {.SavePath = folder, .SavaFileName = "7.png"}
            Assert.Equal(New Size(20, 30), export.GetImageBmp(7).Size)
            ' SavePhoto writes the loaded image to SavePath plus SavaFileName.
            Assert.True(export.SavePhoto())
            Using saved As New Bitmap(folder & "7.png")
                Assert.Equal(New Size(20, 30), saved.Size)
            End Using
            Dim template As New PeoplePhotoExport With {.SavePath = folder, .SavaFileName = "8.jpg"}
            ' uid 8 has no photo, so the 600×400 template is used.
            Assert.Equal(New Size(600, 400), template.GetImageBmp(8).Size)
            ' Once an instance holds an image, a call with another uid returns that same object.
            Assert.Same(template.GetImageBmp(7), template.GetImageBmp(8))
            Assert.True(template.SavePhoto())
            Assert.True(File.Exists(folder & "8.jpg"))

            ' The byte-array overload decodes the bytes directly, without a query.
            Assert.Equal(New Size(20, 30), New PeoplePhotoExport().GetImageBmp(photo.ToArray()).Size)
            Dim none As New PeoplePhotoExport()
            Assert.Null(none.GetImageBmp(CType(Nothing, Byte())))
            ' With no image loaded and no path set, SavePhoto returns False.
            Assert.False(none.SavePhoto())
        End Sub

        ' A folder and a single file zipped, and unzipped again; a missing source is logged.
        <Fact>
        Public Sub FoldersAndFilesAreZippedAndUnzipped()
            Directory.CreateDirectory(folder & "src/sub")
            File.WriteAllText(folder & "src/a.txt", "甲")
            File.WriteAllText(folder & "src/sub/b.txt", "乙")
            ' ZipDir is shared and keeps the subfolder, which is checked after unzipping.
            Assert.True(CZip.ZipDir(folder & "src", folder & "dir.zip"))
            Dim zip As New CZip()
            Assert.True(zip.UnZipFile(folder & "dir.zip", folder & "out"))
            Assert.Equal({"甲", "乙"}, {File.ReadAllText(folder & "out/a.txt"), File.ReadAllText(folder & "out/sub/b.txt")})

            ' A single file in a nested folder, its name with two dots: the entry is its plain name, unzipped to the same bytes.
            Directory.CreateDirectory(folder & "logs/2025")
            Dim source = folder & "logs/2025/pay.2025.txt"
            File.WriteAllText(source, "薪資")
            Assert.True(zip.ZipFile(source, folder & "one.zip"))
            Assert.True(zip.UnZipFile(folder & "one.zip", folder & "one"))
            ' The entry holds only the file name, with no folders, and both dots are kept.
            Assert.Equal({"pay.2025.txt"}, Directory.GetFiles(folder & "one").Select(Function(f) Path.GetFileName(f)).ToArray())
            Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(folder & "one/pay.2025.txt"))

            Assert.False(CZip.ZipDir(folder & "none", folder & "none.zip"))
            Assert.False(zip.ZipFile(folder & "none.txt", folder & "none.zip"))
            Assert.False(zip.UnZipFile(folder & "none.zip", folder & "none"))
            ' Each failure returns False and logs one message under "CZip", in call order, quoting
            ' the missing path.
            Assert.Equal({"資料夾不存在!!", "要壓縮的檔案【" & folder & "none.txt】不存在", "要解壓縮的檔案【" & folder & "none.zip】不存在，無法執行"}, Log("CZip"))
        End Sub
    End Class
End Namespace
