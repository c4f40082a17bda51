' Three public string fields, each starting empty rather than Nothing.
Namespace Flow.flow_editor
Public Class ExeUrlStruct
    Public Text As String = ""
    Public Url As String = ""
    Public GetValue As String = ""
End Class
End Namespace
