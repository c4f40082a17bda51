Imports Mono.Data.Sqlite

''' <summary>
''' The T-SQL that the repository's statements use and SQLite lacks: getdate(), isnull(...),
''' dateadd/datediff(part, ...), TOP n, scope_identity(), db..table and db.dbo.table across
''' databases, dbo.table, text joined with + beside a string literal ('%' + @name + '%'), INSERT
''' without INTO, the scope of a bare column on the left of a JOIN's ON clause, ORDER BY a column
''' name of a UNION. A procedure's CREATE or DROP (the one after "if exists (...)") makes or drops
''' the table that stands for it.
''' </summary>
Public NotInheritable Class TSql
    Private Const Stamp As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private Shared registered As Boolean

    Public Shared Sub Register()
        If registered Then Return
        registered = True
        SqliteFunction.RegisterFunction(GetType(GetDateFunction))
        SqliteFunction.RegisterFunction(GetType(DateAddFunction))
        SqliteFunction.RegisterFunction(GetType(DateDiffFunction))
    End Sub

    Public Shared Function Translate(sql As String, connection As StandInConnection) As String
        ' A procedure [X] is the table [X]: dropping it drops the table if there is one, creating it
        ' makes the table empty; the body is not run.
        Dim proc As Match = Regex.Match(sql, "^\s*(?:if\s+exists\s*\(.*\)\s*)?(create|drop)\s+proc(?:edure)?\s+(?:\[?dbo\]?\.)?(?:\[([^\]]+)\]|([^\s(]+))",
                                        RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If proc.Success Then
            Dim table As String = "[" & proc.Groups(2).Value & proc.Groups(3).Value & "]"
            Return If(proc.Groups(1).Value.ToLowerInvariant() = "drop", "DROP TABLE IF EXISTS " & table, "CREATE TABLE " & table & " (_row INTEGER PRIMARY KEY AUTOINCREMENT)")
        End If
        ' Each string literal is taken whole, so a + inside one is left alone.
        Dim s As String = Regex.Replace(sql, "('(?:[^']|'')*')(\s*\+)?|\+(?=\s*')",
                                        Function(m) If(m.Groups(1).Success, m.Groups(1).Value & If(m.Groups(2).Success, " ||", ""), "||"))
        s = Regex.Replace(s, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "\binsert\s+(?!into\b)", "insert into ", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "\bscope_identity\s*\(\s*\)", "last_insert_rowid()", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "\b(dateadd|datediff)\s*\(\s*(\w+)\s*,", "$1('$2',", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "\[?\b(\w+)\]?\.(?:\[?dbo\]?)?\.\[?(\w+)\]?",
                          Function(m) connection.SchemaOf(m.Groups(1).Value) & ".[" & m.Groups(2).Value & "]")
        s = Regex.Replace(s, "(?<![\w.\]])\[?dbo\]?\.", "", RegexOptions.IgnoreCase)
        ' SQL Server looks up a bare column of an ON clause among the tables joined so far, SQLite among
        ' the whole FROM clause: a bare column of the aliased table just joined gets that alias.
        s = Regex.Replace(s, "\bjoin\s+(?:(main|\[\w+\])\.)?\[?(\w+)\]?\s+(?!on\b)(\w+)\s+on\s+(\w+)(?=\s*=)",
            Function(m) If(HasColumn(connection, If(m.Groups(1).Success, m.Groups(1).Value, "main"), m.Groups(2).Value, m.Groups(4).Value),
                           m.Value.Substring(0, m.Groups(4).Index - m.Index) & m.Groups(3).Value & "." & m.Groups(4).Value, m.Value), RegexOptions.IgnoreCase)
        ' The ORDER BY of a UNION names the columns of its result.
        Dim union = Regex.Match(s, "^(.*\bunion\b.*?)\border\s+by\s+([\w\s,]+)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If union.Success Then s = "select * from (" & union.Groups(1).Value & ") order by " & union.Groups(2).Value
        Dim top = Regex.Match(s, "\bselect\s+(distinct\s+)?top\s+(\d+)\s+", RegexOptions.IgnoreCase)
        If top.Success Then
            s = s.Remove(top.Index, top.Length).Insert(top.Index, "select " & top.Groups(1).Value).TrimEnd().TrimEnd(";"c) & " limit " & top.Groups(2).Value
        End If
        Return s
    End Function

    Private Shared Function HasColumn(connection As StandInConnection, schema As String, table As String, column As String) As Boolean
        Using c As New SqliteCommand("PRAGMA " & schema & ".table_info([" & table & "])", connection.Inner), r = c.ExecuteReader()
            While r.Read()
                If String.Equals(CStr(r("name")), column, StringComparison.OrdinalIgnoreCase) Then Return True
            End While
        End Using
        Return False
    End Function

    Friend Shared Function ToDate(value As Object) As Date
        If TypeOf value Is Date Then Return CDate(value)
        Return Date.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Shared Function Text(value As Date) As String
        Return value.ToString(Stamp, Globalization.CultureInfo.InvariantCulture)
    End Function

    <SqliteFunction(Name:="getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Private Class GetDateFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return Text(Date.Now)
        End Function
    End Class

    <SqliteFunction(Name:="dateadd", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Private Class DateAddFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim d As Date = ToDate(args(2)), n As Integer = CInt(args(1))
            Select Case CStr(args(0)).ToLowerInvariant()
                Case "year", "yy", "yyyy" : d = d.AddYears(n)
                Case "month", "mm", "m" : d = d.AddMonths(n)
                Case "week", "wk", "ww" : d = d.AddDays(7 * n)
                Case "hour", "hh" : d = d.AddHours(n)
                Case "minute", "mi", "n" : d = d.AddMinutes(n)
                Case "second", "ss", "s" : d = d.AddSeconds(n)
                Case Else : d = d.AddDays(n)
            End Select
            Return Text(d)
        End Function
    End Class

    ''' <summary>Counts the boundaries of the part crossed from the first date to the second, as T-SQL does.</summary>
    <SqliteFunction(Name:="datediff", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Private Class DateDiffFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim a As Date = ToDate(args(1)), b As Date = ToDate(args(2))
            Select Case CStr(args(0)).ToLowerInvariant()
                Case "year", "yy", "yyyy" : Return b.Year - a.Year
                Case "month", "mm", "m" : Return (b.Year - a.Year) * 12 + b.Month - a.Month
                Case "hour", "hh" : Return CLng((Trunc(b, TimeSpan.TicksPerHour) - Trunc(a, TimeSpan.TicksPerHour)).TotalHours)
                Case "minute", "mi", "n" : Return CLng((Trunc(b, TimeSpan.TicksPerMinute) - Trunc(a, TimeSpan.TicksPerMinute)).TotalMinutes)
                Case "second", "ss", "s" : Return CLng((Trunc(b, TimeSpan.TicksPerSecond) - Trunc(a, TimeSpan.TicksPerSecond)).TotalSeconds)
                Case Else : Return CLng((b.Date - a.Date).TotalDays)
            End Select
        End Function
    End Class

    Private Shared Function Trunc(d As Date, ticks As Long) As Date
        Return New Date(d.Ticks - d.Ticks Mod ticks)
    End Function
End Class
