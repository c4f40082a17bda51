Namespace dayoff.main_vacation

    '陪產假
    Public Class Vacation_94 : Inherits Vacation_13

    End Class

End Namespace
