' Result codes: Init is -1, Ok 0, then seven errors numbered 1 to 7.
Namespace data_process.TranHumNote
    Public Enum TranHumNoteErrorCodes
        Init = -1
        Ok = 0
        EmptyUid
        EmptyVacation
        SdateError
        EdateError
        DaysError
        NoUid
        NoVacation
    End Enum
End Namespace
