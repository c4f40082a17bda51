Namespace Exports
    ''' <summary>The hosts of the exports: settings, the web page's request, a folder for written files.</summary>
    Friend Module ExportsHost
        ''' <summary>
        ''' Empty databases, with the settings every job reads through Param.Current.IsDebug ("-1" keeps it
        ''' from making a Page to find the debug uids) and the given ones (key, value, ...).
        ''' </summary>
        Sub Host(ParamArray settings As String())
            StandIn.Reset()
            StandIn.Settings({"WELVALIA.debug", "0", "WELVALIA.DebugUidList", "-1"}.Concat(settings).ToArray())
        End Sub

        ''' <summary>An empty folder for the files a job writes, ending with a separator.</summary>
        Function OutputFolder(name As String) As String
            Dim folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "exports-out", name)
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
            Directory.CreateDirectory(folder)
            Return folder & Path.DirectorySeparatorChar
        End Function

        ''' <summary>
        ''' The web page's part of an export: a request whose response the export writes and ends; gives
        ''' what the response wrote, its Content-Type with the charset it is sent in, and its Content-Disposition.
        ''' </summary>
        Function Download(export As Action) As (Text As String, Type As String, File As String)
            Using w As New WebHost("http://localhost/export.aspx", "login_uid", 1)
                export()
                Dim response = w.Context.Response
                response.Flush()
                Return (w.Output.ToString(), response.ContentType & "; charset=" & response.Charset, response.Headers("Content-Disposition"))
            End Using
        End Function

        ''' <summary>Text right- or left-aligned in a width of Big5 bytes, as the payroll system counts the export files' widths.</summary>
        Function Pad(text As String, width As Integer, Optional right As Boolean = True) As String
            Dim spaces = Space(width - StandIn.Big5.GetByteCount(text))
            Return If(right, spaces & text, text & spaces)
        End Function

        ''' <summary>The lines of a text, split at the line ends the job writes.</summary>
        Function Lines(text As String) As String()
            Return text.Split({vbCrLf}, StringSplitOptions.None)
        End Function
    End Module
End Namespace
