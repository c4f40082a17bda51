' Holds two minute counts for same-day overtime, both starting at zero.
Imports System.Web

Namespace dayoff.Overtime

    Public Class ApplySameDayMinsStruct
        Public ApplyMins As Integer = 0 '加班時數(單算加班)
        Public ChargeMins As Integer = 0 '轉補休時數(單算補休)

    End Class
End Namespace
