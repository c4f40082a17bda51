Imports Mono.Data.Sqlite

''' <summary>A command of the stand-in: see StandInFactory for its rules.</summary>
Public Class StandInCommand
    Inherits DbCommand

    ' Holds the parameters; each execution runs a fresh SQLite command built from them.
    Private ReadOnly holder As New SqliteCommand()
    Private m_Connection As StandInConnection

    Public Overrides Property CommandText As String = ""
    Public Overrides Property CommandTimeout As Integer = 30
    Public Overrides Property CommandType As CommandType = CommandType.Text
    Public Overrides Property UpdatedRowSource As UpdateRowSource
    Public Overrides Property DesignTimeVisible As Boolean
    Protected Overrides Property DbTransaction As DbTransaction

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return m_Connection
        End Get
        Set(value As DbConnection)
            m_Connection = CType(value, StandInConnection)
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return holder.Parameters
        End Get
    End Property

    ''' <summary>
    ''' Cancel and Prepare do nothing here, while SqlCommand.Cancel tries to stop a running command
    ''' and SqlCommand.Prepare makes a prepared statement on the server.
    ''' </summary>
    Public Overrides Sub Cancel()
    End Sub

    Public Overrides Sub Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        ' Parameters are SqliteParameter objects, not SqlParameter, so code that casts them to
        ' SqlParameter fails here.
        Return New SqliteParameter()
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Return Build(False).ExecuteReader(behavior)
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return Build(False).ExecuteScalar()
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Dim n As Integer = Build(True).ExecuteNonQuery()
        ' A stored-procedure ExecuteNonQuery returns 1 whatever SQLite reports, while SqlCommand's
        ' count comes from the rows the procedure's statements affect.
        Return If(CommandType = CommandType.StoredProcedure, 1, n)
    End Function

    ''' <summary>The SQLite command that carries out this command.</summary>
    Private Function Build(write As Boolean) As SqliteCommand
        Dim c As New SqliteCommand() With {.Connection = m_Connection.Inner, .CommandTimeout = CommandTimeout}
        If CommandType <> CommandType.StoredProcedure Then
            ' execute(@x) runs the text that @x holds.
            Dim execute As Match = Regex.Match(CommandText, "^\s*exec(?:ute)?\s*\(\s*(@\w+)\s*\)\s*$", RegexOptions.IgnoreCase)
            c.CommandText = TSql.Translate(If(execute.Success, CStr(holder.Parameters(execute.Groups(1).Value).Value), CommandText), m_Connection)
            For Each p As SqliteParameter In holder.Parameters
                c.Parameters.Add(Copy(p, p.ParameterName))
            Next
            Return c
        End If
        Dim table As String = "[" & CommandText.Trim().Trim("["c, "]"c) & "]"
        Dim columns As List(Of String) = ColumnsOf(table)
        If write Then
            If columns.Count = 0 Then
                Run("CREATE TABLE IF NOT EXISTS " & table & " (_row INTEGER PRIMARY KEY AUTOINCREMENT)")
            End If
            Dim names As New List(Of String)
            For Each p As SqliteParameter In holder.Parameters
                Dim column As String = ColumnName(p.ParameterName)
                If Not columns.Contains(column, StringComparer.OrdinalIgnoreCase) Then
                    Run("ALTER TABLE " & table & " ADD COLUMN [" & column & "]")
                    columns.Add(column)
                End If
                names.Add(column)
                c.Parameters.Add(Copy(p, "@p" & names.Count))
            Next
            If names.Count = 0 Then
                c.CommandText = "INSERT INTO " & table & " DEFAULT VALUES"
            Else
                c.CommandText = "INSERT INTO " & table & " (" & String.Join(", ", names.Select(Function(n) "[" & n & "]")) &
                    ") VALUES (" & String.Join(", ", Enumerable.Range(1, names.Count).Select(Function(i) "@p" & i)) & ")"
            End If
            Return c
        End If
        If columns.Count = 0 Then
            c.CommandText = "SELECT NULL AS [none] WHERE 0"
            Return c
        End If
        Dim where As New List(Of String)
        For Each p As SqliteParameter In holder.Parameters
            Dim column As String = ColumnName(p.ParameterName)
            If columns.Contains(column, StringComparer.OrdinalIgnoreCase) Then
                where.Add("[" & column & "] IS @p" & (where.Count + 1))
                c.Parameters.Add(Copy(p, "@p" & where.Count))
            End If
        Next
        c.CommandText = "SELECT * FROM " & table & If(where.Count = 0, "", " WHERE " & String.Join(" AND ", where))
        Return c
    End Function

    ''' <summary>"@__uid" names the column "uid".</summary>
    Private Shared Function ColumnName(parameter As String) As String
        Return parameter.TrimStart("@"c, ":"c).TrimStart("_"c)
    End Function

    Private Shared Function Copy(p As SqliteParameter, name As String) As SqliteParameter
        Return New SqliteParameter(name, p.DbType) With {.Value = p.Value}
    End Function

    Private Function ColumnsOf(table As String) As List(Of String)
        Dim result As New List(Of String)
        Using c As New SqliteCommand("PRAGMA table_info(" & table & ")", m_Connection.Inner)
            Using r = c.ExecuteReader()
                While r.Read()
                    result.Add(CStr(r("name")))
                End While
            End Using
        End Using
        result.Remove("_row")
        Return result
    End Function

    Private Sub Run(sql As String)
        Using c As New SqliteCommand(sql, m_Connection.Inner)
            c.ExecuteNonQuery()
        End Using
    End Sub
End Class
