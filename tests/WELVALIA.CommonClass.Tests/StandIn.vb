Imports System.Data.Common

''' <summary>
''' The test's part of the hosts: puts the rows a job reads into the SQL Server stand-in (through the
''' stand-in's own connection) and reads back what the job wrote.
''' </summary>
Public NotInheritable Class StandIn
    Private Shared ReadOnly Folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "standin-db")

    ''' <summary>
    ''' The users' ANSI code page, Big5 (950): the files they upload and the files the bank and the payroll
    ''' system read are in it. The library's callers run under the Big5 locale, where it is Encoding.Default.
    ''' </summary>
    Public Shared ReadOnly Big5 As Encoding = Encoding.GetEncoding(950)

    Shared Sub New()
        ' The library makes a System.Web Page here and there (Param.Current.IsDebug); the web
        ' application's part is set up first so that this keeps the program's own settings.
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(WebHost).TypeHandle)
    End Sub

    ''' <summary>Empties every database and the cached settings.</summary>
    Public Shared Sub Reset()
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        WELVALIA.CommonClass.Param.Current.InitApplicationParam()
    End Sub

    Private Shared Function Open(db As String) As DbConnection
        Dim c As DbConnection = DbProviderFactories.GetFactory("WELVALIA.SqlServerStandIn").CreateConnection()
        c.ConnectionString = "Data Source=standin-db;Initial Catalog=" & db
        c.Open()
        Return c
    End Function

    ''' <summary>Runs SQL on a database; the values are the parameters @p0, @p1, ...</summary>
    Public Shared Function Exec(db As String, sql As String, ParamArray values As Object()) As DataTable
        Using c = Open(db), cmd = c.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To values.Length - 1
                Dim p = cmd.CreateParameter()
                p.ParameterName = "@p" & i
                p.Value = If(values(i), DBNull.Value)
                cmd.Parameters.Add(p)
            Next
            Dim table As New DataTable()
            Using r = cmd.ExecuteReader()
                table.Load(r)
            End Using
            Return table
        End Using
    End Function

    ''' <summary>Creates the table a procedure stands for, "col TYPE, ...", and adds the rows.</summary>
    Public Shared Sub Rows(db As String, proc As String, columns As String, ParamArray rows As Object()())
        Exec(db, "CREATE TABLE IF NOT EXISTS [" & proc & "] (" & columns & ")")
        For Each row In rows
            Exec(db, "INSERT INTO [" & proc & "] VALUES (" & String.Join(", ", Enumerable.Range(0, row.Length).Select(Function(i) "@p" & i)) & ")", row)
        Next
    End Sub

    ''' <summary>Sets application settings (keyname.varname = value) as Param.Current reads them.</summary>
    Public Shared Sub Settings(ParamArray pairs As String())
        For i = 0 To pairs.Length - 1 Step 2
            Dim key = pairs(i), dot = key.IndexOf("."c)
            Rows("WELVALIA", "WELVALIA.CommonClass.Param.Current_1", "eipsc_keyname TEXT, eipsc_varname TEXT, eipsc_varvalue TEXT",
                 {If(dot < 0, "", key.Substring(0, dot)), key.Substring(dot + 1), pairs(i + 1)})
        Next
        WELVALIA.CommonClass.Param.Current.InitApplicationParam()
    End Sub
End Class
