Imports System.Data
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Cron

Namespace hum_userest
''' <summary>
''' Empty holder: yields an empty root element and Nothing for both tables.
''' </summary>
Public Class UserestHolder_0
    Inherits IUserestHolder

    ''' <summary>
    ''' The applMins argument is ignored, so every call returns the same constant string.
    ''' </summary>
    Public Overrides Function GenerateHumUseRest(ByVal applMins As Integer) As String
        Return "<root></root>"
    End Function

    ''' <summary>
    ''' The uid, sdate and edate arguments are unused; callers get Nothing rather than an empty
    ''' DataTable and must check for it before reading rows.
    ''' </summary>
    Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As System.Data.DataTable
        Return Nothing
    End Function

    ''' <summary>
    ''' Like GetDataTable, this ignores every argument and returns Nothing for any range.
    ''' </summary>
    Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As System.Data.DataTable
        Return Nothing
    End Function
End Class
End Namespace
