Namespace CardLog
    ''' <summary>
    ''' Values of an overtime note's flag (humnt_flag, HumNoteOvertime.Flag).
    ''' </summary>
    Public Enum OvtFlag
        Pending = 0     '未有員工點選: no paid minutes
    End Enum
End Namespace
