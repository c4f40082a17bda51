Namespace Overtime
    ''' <summary>
    ''' Grant type of an overtime note (humnt_flag, HumNoteOvertime.Flag).
    ''' </summary>
    Public Enum OvertimeType
        A = 0   '未有員工點選: never paid
    End Enum
End Namespace
