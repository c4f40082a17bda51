Namespace People
    ''' <summary>The hosts' part for the people jobs: the settings, the uploaded files, the staging procedures.</summary>
    Friend Module Host
        ''' <summary>
        ''' Empty databases and the settings every job here meets: the debug-user list off (otherwise each
        ''' debug check opens a web page to read the session).
        ''' </summary>
        Sub Reset()
            StandIn.Reset()
            StandIn.Settings("WELVALIA.DebugUidList", "-1")
        End Sub

        ''' <summary>An uploaded file of the given lines, in Big5 as the users save it.</summary>
        Function File(ParamArray lines As String()) As Stream
            Return New MemoryStream(StandIn.Big5.GetBytes(String.Join(vbCrLf, lines) & vbCrLf))
        End Function

        ''' <summary>An XML upload's declaration: saved in Big5, it names its encoding (XML without one is read as UTF-8).</summary>
        Public Const Big5Xml As String = "<?xml version=""1.0"" encoding=""Big5""?>"

        ''' <summary>The values of one column, as text.</summary>
        Function Column(table As DataTable, name As String) As String()
            Return table.Rows.Cast(Of DataRow)().Select(Function(r) r(name).ToString()).ToArray()
        End Function

        ''' <summary>
        ''' The procedure that hands the staged rows on (proc) as the database has it: a view over the staging
        ''' procedure's table, the rows without an error status, columns given "prefix" + name.
        ''' </summary>
        Sub StagedRows(proc As String, staging As String, prefix As String, ParamArray columns As String())
            StandIn.Exec("WELVALIA", "CREATE VIEW [" & proc & "] AS SELECT " &
                         String.Join(", ", columns.Select(Function(c) "[" & c & "] AS " & prefix & c)) &
                         " FROM [" & staging & "] WHERE status <= 0")
        End Sub
    End Module
End Namespace
