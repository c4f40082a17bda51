Imports WELVALIA.CommonClassLocale.LocaleManager

Namespace Utility
    Public Class WeekName
        ''' <summary>
        ''' The enum member's English name, such as "Monday", is used as the key for the global
        ''' resource lookup.
        ''' </summary>
        Public Overloads Shared Function ToName(ByVal index As DayOfWeek) As String
            Return GetGlobalResource.GetString([Enum].GetName(GetType(DayOfWeek), index))
        End Function
        Public Overloads Shared Function ToName(ByVal dated As DateTime) As String
            Return ToName(dated.DayOfWeek)
        End Function

    End Class
End Namespace
