Namespace Flow.EdocUtility
    Public Class EdocReturn
        Public Patternid As Integer = 0
        Public Did As Integer = 0
        ''' <summary>
        ''' A new instance starts with both ids 0 and status Init.
        ''' </summary>
        Public Status As EdocStatus = EdocStatus.Init
    End Class
End Namespace
