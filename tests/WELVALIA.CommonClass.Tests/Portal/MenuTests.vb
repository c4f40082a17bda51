Imports WELVALIA.CommonClass.GrantItem
Imports WELVALIA.CommonClass.orgtree

Namespace Portal
    ' The portal's menus and org-tree pickers, the news board and the operation log.
    Public Class MenuTests
        ''' <summary>
        ''' Each test starts from an emptied StandIn with the same settings, so rows added by one
        ''' test never reach another. The name format {0} ({1}) is what turns 王小美 and Amy into "王小美
        ''' (Amy)" in the org-tree output, and sysdepid 3 matches the third column of the grant
        ''' rows.
        ''' </summary>
        Public Sub New()
            StandIn.Reset()
            StandIn.Settings("WELVALIA.debug", "0", "WELVALIA.DebugUidList", "-1", "sysdepid", "3", "MoffAppl.NameFormat", "{0} ({1})")
        End Sub

        ' The modules granted to a user, drawn as the left menu; the procedure gets the grant list.
        <Fact>
        Public Sub ModuleMenuOfAUser()
            ' User 7 holds modules 5 and 6, and only user 8 holds module 9. That is why user 7's
            ' menu below leaves out 薪資.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Login.DefaultAuthorize_2", "apid INTEGER, uid INTEGER, sysdepid INTEGER", {5, 7, 3}, {6, 7, 3}, {9, 8, 3})
            ' The xml column is the input the procedure must be called with for a row to be
            ' answered. User 7's grants 5 and 6 arrive as <param id="5" /><param id="6" />, so
            ' only 出勤 and 請假 come back, in row order.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.GrantItem.ModuleGroup_1", "xml TEXT, ap_idx INTEGER, ap_name TEXT, ap_iconout TEXT",
                         {"<root><param id=""5"" /><param id=""6"" /></root>", 5, "出勤", "a.gif"},
                         {"<root><param id=""5"" /><param id=""6"" /></root>", 6, "請假", "b.gif"},
                         {"<root><param id=""9"" /></root>", 9, "薪資", "c.gif"})
            ' Each module becomes an array of icon, name, subap_frame.aspx?apid=<id>, target
            ' subap_frame, and the name again. Modules are joined by _cmSplit and drawn with the
            ' cmThemeOffice2003 theme.
            Assert.Equal("<script>var myMenu = [['a.gif', '出勤', 'subap_frame.aspx?apid=5', 'subap_frame', '出勤'],_cmSplit," &
                         "['b.gif', '請假', 'subap_frame.aspx?apid=6', 'subap_frame', '請假']];" &
                         "cmDraw ('myMenuID', myMenu, 'hbr', cmThemeOffice2003);</script>", ModuleGroup.GetInstance(7).RenderJavascript())
            ' User 1 has no grants but still gets the script and the cmDraw call, just over an
            ' empty array.
            Assert.Equal("<script>var myMenu = [];cmDraw ('myMenuID', myMenu, 'hbr', cmThemeOffice2003);</script>", ModuleGroup.GetInstance(1).RenderJavascript())
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.GrantItem.FunctionGroup_1", "subapid INTEGER, name TEXT", {50, "打卡"}, {51, "排班"})
            ' GetAllSubapFunction takes no user, so both function rows come back.
            Assert.Equal(2, FunctionGroup.GetAllSubapFunction().Rows.Count)
        End Sub

        ' The top menu: leaves close at once, parents list their children; "#" links nowhere
        ' and a child with showway 2 opens a new window.
        <Fact>
        Public Sub LinkMenu()
            Dim menu As New LinkGroup()
            ' The fifth argument decides the target: the child with 1 opens in main and the one
            ' with 2 in _new. The parent's link "#" renders as null.
            Dim parent As New ParentItem("1", "5", "出勤", "#", "1", "", "0")
            parent.AddItem(New ChildItem("11", "5", "打卡", "card.aspx", "1", "", "1"))
            parent.AddItem(New ChildItem("12", "5", "說明", "help.htm", "2", "", "1"))
            menu.AddItem(parent)
            menu.AddItem(New ParentItem("2", "6", "登出", "logout.aspx", "1", "", "0"))
            ' A parent with children leaves its bracket open until the last child, and children
            ' are joined by ",". A leaf parent closes on its own line, parents are split by
            ' _cmSplit, and this menu draws with cmThemeOffice, not the Office2003 theme of the
            ' module menu.
            Assert.Equal("<script>var myMenu = [" & vbCrLf &
                         "[null, ""出勤"", null, 'main', ""出勤""," & vbCrLf &
                         "  [null, ""打卡"", 'card.aspx',""main"", ""打卡""]" & vbCrLf & "," &
                         "  [null, ""說明"", 'help.htm',""_new"", ""說明""]" & vbCrLf & "]" &
                         ",_cmSplit," & vbCrLf &
                         "[null, ""登出"", 'logout.aspx', 'main', ""登出""]" & vbCrLf &
                         "];" & vbCrLf & "cmDraw ('myMenuID', myMenu, 'hbr', cmThemeOffice);</script>", menu.RenderJavascript())
            ' Contains matches the parents' first argument: "2" belongs to 登出, and no parent
            ' carries 3. GetParentLast then gives 登出, the parent added last.
            Assert.True(menu.Contains(2))
            Assert.False(menu.Contains(3))
            Assert.Equal("登出", menu.GetParentLast().name)
        End Sub

        ' The org-tree picker: the people under a dn (English name by the name format), then its
        ' departments as submenus unless the sub-tree is off.
        <Fact>
        Public Sub OrgTreeOfPeopleAndDepartments()
            ' The English name "," and the empty one both leave the name without brackets, so
            ' O'Neil shows alone. 陳 sits under ou=it and never appears for ou=hr.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.orgtree.MenuTree_7", "root_dn TEXT, uid INTEGER, name TEXT, engname TEXT, dn TEXT, workid TEXT",
                         {"ou=hr", 7, "王小美", "Amy", "uid=7,ou=hr", "A07"}, {"ou=hr", 8, "O'Neil", ",", "uid=8,ou=hr", "A08"}, {"ou=it", 9, "陳", "", "uid=9,ou=it", "A09"})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.orgtree.MenuTree_6", "root_dn TEXT, depid INTEGER, name TEXT, dn TEXT, depcode TEXT",
                         {"ou=hr", 21, "招募組", "ou=21,ou=hr", "HR1"})
            Dim people = "dir.addItem('王小美 (Amy)', 'javascript:get_data(\u0027王小美 (Amy)\u0027, \u0027A07\u0027)', '_self', '', '', '', 'uid=7,ou=hr', 'uid_7', '');" & vbCrLf &
                         "dir.addItem('O\u0027Neil', 'javascript:get_data(\u0027O\\u0027Neil\u0027, \u0027A08\u0027)', '_self', '', '', '', 'uid=8,ou=hr', 'uid_8', '');" & vbCrLf
            ' The third and fourth arguments name the columns sent to get_data as the code: workid
            ' for people, so A07 and A08. With the eighth argument "False" no department item
            ' appears. The name "menu" adds the MTMenu, param and dir header lines.
            Assert.Equal("var menu = new MTMenu();" & vbCrLf & "var param = parent.frames['code'].param;" & vbCrLf & "var dir = menu;" & vbCrLf & people,
                         MenuTree.GetData("menu", "ou=hr", "workid", "depcode", "", 0, "", "False", "0"))
            ' Any other menu name starts from that parent's submenu through param.getParam. Each
            ' department is added as an item with id dir_ plus depid and no final argument, and
            ' its depcode (HR1) goes to get_data. It then gets an empty MTMenu made the last
            ' submenu.
            Assert.Equal("var dir = param.getParam('dir_2').submenu;" & vbCrLf & people &
                         "dir.addItem('招募組', 'javascript:get_data(\u0027招募組\u0027, \u0027HR1\u0027)', '_self', '', '', '', 'ou=21,ou=hr', 'dir_21');" & vbCrLf &
                         "var dir_21 =  new MTMenu();" & vbCrLf & "dir.makeLastSubmenu(dir_21);" & vbCrLf,
                         MenuTree.GetData("dir_2", "ou=hr", "workid", "depcode", "", 0, "", "True", "0"))
        End Sub

        ' The role picker: roles as items, departments as submenus.
        <Fact>
        Public Sub OrgTreeOfRoles()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.orgtree.MenuTree_1", "root_dn TEXT, roleid INTEGER, name TEXT", {"ou=hr", 3, "主管"})
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.orgtree.MenuTree_4", "root_dn TEXT, depid INTEGER, name TEXT, dn TEXT", {"ou=hr", 21, "招募組", "ou=21,ou=hr"})
            ' Roles go first, each with an empty dn and the id roleid_ plus its id. Departments
            ' here send their depid (21) to get_data rather than a depcode.
            Assert.Equal("var menu = new MTMenu();" & vbCrLf & "var param = parent.frames['code'].param;" & vbCrLf & "var dir = menu;" & vbCrLf &
                         "dir.addItem('主管', 'javascript:get_data(\u0027主管\u0027, \u00273\u0027)', '_self', '', '', '', '', 'roleid_3', '');" & vbCrLf &
                         "dir.addItem('招募組', 'javascript:get_data(\u0027招募組\u0027, \u002721\u0027)', '_self', '', '', '', 'ou=21,ou=hr', 'dir_21');" & vbCrLf &
                         "var dir_21 =  new MTMenu();" & vbCrLf & "dir.makeLastSubmenu(dir_21);" & vbCrLf,
                         MenuTree.GetData_role("menu", "ou=hr"))
        End Sub

        ' The announcements of a dn and audience for today, in the order asked; the files of one.
        <Fact>
        Public Sub Announcements()
            ' Of the five rows, yesterday's, the publicTarget 2 one and the ou=it one match
            ' neither query. The remaining two are split by IsOrder.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Newsboard.NewsboardUtility_1", "title TEXT, dn TEXT, dated DATETIME, IsOrder TEXT, publicTarget INTEGER",
                         {"颱風假", "ou=hr", Date.Today, "false", 1}, {"尾牙", "ou=hr", Date.Today, "true", 1},
                         {"昨日", "ou=hr", Date.Today.AddDays(-1), "false", 1}, {"外部", "ou=hr", Date.Today, "false", 2}, {"資訊", "ou=it", Date.Today, "false", 1})
            ' Without the third argument only the IsOrder "false" row comes back; with True only
            ' the "true" one.
            Assert.Equal("颱風假", Newsboard.NewsboardUtility.GetNewsRecords("ou=hr", 1).Rows.Cast(Of DataRow).Single()("title"))
            Assert.Equal("尾牙", Newsboard.NewsboardUtility.GetNewsRecords("ou=hr", 1, True).Rows.Cast(Of DataRow).Single()("title"))
            ' Files are matched on the announcement's guid, so c.txt, under another guid, is left
            ' out.
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.Newsboard.NewsboardUtility_2", "guid TEXT, filename TEXT",
                         {"6f9c", "a.pdf"}, {"6f9c", "b.doc"}, {"0000", "c.txt"})
            Assert.Equal({"a.pdf", "b.doc"}, Newsboard.NewsboardUtility.GetFileList("6f9c").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("filename"))))
        End Sub

        ' The writer is the logged-in user, unless the log is not a login log; the description
        ' is built from key=value pairs.
        <Fact>
        Public Sub OperationLogOfTheLoggedInUser()
            ' The request runs with login_uid 7, which the login log records as its writer.
            Using New WebHost("http://localhost/WELVALIA/humanly/people.aspx", "login_uid", 7)
                Dim writer As New Log.LogWriter()
                writer.Append("uid", "9")
                writer.Append("name", "amy", False)
                ' Pairs are joined by ", " as key=value, and AppendLineFeed ends the text with <br
                ' />, as the stored eipel_desc shows.
                writer.AppendLineFeed()
                ' ExecType.Mod is stored as etid 2 and Export as 7, and each WriteLog here returns
                ' 1 and adds one row.
                Assert.Equal(1, writer.WriteLog(50123, Log.ExecType.Mod, writer.ToDescription()))
                ' LogWriter(False) is not a login log, so its row records uid 1 rather than the
                ' logged-in 7.
                Assert.Equal(1, New Log.LogWriter(False).WriteLog(50123, Log.ExecType.Export, "all"))
            End Using
            ' The rows are read after the host is gone and come back in the order written, the Mod
            ' row first.
            Dim rows = StandIn.Exec("WELVALIA", "select eipel_uid, eipel_subapidx, eipel_etid, eipel_desc from [WELVALIA.CommonClass.Log.LogWriter_1]").Rows
            Assert.Equal({"7", "50123", "2", "uid=9, name=amy<br />"}, rows(0).ItemArray.Select(Function(v) v.ToString()))
            Assert.Equal({"1", "50123", "7", "all"}, rows(1).ItemArray.Select(Function(v) v.ToString()))
        End Sub
    End Class
End Namespace
