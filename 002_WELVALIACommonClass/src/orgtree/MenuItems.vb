' Builds the JavaScript that fills a client-side MTMenu tree from organisation data. MenuTree runs
' stored procedures, turns each row into an entry whose link calls get_data with a display name
' and a chosen value, and adds it to a MenuItems. MenuItems keeps plain items and submenus in
' parallel lists. Its ToString writes every item, then every submenu, as calls on a "dir"
' variable, and each submenu gets its own MTMenu variable so later script can fill it.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports WELVALIA.CommonClass.Db

Namespace orgtree
    Public Class MenuItems
        ''' <summary>
        ''' Only the value "menu" makes ToString create the root MTMenu; any other value is looked
        ''' up as an existing submenu.
        ''' </summary>
        Private dir As String
        Private item As MenuItem
        Private menu As MenuItem
        Private default_dir As String = "menu"

        Public Sub New(ByVal dir As String)
            Me.dir = dir
            item = New MenuItem()
            menu = New MenuItem()
        End Sub

        ''' <summary>
        ''' Each call adds one entry to all six lists, so index i in every list describes the same
        ''' item.
        ''' </summary>
        Public Sub AddItem(ByVal text As String, ByVal url As String, ByVal target As String, ByVal dn As String, ByVal dir As String, ByVal member As String)
            item.text.Add(text)
            item.url.Add(url)
            item.target.Add(target)
            item.dn.Add(dn)
            item.dir.Add(dir)
            item.member.Add(member)
        End Sub

        ''' <summary>
        ''' The member list is left alone here, and ToString does not read it for menus.
        ''' </summary>
        Public Sub AddMenu(ByVal text As String, ByVal url As String, ByVal target As String, ByVal dn As String, ByVal dir As String)
            menu.text.Add(text)
            menu.url.Add(url)
            menu.target.Add(target)
            menu.dn.Add(dn)
            menu.dir.Add(dir)
        End Sub

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder()
            If dir = default_dir Then
                sb.Append("var " & dir & " = new MTMenu();" & vbCrLf)
                sb.Append("var param = parent.frames['code'].param;" & vbCrLf)
                sb.Append("var dir = menu;" & vbCrLf)
            Else
                ' For dir "dir_12" this writes var dir = param.getParam('dir_12').submenu; so the
                ' entries are added to that submenu.
                sb.Append("var dir = param.getParam('" & JsString(dir) & "').submenu;" & vbCrLf)
            End If

            For i As Integer = 0 To item.Count - 1
                ' Every value is encoded to sit inside a single-quoted literal, and the three
                ' empty arguments are fixed.
                sb.Append("dir.addItem('" & JsString(item.text(i)) & "', '" & JsString(item.url(i)) & "', '" & JsString(item.target(i)) & "', '', '', '', '" & JsString(item.dn(i)) & "', '" & JsString(item.dir(i)) & "', '" & JsString(item.member(i)) & "');" & vbCrLf)
            Next

            For i As Integer = 0 To menu.Count - 1
                sb.Append("dir.addItem('" & JsString(menu.text(i)) & "', '" & JsString(menu.url(i)) & "', '" & JsString(menu.target(i)) & "', '', '', '', '" & JsString(menu.dn(i)) & "', '" & JsString(menu.dir(i)) & "');" & vbCrLf)
                ' The menu's dir value is used as a variable name: "dir_12" gives var dir_12 = new
                ' MTMenu(); which is then attached as the last submenu.
                sb.Append("var " & menu.dir(i) & " =  new MTMenu();" & vbCrLf)
                sb.Append("dir.makeLastSubmenu(" & menu.dir(i) & ");" & vbCrLf)
            Next

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Convert.ToString gives an empty string for Nothing and DBNull, and
        ''' JavaScriptStringEncode escapes quotes and backslashes.
        ''' </summary>
        Private Shared Function JsString(ByVal value As Object) As String
            Return HttpUtility.JavaScriptStringEncode(Convert.ToString(value))
        End Function

        Public Class MenuItem
            Public text As New ArrayList()
            Public url As New ArrayList()
            Public target As New ArrayList()
            Public dn As New ArrayList()
            Public dir As New ArrayList()
            Public member As New ArrayList()

            ''' <summary>
            ''' The count comes from text alone, which matches the other lists as long as entries
            ''' are only added through AddItem and AddMenu.
            ''' </summary>
            Public ReadOnly Property Count() As Integer
                Get
                    Return text.Count
                End Get
            End Property
        End Class
    End Class
    Public Class MenuTree
        ''' <summary>
        ''' 取得組織樹的菜單 Script
        ''' </summary>
        ''' <param name="root_dn"></param>
        ''' <param name="special">special - 特殊需求參數。0:無特殊需求;1:取消 "層級 4(職位)" 之所屬 "層級3(部門)"</param>
        ''' <param name="postIdList"> 當取得部門下所有員工時,僅顯示該部門下之該些職位之員工.多個職位以逗號分隔,HR 好用來篩選部門的郵件通訊錄用</param>
        ''' <param name="isShowSubTree"> 是否要額外再顯示root_dn下的第一層部門</param>
        ''' <remarks></remarks>
        Public Shared Function GetData(ByVal dir As String, ByVal root_dn As String, ByVal returnPerson As String, _
                                    ByVal returnDepartment As String, ByVal showDepid As String, ByVal special As Integer, _
                                    ByVal postIdList As String, ByVal isShowSubTree As String, ByVal isShowSigner As String) As String



            Dim db As GenericDb = GenericDb.GetDbInstance()

            Dim menuList As New MenuItems(dir)


            Dim dt As DataTable

            '第四行的功能:當取得部門下所有員工時,僅顯示該部門下之該些職位之員工.如postIdList有value則加入SQL WHERE Condition
            db.NewCommand()
            db.CommandType = CommandType.StoredProcedure
            ' MenuTree_7 returns the people under root_dn, with the postIdList and signer filters
            ' applied on the database side.
            db.CommandText = "[WELVALIA.CommonClass.orgtree.MenuTree_7]"

            db.ParametersAdd("@__root_dn", root_dn)
            db.ParametersAdd("@__special", special)
            db.ParametersAdd("@__postIdList", postIdList)
            db.ParametersAdd("@__IsShowSigner", isShowSigner)

            dt = db.GetDataTable("")

            ' The added column holds the display name built below and used for both the item text
            ' and get_data.
            dt.Columns.Add("fullname")

            '第五行的功能是作：設定命名格式  FullName
            For Each item As DataRow In dt.Rows
                ' When engname has content other than a lone comma, the application's name format
                ' is applied with name as {0} and engname as {1}; otherwise the name is used as
                ' is.
                If (item("engname") <> "" And Not item("engname").ToString().Trim() = ",") Then
                    item("fullname") = String.Format(Param.Current.Application("MoffAppl.NameFormat"), item("name"), item("engname"))
                Else
                    item("fullname") = item("name")
                End If
            Next

            For i As Integer = 0 To dt.Rows.Count - 1 Step 1
                ' The second get_data argument comes from the column named by returnPerson; the
                ' dir becomes "uid_" plus the uid, and member stays empty.
                menuList.AddItem(dt.Rows(i)("fullname"), _
                                    "javascript:get_data('" & HttpUtility.JavaScriptStringEncode(Convert.ToString(dt.Rows(i)("fullname"))) & "', '" & HttpUtility.JavaScriptStringEncode(Convert.ToString(dt.Rows(i)(returnPerson))) & "')", _
                                    "_self", _
                                    dt.Rows(i)("dn"), _
                                    "uid_" & dt.Rows(i)("uid"), "")

            Next


            '----------------------------------------------------------------------------------------------
            If isShowSubTree = "False" Then
                ' Only the exact text "False" stops here; any other value, including "false", goes
                ' on to add the departments.
                Return menuList.ToString()
            End If

            ' Uses the default connection, as MenuTree_7 does, while GetData_role uses "WELVALIA".
            db.NewCommand()
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.orgtree.MenuTree_6]"
            db.ParametersAdd("@__showDepid", showDepid)

            db.ParametersAdd("@__root_dn", root_dn)

            dt = db.GetDataTable("")

            For i As Integer = 0 To dt.Rows.Count - 1 Step 1
                ' Departments become submenus named "dir_" plus depid, and the column named by
                ' returnDepartment supplies the get_data value.
                menuList.AddMenu( _
                    dt.Rows(i)("name"), _
                    "javascript:get_data('" & HttpUtility.JavaScriptStringEncode(Convert.ToString(dt.Rows(i)("name"))) & "', '" & HttpUtility.JavaScriptStringEncode(Convert.ToString(dt.Rows(i)(returnDepartment))) & "')", _
                    "_self", _
                    dt.Rows(i)("dn"), _
                    "dir_" & dt.Rows(i)("depid"))
            Next

            Return menuList.ToString()

        End Function

        ''' <summary>
        ''' Roles become items without a dn, and departments become submenus. Both come from "WELVALIA".
        ''' </summary>
        Public Shared Function GetData_role(ByVal dir As String, ByVal root_dn As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance()
            Dim menuList As New MenuItems(dir)
            Dim dt As DataTable

            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.orgtree.MenuTree_1]"
            db.ParametersAdd("@__root_dn", root_dn)

            dt = db.GetDataTable("")

            ' Each role's get_data value is its roleid, its dn is empty and its dir is "roleid_"
            ' plus the roleid.
            For i As Integer = 0 To dt.Rows.Count - 1 Step 1
                menuList.AddItem(dt.Rows(i)("name"), _
                                    "javascript:get_data('" & HttpUtility.JavaScriptStringEncode(Convert.ToString(dt.Rows(i)("name"))) & "', '" & HttpUtility.JavaScriptStringEncode(Convert.ToString(dt.Rows(i)("roleid"))) & "')", _
                                    "_self", _
                                    "", _
                                    "roleid_" & dt.Rows(i)("roleid"), "")
            Next

            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.orgtree.MenuTree_4]"
            db.ParametersAdd("@__root_dn", root_dn)

            dt = db.GetDataTable("")

            For i As Integer = 0 To dt.Rows.Count - 1 Step 1
                ' The department's depid is always the get_data value here, whereas GetData takes
                ' the column named by returnDepartment.
                menuList.AddMenu( _
                    dt.Rows(i)("name"), _
                    "javascript:get_data('" & HttpUtility.JavaScriptStringEncode(Convert.ToString(dt.Rows(i)("name"))) & "', '" & HttpUtility.JavaScriptStringEncode(Convert.ToString(dt.Rows(i)("depid"))) & "')", _
                    "_self", _
                    dt.Rows(i)("dn"), _
                    "dir_" & dt.Rows(i)("depid"))
            Next

            Return menuList.ToString()
        End Function
    End Class
End Namespace
