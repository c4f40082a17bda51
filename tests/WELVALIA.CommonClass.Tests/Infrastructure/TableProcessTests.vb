Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Tests.Portal

Namespace Infrastructure
    ' Statements built from a table's columns, the stored-procedure registry, and
    ' external programs.
    Public Class TableProcessTests
        Public Sub New()
            StandIn.Reset()
            StandIn.Exec("humanly", "create table people (id INT, name NVARCHAR(20), salary DECIMAL(10,2), joined DATETIME)")
            StandIn.Exec("humanly", "insert into people values (1, 'amy', 52000, '2020-01-02'), (2, 'bob', 48000, '2021-03-04')")
        End Sub

        Private Shared Function People() As String()
            Return StandIn.Exec("humanly", "select id || ':' || name || ':' || salary as x from people order by id").Rows.Cast(Of DataRow).
                Select(Function(r) CStr(r("x"))).ToArray()
        End Function

        ' Select, update, delete and insert on a table from a Hashtable of column values; only
        ' the named columns the table has become parameters.
        <Fact>
        Public Sub TableStatementsFromColumnValues()
            Dim t As New DataTableUtility("humanly", "people")
            Dim hs As New Hashtable From {{"id", 2}, {"name", "bob"}, {"nosuch", "x"}}
            Assert.Equal("bob", t.DoSelect(hs, "id", "name", "nosuch").Rows.Cast(Of DataRow).Single()("name"))
            Assert.Equal("SELECT * FROM people WHERE 1=1 AND id = @__p0 AND name = @__p1 ", t.GetQueryString)
            t.SetUpdateField(New Hashtable From {{"salary", "50000.5"}, {"joined", "2024-01-01"}}, "salary")
            t.DoUpdate(hs, "id")
            Assert.Equal("UPDATE people SET salary = @__p0 WHERE 1=1 AND id = @__p1 ", t.GetQueryString)
            t.DoInsert(New Hashtable From {{"id", 3}, {"name", "王小美"}, {"salary", 61000}, {"nosuch", 1}})
            Assert.Equal({"1:amy:52000", "2:bob:50000.5", "3:王小美:61000"}, People())
            t.DoDelete(New Hashtable From {{"id", 1}}, "id")
            Assert.Equal({"2:bob:50000.5", "3:王小美:61000"}, People())
            t.DoDelete(New Hashtable(), "nosuch")
            Assert.Empty(People())
        End Sub

        ' A date column is inserted and filtered on like the number and text ones.
        <Fact>
        Public Sub TableStatementsOnADateColumn()
            Dim t As New DataTableUtility("humanly", "people")
            t.DoInsert(New Hashtable From {{"id", 3}, {"name", "carl"}, {"joined", "2024-05-03"}})
            Assert.Equal("carl", t.DoSelect(New Hashtable From {{"joined", "2024-05-03"}}, "joined").Rows.Cast(Of DataRow).Single()("name"))
        End Sub

        ' With a settings name the statements go to that connection string instead of "mssql".
        <Fact>
        Public Sub TableStatementsOnANamedConnection()
            Using New AppSetting("hr.db", "Data Source=standin-hr;Initial Catalog=humanly")
                Dim t As New DataTableUtility("humanly", "people", "hr.db")
                Assert.ThrowsAny(Of Exception)(Function() t.DoSelect(New Hashtable()))
            End Using
            IO.Directory.Delete(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "standin-hr"), True)
        End Sub

        ' The stored-procedure registry: an entry deleted by id through its procedure, or by
        ' class name and serial.
        <Fact>
        Public Sub StoredProcedureRegistry()
            Assert.Equal(1, EZFn.DeleteProcedure(12))
            Assert.Equal(12L, StandIn.Exec("StoredProManager", "select id from [WELVALIA.StoredProManager.StoreProEdit_4]").Rows(0)(0))
            StandIn.Exec("StoredProManager", "create table StoredProcedure (class_name TEXT, serial INTEGER)")
            StandIn.Exec("StoredProManager", "insert into StoredProcedure values ('Log.LogWriter', 1), ('Log.LogWriter', 2), ('Login.AuthorizeBase', 1)")
            EZFn.DeleteProcedure("Log.LogWriter", 1)
            Assert.Equal(2L, StandIn.Exec("StoredProManager", "select count(*) from StoredProcedure").Rows(0)(0))
            Assert.Equal(0L, StandIn.Exec("StoredProManager", "select count(*) from StoredProcedure where class_name = 'Log.LogWriter' and serial = 1").Rows(0)(0))
        End Sub

        ' SQL run from its text; a procedure created (again, over the first) and dropped, which on
        ' the stand-in leaves and removes its table.
        <Fact>
        Public Sub ProceduresAndSqlFromText()
            EZFn.EvalSqlString("humanly", "update dbo.people set salary = isnull(salary, 0) + 1000 where id = 1")
            Assert.Equal({"1:amy:53000", "2:bob:48000"}, People())
            Dim tables = Function() StandIn.Exec("humanly", "select count(*) from sqlite_master where name = 'WELVALIA.Log.LogWriter_1'").Rows(0)(0)
            EZFn.CreateProcedure("humanly", "[WELVALIA.Log.LogWriter_1]", " @id int as delete from people where id = @id")
            EZFn.CreateProcedure("humanly", "[WELVALIA.Log.LogWriter_1]", " @id int as delete from people where id = @id")
            Assert.Equal(1L, tables())
            Assert.Equal(2, People().Length)
            EZFn.DropProcedure("humanly", "[WELVALIA.Log.LogWriter_1]")
            Assert.Equal(0L, tables())
        End Sub

        ' A program started without a window, its standard output read to the end.
        <Fact>
        Public Sub ExternalProgram()
            Dim p As New ProcessWrap("sh", "-c ""echo out; echo err 1>&2""")
            Assert.True(p.Start())
            Assert.Equal("out" & vbLf, p.ResultString())
            Assert.True(p.StartInfo.RedirectStandardInput)
            Dim q As New ProcessWrap() With {.FileName = "printf", .Arguments = "%s-%s a b"}
            q.Start()
            Assert.Equal("a-b", q.ResultString())
        End Sub
    End Class
End Namespace
