Namespace CardLog
    ''' <summary>
    ''' The mode column of a card swipe (CardLogRecords.CardLogRecord.Mode): overtime sign-in and
    ''' sign-out, with the values of CardlogType.
    ''' </summary>
    Public Enum CardLogMode
        Appr_On = CardlogType.Addin     '加班上班
        Appr_Off = CardlogType.Addout   '加班下班
    End Enum
End Namespace
