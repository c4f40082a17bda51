' Codes: NeedProcessParent -2, Init -1, Ok 0, then six errors numbered 1 to 6.
Namespace data_process.tranDept
    Public Enum tranErrorCodeDept
        NeedProcessParent = -2
        Init = -1
        Ok = 0
        NameEmpty
        DepidEmpty
        ParentEmpty
        DepidDuplicated
        NoSuchParent
        ParentRecursive
    End Enum
End Namespace
