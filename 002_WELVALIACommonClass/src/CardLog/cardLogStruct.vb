' Plain data holder for one card punch. Its fields are public, default to zero or empty text, and
' signtime defaults to the moment of creation.
Namespace CardLog
    Public Class CardLogStruct
        Public fid As Integer = 0
        Public uid As Integer = 0
        Public verify As String = "0"
        Public ip As String = ""
        Public doorid As String = ""
        Public reader As String = ""
        Public dutycode As String = ""
        Public cardid As String = ""
        Public signtime As Date = Date.Now
        Public witness As Integer = 0

    End Class

End Namespace
