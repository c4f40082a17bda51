Namespace Utility.Mail
    Public Module MailFile
        ''' <summary>
        ''' The file's content as a stream for a mail attachment. The file is read whole, so it is
        ''' not kept open (or locked) while the mail waits to be sent.
        ''' </summary>
        Public Function GetFile(ByVal path As String) As IO.Stream
            Return New IO.MemoryStream(IO.File.ReadAllBytes(path))
        End Function
    End Module
End Namespace
