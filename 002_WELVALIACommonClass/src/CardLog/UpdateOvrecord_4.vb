' Declares no members, so all behaviour comes from UpdateOvrecord_0.
Namespace CardLog
    Public Class UpdateOvrecord_4
        Inherits UpdateOvrecord_0
    End Class
End Namespace
