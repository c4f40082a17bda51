Imports WELVALIA.CommonClass.Db

Public Class GenericDbTests
    Public Sub New()
        StandIn.Reset()
    End Sub

    ' Column values as the jobs read them: DBNull and "" give the type's default.
    <Fact>
    Public Sub CastTypeGivesDefaultsForEmptyValues()
        ' DBNull read as Int gives 0, while CSInteger parses the text "12" into the number 12.
        Assert.Equal(0, GenericDb.CastType(DBNull.Value, CastType.Int))
        Assert.Equal(12, GenericDb.CastType("12", CastType.CSInteger))
        Assert.Equal("", GenericDb.CastType(DBNull.Value, CastType.String))
        Assert.Equal("ou=hr", GenericDb.CastType("ou=hr", CastType.String))
        Assert.Equal(New Date(2026, 3, 1), GenericDb.CastType("2026-03-01", CastType.ToDateTime))
        ' For CastDateTime a DBNull gives Date.MinValue, whereas ToDateTime parses the text
        ' "2026-03-01" to that date.
        Assert.Equal(Date.MinValue, GenericDb.CastType(DBNull.Value, CastType.CastDateTime))
    End Sub

    ' A procedure on the database NewCommand names, its parameters reaching the command.
    <Fact>
    Public Sub CommandsRunOnTheNamedDatabaseWithTheirParameters()
        ' The two rows go into P_1 of the humanly database; the uid parameter of 2 picks out bob's
        ' row.
        StandIn.Rows("humanly", "P_1", "uid INTEGER, name TEXT", {1, "amy"}, {2, "bob"})
        Dim db = GenericDb.GetDbInstance()
        db.NewCommand("humanly")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[P_1]"
        db.ParametersAdd("@__uid", 2)
        Assert.Equal("bob", db.GetDataTable("").Rows(0)("name"))
        ' The same procedure name on the WELVALIA database finds no rows, which shows that
        ' NewCommand's argument chooses the database.
        db.NewCommand("WELVALIA")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[P_1]"
        Assert.Equal(0, db.GetDataTable("").Rows.Count)

        db.NewCommand("humanly")
        db.CommandType = CommandType.Text
        db.CommandText = "select count(*) from P_1 where uid > @__min"
        db.ParametersAdd("@__min", 0)
        ' count(*) comes back as a Long, so the expected value is 2L and not the Integer 2.
        Assert.Equal(2L, db.ExecuteScalar())
        db.NewCommand("humanly")
        db.CommandType = CommandType.Text
        db.CommandText = "update P_1 set name = @__name"
        db.ParametersAddNtext("@__name", "<root/>")
        ' The update has no where clause, so both seeded rows change and the affected-row count is
        ' 2.
        Assert.Equal(2, db.ExecuteNonQuery())
    End Sub

    ' ExecuteNonQuery reports a failure as 0 rows; the _Exception variant lets it reach the caller.
    <Fact>
    Public Sub FailuresOfNonQueries()
        Dim db = GenericDb.GetDbInstance()
        db.NewCommand("humanly")
        db.CommandType = CommandType.Text
        db.CommandText = "update NoSuchTable set a = 1"
        ' The 0 here cannot be told apart from an update that matched no rows.
        Assert.Equal(0, db.ExecuteNonQuery())
        Assert.ThrowsAny(Of Exception)(Sub() db.ExecuteNonQuery_Exception())
    End Sub
End Class
