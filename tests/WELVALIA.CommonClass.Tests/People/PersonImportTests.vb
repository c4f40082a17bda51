Imports WELVALIA.CommonClass.data_process.tranPerson

Namespace People
    ' A staff file is loaded, its nodes keyed by id and staged (the web page's part), and DbHtItems
    ' turns the codes into ids and inserts each person under the dn of the department.
    Public Class PersonImportTests
        ''' <summary>
        ''' The table that InsertTmp stages rows into; the status test reads each record's status
        ''' from it.
        ''' </summary>
        Private Const Staging As String = "WELVALIA.humanly.data_process.tranPerson_1"
        ''' <summary>
        ''' Column order of every CSV below: each data row must give these 14 fields in this order.
        ''' </summary>
        Private Const Header As String = "id,workid,name,engname,depid,postcode,rolecode,crkcode,arrdate,initialempdate,birth,tel,email,gender"

        Public Sub New()
            Host.Reset()
        End Sub

        ''' <summary>
        ''' Loads the upload, keys the records by id and stages each one, then registers the
        ''' code-to-id rows and returns the DbHtItems for admin 42.
        ''' </summary>
        Private Shared Function Import(file As tranPersonBase, upload As Stream) As DbHtItems
            Assert.True(file.Load(upload))
            Dim items As New HtItems()
            For i = 0 To file.Count - 1
                ' Records are keyed by Id, so two records with the same id (A1 in the second test)
                ' meet here; both end with IdRepeat.
                items.AddItem(file(i).Id, file(i))
            Next
            For Each id As String In items.Keys
                items(id).InsertTmp()
            Next
            ' Points DbHtItems_5 at the staged rows, with their eiptp_ column prefix, so the
            ' DbHtItems step works on what InsertTmp wrote.
            StagedRows("WELVALIA.CommonClass.data_process.tranPerson.DbHtItems_5", Staging, "eiptp_", "id", "workid", "name", "engname", "depid",
                       "postcode", "rolecode", "crkcode", "arrdate", "initialempdate", "birth", "tel", "email", "gender")
            Const p As String = "WELVALIA.CommonClass.data_process.tranPerson.DbHtItems_"
            ' Codes map to ids: D1 to its dn, R1 to 11, C1 to 21, P1 to 31; an unlisted code such
            ' as P9 has no id.
            StandIn.Rows("WELVALIA", p & "1", "depid TEXT, dn TEXT", {"D1", "ou=D1,ou=HQ,o=welvalia"})
            StandIn.Rows("WELVALIA", p & "2", "eiprc_code TEXT, eiprc_id INTEGER", {"R1", 11})
            StandIn.Rows("WELVALIA", p & "3", "eipcc_code TEXT, eipcc_id INTEGER", {"C1", 21})
            StandIn.Rows("WELVALIA", p & "4", "eippc_code TEXT, eippc_id INTEGER", {"P1", 31})
            ' The 42 ends up in each inserted person's admin column.
            Return New DbHtItems(42)
        End Function

        Private Shared Function Inserted() As DataTable
            ' Ordered by id, so row 0 is the A123… record.
            Return StandIn.Exec("WELVALIA", "SELECT * FROM [WELVALIA.CommonClass.data_process.tranPerson.DbPersonNode_1] ORDER BY id")
        End Function

        <Fact>
        Public Sub CsvPeopleAreInsertedWithTheIdsOfTheirCodes()
            Dim result = Import(New tranPersonCSV(), File(Header,
                                                          "A123456789,E001,王小明,Amy,D1,P1,R1,C1,2024-03-01,2024-03-01,1990-05-06,02-1,amy@example.com,F",
                                                          "B223456789,E002,李大華,Bob,D1,P1,R1,C1,2024-04-01,2024-04-01,1988-01-02,02-2,bob@example.com,M"))
            Dim rows = Inserted()
            Assert.Equal({"A123456789", "B223456789"}, Column(rows, "id"))
            Dim amy = rows.Rows(0)
            Assert.Equal("王小明", amy("name"))
            Assert.Equal({"31", "11", "21"}, {amy("postid").ToString(), amy("roleid").ToString(), amy("crkid").ToString()})
            Assert.Equal("ou=D1,ou=HQ,o=welvalia", amy("parentdn"))
            ' The parent dn "ou=D1,ou=HQ,o=welvalia" has two ou= parts, hence level 2.
            Assert.Equal("2", amy("sysdnlevel").ToString())
            Assert.Equal("42", amy("admin").ToString())
            Assert.Equal(New Date(2024, 3, 1), CDate(amy("arrdate")))
            Assert.Equal({"加入成功", "加入成功"}, Column(result.ResultDataTable, "process_status"))
            ' A single row for the whole import of two people.
            Assert.Equal(1, StandIn.Exec("WELVALIA", "SELECT * FROM [WELVALIA.humanly.data_process.tranPerson_4]").Rows.Count)
        End Sub

        ' The checks a record carries: a repeated id closes both records, each field in turn (first
        ' failure wins), and a code unknown to the database is inserted with an empty id.
        <Fact>
        Public Sub RecordsFailingTheChecksAreStagedWithTheirStatus()
            ' A1 appears twice, A3 has gender X, A4 has the arrival date "someday", A5 lacks name,
            ' depid and arrival date, and A6 has the unmapped post P9.
            Import(New tranPersonCSV(), File(Header,
                                             "A1,E1,甲,,D1,P1,R1,C1,2024-03-01,2024-03-01,1990-01-01,,,F",
                                             "A1,E2,乙,,D1,P1,R1,C1,2024-03-01,2024-03-01,1990-01-01,,,M",
                                             "A3,E3,丙,,D1,P1,R1,C1,2024-03-01,2024-03-01,1990-01-01,,,X",
                                             "A4,E4,丁,,D1,P1,R1,C1,someday,2024-03-01,1990-01-01,,,M",
                                             "A5,E5,,,,P1,R1,C1,,2024-03-01,1990-01-01,,,M",
                                             "A6,E6,戊,,D1,P9,R1,C1,2024-03-01,2024-03-01,1990-01-01,,,M"))
            Dim status = StandIn.Exec("WELVALIA", "SELECT workid, status FROM [" & Staging & "] ORDER BY workid")
            Assert.Equal({"E1", "E2", "E3", "E4", "E5", "E6"}, Column(status, "workid"))
            ' A5 fails on three fields but is staged as NameEmpty, because the first failed check
            ' wins; A6 passes every check and stays at Init.
            Assert.Equal(New Integer() {tranErrorCodePerson.IdRepeat, tranErrorCodePerson.IdRepeat, tranErrorCodePerson.GenderFormatError,
                                        tranErrorCodePerson.ArrdateFormatError, tranErrorCodePerson.NameEmpty, tranErrorCodePerson.Init}.Select(Function(s) s.ToString()),
                         Column(status, "status"))
            Dim rows = Inserted()
            Assert.Equal({"A6"}, Column(rows, "id"))
            ' A6 is still inserted, but with an empty postid because P9 has no id.
            Assert.Equal("", rows.Rows(0)("postid"))
        End Sub

        <Fact>
        Public Sub XmlPeopleAreImported()
            ' The same fields as the CSV header, as child tags of one person element.
            Dim person = "<person><id>C1</id><workid>E9</workid><name>陳</name><engname>Chen</engname><depid>D1</depid><postcode>P1</postcode>" &
                         "<rolecode>R1</rolecode><crkcode>C1</crkcode><arrdate>2024-05-01</arrdate><initialempdate>2024-05-01</initialempdate>" &
                         "<birth>1999-09-09</birth><tel>1</tel><email>c@example.com</email><gender>M</gender></person>"
            Import(New tranPersonXML(), File(Big5Xml & "<root>" & person & "</root>"))
            Assert.Equal({"E9"}, Column(Inserted(), "workid"))
        End Sub
    End Class
End Namespace
