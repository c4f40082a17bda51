Namespace Sys
    ''' <summary>
    ''' Special class ids of a class set (HumClasssetStruct.Classid).
    ''' </summary>
    Public Enum ClassValue
        Rest = 0    '排休
    End Enum
End Namespace
