Imports Mono.Data.Sqlite

' Stand-in for SQL Server (not available here): an ADO.NET provider whose store is SQLite, one
' database file per database name in the folder the connection string names. A program or test
' registers it in its config (system.data/DbProviderFactories) under the invariant
' "WELVALIA.SqlServerStandIn", and the app setting "mssql.provider" names that invariant.
' Its rules, and nothing more:
' - A stored-procedure command [name] stands for the table of that name in the current database.
'   A query returns the rows whose columns equal each parameter that names a column (the parameter
'   name without "@" and leading underscores); a missing table gives no rows. ExecuteNonQuery adds
'   one row holding the parameters (making the table or its columns when missing) and returns 1.
' - A text command runs as SQL after rewriting the T-SQL that SQLite lacks (see TSql.Translate);
'   execute(@x) runs the text that @x holds. Creating a procedure makes its (empty) table, without
'   running the body; dropping one drops its table if there is one.
Public NotInheritable Class StandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New StandInFactory()

    Public Overrides Function CreateConnection() As DbConnection
        Return New StandInConnection()
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New StandInCommand()
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return New SqliteParameter()
    End Function
End Class
