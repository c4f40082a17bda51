Namespace CardLog
    ''' <summary>
    ''' Origin of an overtime note (humnt_origin, HumNoteOvertime.Origin).
    ''' </summary>
    Public Enum CardOrigin
        Card = 1    '表單: checked against the card swipes
        Other = 2   '導入
    End Enum
End Namespace
