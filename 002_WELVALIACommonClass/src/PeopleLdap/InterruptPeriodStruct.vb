' Holds one interrupt period for a person as public fields with defaults: zero ids, type Inerrupt,
' null-date start and end, leave type Other and an empty memo. The two functions turn enum values
' into plain integers.
Imports Microsoft.VisualBasic
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.WELVALIA
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Db
Namespace PeopleLdap
Public Class InterruptPeriodStruct

    Public UidValue As Integer = 0
    Public TypeValue As InterruptTypes = InterruptTypes.Inerrupt
    Public GroupValue As Integer = 0
    Public SdateValue As DateTime = TimeCalculate.NullDateTime
    Public EdateValue As DateTime = TimeCalculate.NullDateTime
    Public LeaveWithoutPayValue As LeaveWithoutPays = LeaveWithoutPays.Other
    Public MemoValue As String = ""

    ''' <summary>
    ''' Reduce gives 1 and Merge gives 2; Inerrupt and any other value give 0, matching the enum's
    ''' own numbers.
    ''' </summary>
    Public Function GetInterruptTypeValue(ByVal it As InterruptTypes) As Integer
        Select Case it
            Case InterruptTypes.Reduce
                Return 1
            Case InterruptTypes.Merge
                Return 2
        End Select
        Return 0
    End Function
    ''' <summary>
    ''' Nursery gives 1; Other and any other value give 0.
    ''' </summary>
    Public Function GetLeaveWithoutPaysValue(ByVal lw As LeaveWithoutPays) As Integer
        Select Case lw
            Case LeaveWithoutPays.Nursery
                Return 1
        End Select
        Return 0
    End Function

    Public Enum InterruptTypes
        Inerrupt = 0
        Reduce = 1
        Merge = 2
    End Enum
    Public Enum LeaveWithoutPays
        Other = 0
        Nursery = 1
    End Enum

End Class
End Namespace
