Namespace Log
    ''' <summary>
    ''' 定義執行類型
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ExecType
        ''' <summary>
        ''' Numbers skip 3 and 4; keep the values as they are stored.
        ''' </summary>
        Add = 1
        [Mod] = 2
        Del = 5
        Import = 6
        Export = 7
        Query = 8
        Login = 9
        Logout = 10
        Print = 11
        Email = 12
        ' An IM sent to a signer; stored as Add, as the SMS notice logs the same event under 54014.
        EmployeeID_Write = Add
    End Enum
End Namespace
