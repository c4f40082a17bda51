Imports WELVALIA.CommonClass.data_process.tranDept

Namespace People
    ' A department file is loaded, its nodes handed on to the staging (the web page's part), and
    ' DbHtItems builds each department's dn from its parent chain and inserts it.
    Public Class DeptImportTests
        Private Const Staging As String = "WELVALIA.CommonClass.data_process.tranDept.DeptNodeBase_1"
        Private Const Insert As String = "WELVALIA.CommonClass.data_process.tranDept.DbDeptNode_1"

        Public Sub New()
            Host.Reset()
            StandIn.Settings("defaultrootdnparent", "o=welvalia", "orgid", "3")
        End Sub

        ''' <summary>The page: load the upload, key the nodes by depid, stage them, then run the import.</summary>
        Private Shared Function Import(file As tranDeptBase, upload As Stream, Optional existing As Object()() = Nothing) As DbHtItems
            Stage(file, upload, existing)
            Return New DbHtItems(42)
        End Function

        Private Shared Sub Stage(file As tranDeptBase, upload As Stream, Optional existing As Object()() = Nothing)
            Assert.True(file.Load(upload))
            Dim items As New HtItems()
            For i = 0 To file.Count - 1
                items.AddItem(file(i).Depid, file(i))
            Next
            For Each depid As String In items.Keys
                items.Items(depid).InsertTmp()
            Next
            StagedRows("WELVALIA.CommonClass.data_process.tranDept.DbHtItems_1", Staging, "eiptd_", "name", "depid", "parent", "tel", "fax", "email", "address")
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.data_process.tranDept.DbHtItems_2", "depid TEXT, dn TEXT", If(existing, {}))
        End Sub

        Private Shared Function Inserted() As DataTable
            Return StandIn.Exec("WELVALIA", "SELECT * FROM [" & Insert & "] ORDER BY sysdnlevel")
        End Function

        <Fact>
        Public Sub CsvDepartmentsGetTheirDnFromTheParentChain()
            Dim result = Import(New tranDeptCSV(), File("name,depid,parent,tel,fax,email,address",
                                                        "業務一課,C,B,02-3,02-4,c@example.com,Taipei",
                                                        "總公司,A,A,02-1,02-2,hq@example.com,Taipei",
                                                        "業務部,B,A,,,b@example.com,"))
            Dim rows = Inserted()
            Assert.Equal({"ou=A,o=welvalia", "ou=B,ou=A,o=welvalia", "ou=C,ou=B,ou=A,o=welvalia"}, Column(rows, "dn"))
            Assert.Equal({"1", "2", "3"}, Column(rows, "sysdnlevel"))
            Dim c = rows.Rows(2)
            Assert.Equal("業務一課", c("name"))
            Assert.Equal("c@example.com", c("email"))
            Assert.Equal("3", c("orgid").ToString())
            Assert.Equal("42", c("admuser").ToString())
            Assert.Equal({"加入成功", "加入成功", "加入成功"}, Column(result.ResultDataTable, "process_status"))
            ' The staging rows are cleared once the departments are in.
            Assert.Equal(1, StandIn.Exec("WELVALIA", "SELECT * FROM [WELVALIA.humanly.data_process.tranDept_3]").Rows.Count)
        End Sub

        ' The batch department transfer's import reads the same staging and builds the same chain.
        <Fact>
        Public Sub BatchTransferImportBuildsTheSameChain()
            Stage(New tranDeptCSV(), File("name,depid,parent,tel,fax,email,address", "業務部,B,A,,,,", "總公司,A,A,,,,"))
            Dim result As New data_process.BatchTranDept.DbHtItems(42)
            Assert.Equal({"ou=A,o=welvalia", "ou=B,ou=A,o=welvalia"}, Column(Inserted(), "dn"))
            Assert.Equal({"加入成功", "加入成功"}, Column(result.ResultDataTable, "process_status"))
        End Sub

        ' The batch transfer's import: a department whose parent is unknown does not stop the others.
        <Fact>
        Public Sub BatchTransferImportGoesOnPastAnUnknownParent()
            Stage(New tranDeptCSV(), File("name,depid,parent,tel,fax,email,address", "研發一課,Y,X,,,,", "總公司,A,A,,,,"))
            Dim result As New data_process.BatchTranDept.DbHtItems(42)
            Assert.Contains("ou=A,o=welvalia", Column(Inserted(), "dn"))
        End Sub

        ' A department whose parent is neither in the file nor in the database is closed as NoSuchParent
        ' with those under it; the rest of the file is imported.
        <Fact>
        Public Sub UnknownParentClosesItsBranch()
            Dim result = Import(New tranDeptCSV(), File("name,depid,parent,tel,fax,email,address",
                                                        "研發二組,Z,Y,,,,", "總公司,A,A,,,,", "研發一課,Y,X,,,,", "業務部,B,A,,,,"))
            Assert.Equal({"ou=A,o=welvalia", "ou=B,ou=A,o=welvalia"}, Column(Inserted(), "dn"))
            result.ResultDataTable.DefaultView.Sort = "eiptd_depid"
            Assert.Equal({"加入成功", "加入成功", "NoSuchParent", "NoSuchParent"}, Column(result.ResultDataTable.DefaultView.ToTable(), "process_status"))
        End Sub

        ' A repeated depid closes both records: they are staged with their error and not inserted.
        <Fact>
        Public Sub DuplicatedDepidsAreStagedButNotInserted()
            Import(New tranDeptCSV(), File("name,depid,parent,tel,fax,email,address",
                                           "總公司,A,A,,,,",
                                           "業務部,B,A,,,,",
                                           "研發部,B,A,,,,"))
            Dim dup = CInt(tranErrorCodeDept.DepidDuplicated).ToString()
            Assert.Equal({dup, dup}, Column(StandIn.Exec("WELVALIA", "SELECT status FROM [" & Staging & "] WHERE depid = 'B'"), "status"))
            Assert.Equal({"ou=A,o=welvalia"}, Column(Inserted(), "dn"))
        End Sub

        ' XML: a department under one already in department_ldap takes that dn, also one without tel,
        ' fax, email or address; a record with an empty name is closed with NameEmpty; a record
        ' without its parent element fails the load.
        <Fact>
        Public Sub XmlDepartmentsJoinExistingParents()
            Dim dept = Function(name As String, depid As String, parent As String) _
                "<dept><name>" & name & "</name><depid>" & depid & "</depid><parent>" & parent & "</parent><tel>1</tel><fax>2</fax><email>e@example.com</email><address>a</address></dept>"
            Import(New tranDeptXML(), File(Big5Xml & "<root>" & dept("倉儲課", "W", "HQ") & dept("　", "X", "HQ") &
                                           "<dept><name>門市課</name><depid>V</depid><parent>HQ</parent></dept></root>"),
                   {New Object() {"HQ", "ou=HQ,o=welvalia"}})
            Assert.Equal({"ou=V,ou=HQ,o=welvalia", "ou=W,ou=HQ,o=welvalia"}, Column(Inserted(), "dn").OrderBy(Function(d) d))
            Assert.Equal(CLng(tranErrorCodeDept.NameEmpty), StandIn.Exec("WELVALIA", "SELECT status FROM [" & Staging & "] WHERE depid = 'X'").Rows(0)(0))
            Assert.False(New tranDeptXML().Load(File("<root><dept><name>n</name><depid>Y</depid></dept></root>")))
        End Sub
    End Class
End Namespace
