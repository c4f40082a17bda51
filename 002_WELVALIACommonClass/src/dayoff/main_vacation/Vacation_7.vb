' Reuses Vacation_0's calculation unchanged, adding no members of its own.
Namespace dayoff.main_vacation

    Public Class Vacation_7 : Inherits Vacation_0

    End Class

End Namespace
