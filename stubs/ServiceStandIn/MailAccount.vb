' Stand-in for the mail-account service that Registration.dll's CheckMailYM calls (IAddUpdateLeaved):
' it marks a person's mailbox as working ("A") or left ("Y").
' Data file DIR/ym.tsv:
'   mailbox<TAB>userID<TAB>state      a mailbox and its state (A or Y); the service adds a row for each
'                                     change, and the last row of a user holds the state
Public Class MailAccount
    ''' <summary>IAddUpdateLeaved(strUserID, strLeaved): "530_成功" once stored; "520_更新失敗" for an unknown user or state.</summary>
    Public Shared Function Operation(dataDir As String, c As Soap.Call) As Object
        If c.Operation <> "IAddUpdateLeaved" Then Throw New ArgumentException("no operation " & c.Operation)
        Dim user = c.Arg("strUserID"), state = c.Arg("strLeaved")
        If Not {"A", "Y"}.Contains(state) OrElse Not Server.Rows(dataDir, "ym.tsv", "mailbox").Any(Function(r) r(1) = user) Then Return "520_更新失敗"
        SyncLock GetType(MailAccount)
            File.AppendAllText(Path.Combine(dataDir, "ym.tsv"), "mailbox" & vbTab & user & vbTab & state & vbLf, Encoding.UTF8)
        End SyncLock
        Return "530_成功"
    End Function
End Class
