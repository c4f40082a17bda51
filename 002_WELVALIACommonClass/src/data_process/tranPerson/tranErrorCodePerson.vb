' Result codes: Init is -1, Ok 0, and sixteen errors run 1 to 16.
Namespace data_process.tranPerson
    Public Enum tranErrorCodePerson
        Init = -1
        ''' <summary>
        ''' Takes 0 implicitly as the value after Init's -1.
        ''' </summary>
        Ok
        NameEmpty
        DepidEmpty
        IdEmpty
        RoleEmpty
        CrkEmpty
        PostidEmpty
        ArrdateEmpty
        GenderEmpty
        IdRepeat
        NoSuchDepid
        ArrdateFormatError
        GenderFormatError
        NoSuchCrk
        NoSuchPost
        NoSuchRole
        BirthdayFormatError
    End Enum
End Namespace
