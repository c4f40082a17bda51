Imports WELVALIA.CommonClass.ApplyAccount
Imports WELVALIA.CommonClass.PeopleLdap

Namespace People
    ' An employee account is checked, created, updated from the stored person, and disabled or
    ' deleted; person memos are read and saved. Procedures that answer a new id are queries on the
    ' stand-in: their rows, matched on the parameters they name, give that answer.
    Public Class AccountTests
        Private Const A As String = "WELVALIA.CommonClass.ApplyAccount."

        ''' <summary>
        ''' Each test starts from empty databases with the debug uid list off. It sets post id 4 and
        ''' instance hr1, the same values the person rows below carry as postid and insSRC. It also
        ''' adds one department row that pairs dn ou=D1,o=x with depid D1.
        ''' </summary>
        Public Sub New()
            Host.Reset()
            StandIn.Settings("ApplyAccount.DefaultPostId", "4", "DB.InstanceName", "hr1")
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.humanly.HumanlyUtility_4", "dn TEXT, depid TEXT", {"ou=D1,o=x", "D1"})
        End Sub

        ''' <summary>
        ''' Hex text of the MD5 of the UTF-8 bytes, two lowercase digits per byte; the stored
        ''' password in AccountObj_2 is given in this form.
        ''' </summary>
        Private Shared Function Md5(text As String) As String
            Using h = Security.Cryptography.MD5.Create()
                Return String.Concat(h.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        <Fact>
        Public Sub AnAccountIsApplied()
            ' One existing account, bob. Check matches on the account name, so bob answers
            ' AccountExist while amy and the renamed dan check OK.
            StandIn.Rows("WELVALIA", A & "AccountObj_1", "n INTEGER, account TEXT", {1, "bob"})
            ' The row InsertPeopleLdap is answered with; its uid 7 is the new id the call returns.
            StandIn.Rows("WELVALIA", "WELVALIA.humanly.personnel_edit_3", "uid INTEGER, id TEXT, dn TEXT, sysdnlevel INTEGER, postid INTEGER, insSRC TEXT",
                         {7, "A123456789", "ou=D1,o=x", 1, 4, "hr1"})
            ' The row answers InsertEmpAcount with 1 only for uid 7, account amy and the MD5 of
            ' "secret". amy's password is given as " secret ", so the match shows the spaces are
            ' trimmed before hashing.
            StandIn.Rows("WELVALIA", A & "AccountObj_2", "n INTEGER, eipea_uid INTEGER, eipea_account TEXT, eipea_password TEXT", {1, 7, "amy", Md5("secret")})
            Dim amy As New AccountObj() With {.Name = "王小明", .Id = "A123456789", .Depid = "D1", .Account = "amy", .Password = " secret ", .Creater = 42}
            Assert.Equal(AccountObj.AccountCheckResults.OK, amy.Check())
            Assert.Equal(7, amy.InsertPeopleLdap())
            Assert.Equal(1, amy.InsertEmpAcount())

            Dim bob As New AccountObj() With {.Account = "bob"}
            Assert.Equal(AccountObj.AccountCheckResults.AccountExist, bob.Check())
            Assert.Equal("帳號已存在!", bob.CheckResult())
            bob.Account = "dan"
            Assert.Equal(AccountObj.AccountCheckResults.OK, bob.Check())   ' a check again after the name changed
            ' An account the procedure does not take removes the person just inserted.
            Dim carl As New AccountObj() With {.Uid = 8, .Account = "carl", .Password = "x"}
            ' carl has no matching AccountObj_2 row, so the insert answers 0. The removal then
            ' goes through AccountObj_3 with carl's uid 8, which shows in that table.
            Assert.Equal(0, carl.InsertEmpAcount())
            Assert.Equal({"8"}, Column(StandIn.Exec("WELVALIA", "SELECT * FROM [" & A & "AccountObj_3]"), "eipea_uid"))
        End Sub

        ' The registration account: inserted with the defaults it was not given, updated from the stored
        ' person with its dn under the department and its interrupt periods; the card id from the id
        ' number; disabled and deleted.
        <Fact>
        Public Sub ARegisteredAccountIsUpdatedAndRetired()
            ' The row the registration insert is answered with; uid 8 is both returned by
            ' InsertPeopleLdap and kept in Uid.
            StandIn.Rows("WELVALIA", A & "AccountObjRegistration_1", "uid INTEGER, id TEXT, dn TEXT, sysdnlevel INTEGER, crkcod INTEGER, overtimeset INTEGER, insSRC TEXT",
                         {8, "B223456789", "ou=D1,o=x", 1, 5, 1, "hr1"})
            Dim bob As New AccountObjRegistration() With {.Id = "B223456789", .Depid = "D1", .Name = "李大華"}
            Assert.Equal(8, bob.InsertPeopleLdap())
            Assert.Equal(8, bob.Uid)

            ' Every column of the stored person row that dayoff.user_1 returns for uid 7.
            ' InitializeUpdateData copies these into amy, so the update writes stored values
            ' rather than ones set by hand.
            Dim cols As New Dictionary(Of String, Object) From {
                {"uid", 7}, {"id", "A123456789"}, {"workid", "E001"}, {"depid", "D1"}, {"name", "王小明"}, {"engname", "Amy"}, {"roleclassid", 3},
                {"crkcod", 21}, {"empcode", 1}, {"postid", 4}, {"classset", 1}, {"overtimeset", 1}, {"ifcardfree", 0}, {"avdaytype", 1},
                {"worktime", 12}, {"emptime", 12}, {"militarytime", 0}, {"reduceTime", 0}, {"initialempdate", "2020-01-01"}, {"arrdate", "2020-01-01"},
                {"quitdate", "1900-01-01"}, {"email", "amy@example.com"}, {"tel", "1"}, {"phoneExt", "2"}, {"birth", "1990-05-06"}, {"gender", "F"},
                {"marriage", ""}, {"baddresscode", ""}, {"baddress", ""}, {"addresscode", ""}, {"address", ""}, {"emgname", ""}, {"emgtel", ""},
                {"photo", Nothing}, {"admin", 1}, {"haveinterrupt", "0"}, {"isSchedule", "0"}, {"eippb_bankCode", Nothing}, {"eippb_bankAccount", Nothing},
                {"interruptBack", "1900-01-01"}, {"insSRC", "hr1"}, {"point", 3}, {"addProfession", 0}, {"eipea_account", "amy"},
                {"salary", 42000}, {"pointUnit", 2}, {"cellPhone", "0912345678"}}
            StandIn.Rows("WELVALIA", "WELVALIA.CommonControl.dayoff.user_1", String.Join(", ", cols.Keys), cols.Values.ToArray())
            Dim amy As New AccountObjRegistration()
            amy.InitializeUpdateData(New dayoff.ClassUserData(7))
            amy.InterruptPeriodList.Add(New InterruptPeriodStruct With {.UidValue = 7, .TypeValue = InterruptPeriodStruct.InterruptTypes.Reduce,
                                                                          .LeaveWithoutPayValue = InterruptPeriodStruct.LeaveWithoutPays.Nursery})
            ' UpdatePeopleLdap returns uid 7 and writes one AccountObjRegistration_2 row. Its dn
            ' is cn=7 placed under ou=D1,o=x, the dn found for depid D1 in the constructor's row,
            ' and its level is 1.
            Assert.Equal(7, amy.UpdatePeopleLdap())
            Dim row = StandIn.Exec("WELVALIA", "SELECT * FROM [" & A & "AccountObjRegistration_2]").Rows(0)
            Assert.Equal({"7", "cn=7,ou=D1,o=x", "1", "王小明", "E001", "amy@example.com"},
                         {row("uid").ToString(), row("dn"), row("sysdnlevel").ToString(), row("name"), row("workid"), row("email")})
            ' The stored salary, point unit and cell phone go back as they were.
            Assert.Equal({"42000", "2", "0912345678"}, {row("salary").ToString(), row("pointUnit").ToString(), row("cellPhone").ToString()})
            ' The interrupt periods go out as one XML string, one element per period; Reduce and
            ' Nursery both come out as 1.
            Dim period = Xml.Linq.XElement.Parse(CStr(row("xmlInterruptPeriodList"))).Elements().Single()
            Assert.Equal({"7", "1", "1"}, {period.Attribute("eipit_uid").Value, period.Attribute("eipit_type").Value, period.Attribute("eipit_leavewithoutpay").Value})

            Assert.Equal({"123456789", "123456780"}, {amy.GetCardid("A123456789"), amy.GetCardid("AB12345678")})
            ' These three calls act on uid 7 in the two InsertRegister tables and on the id number
            ' in the Registration database; each table gets exactly one row.
            amy.DisableEmpAccount()
            amy.DeleteEmpAccount()
            amy.DeleteEmpAccount("A123456789")
            Assert.Equal({"7"}, Column(StandIn.Exec("WELVALIA", "SELECT * FROM [WELVALIA.registration.InsertRegister_15]"), "uid"))
            Assert.Equal({"7"}, Column(StandIn.Exec("WELVALIA", "SELECT * FROM [WELVALIA.registration.InsertRegister_16]"), "uid"))
            Assert.Equal({"A123456789"}, Column(StandIn.Exec("Registration", "SELECT * FROM [WELVALIA.registration.InsertRegister_12]"), "id"))
            ' EmpStates with Disable returns True and writes state 0 for the user.
            Assert.True(emp_account.EmpAccountUtility.EmpStates(7, emp_account.EmpAccountUtility.EmpStateTypes.Disable, 42))
            Assert.Equal({"0"}, Column(StandIn.Exec("WELVALIA", "SELECT * FROM [WELVALIA.class.emp_account.EmpAccountUtility_1]"), "state"))
            ' AccountObj_5 has a row only for uid 7, so UpdateEmpCode answers True for 7 and False
            ' for 8.
            StandIn.Rows("WELVALIA", A & "AccountObj_5", "n INTEGER, uid INTEGER", {1, 7})
            Assert.Equal({True, False}, {AccountObj.UpdateEmpCode(7, -1), AccountObj.UpdateEmpCode(8, -1)})
        End Sub

        ' Memos are found by type id or item name; new ones are saved with their item's type id.
        <Fact>
        Public Sub PersonMemos()
            ' Two memos for person 7. The indexer finds one by item name (血型) or by type id as
            ' text ("5"); an unknown item (身高) gives empty text.
            StandIn.Rows("WELVALIA", A & "PersonMemo_3", "uid INTEGER, eipmm_typeId INTEGER, eipmt_item TEXT, eipmm_value TEXT", {7, 2, "血型", "O"}, {7, 5, "車號", "ABC-123"})
            Dim memo As New PersonMemo(7)
            Assert.Equal({"O", "ABC-123", ""}, {memo("血型"), memo("5"), memo("身高")})
            ' Item 血型 has type id 2, so a memo added by that name is saved with 2, while one added
            ' as "9" keeps 9.
            StandIn.Rows("WELVALIA", A & "PersonMemo_4", "eipmt_id INTEGER, item TEXT", {2, "血型"})
            Dim changed As New PersonMemo(8)
            ' With nothing added, InsertPersonMemo still returns True but writes nothing. The
            ' single PersonMemo_1 row read below comes from the second call.
            Assert.True(changed.InsertPersonMemo())
            changed.AddPersonMemo("血型", "A")
            changed.AddPersonMemo("9", "x")
            Assert.True(changed.InsertPersonMemo())
            Dim saved = Xml.Linq.XElement.Parse(CStr(StandIn.Exec("WELVALIA", "SELECT personMemoXml FROM [" & A & "PersonMemo_1]").Rows.Cast(Of DataRow)().Single()(0))).Elements().ToList()
            Assert.Equal({"2|8|A", "9|8|x"}, saved.Select(Function(e) e.Attribute("eipmm_typeId").Value & "|" & e.Attribute("eipmm_uid").Value & "|" & e.Attribute("eipmm_value").Value))
        End Sub
    End Class
End Namespace
