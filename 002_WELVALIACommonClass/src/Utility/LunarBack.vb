' Holds year, month and day as public integers and formats them unpadded: year 7, month 3, day 5
' gives "7-3-5".
Namespace Utility
Public Class LunarBack
    Public Month As Int32
    Public Day As Int32
    Public Year As Int32
    Public Sub New(ByVal Year As Int32, ByVal Month As Int32, ByVal Day As Int32)
        Me.Year = Year
        Me.Month = Month
        Me.Day = Day
    End Sub
    Public Overrides Function ToString() As String
        Return Year & "-" & Month & "-" & Day
    End Function
End Class
End Namespace
