' Maps four card account fields to fixed indexes 0 through 3.
Namespace CardAccount
    Public Enum Columns
        depname = 0
        name = 1
        cardid = 2
        status = 3
    End Enum
End Namespace
