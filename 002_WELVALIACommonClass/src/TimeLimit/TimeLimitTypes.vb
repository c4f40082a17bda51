' Numbers four time limit kinds from 1, so 0 matches none.
Namespace TimeLimit
    Public Enum TimeLimitTypes
        Email = 1
        SMS = 2
        AutoPass = 3
        AutoRefuse = 4
    End Enum
End Namespace
