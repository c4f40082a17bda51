' Shared base for the export classes, giving them GetSpeicifyNumSpace to build runs of blank
' padding for fixed-width lines.
Imports Microsoft.VisualBasic
Imports System.Text
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.WELVALIA
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Db
Namespace Payment

Public Class ExportBase

    ''' <summary>
    ''' Returns num spaces; a count of zero or less returns an empty string.
    ''' </summary>
    Protected Function GetSpeicifyNumSpace(ByVal num As Integer) As String
        Dim strSpace As New StringBuilder
        For i As Integer = 1 To num
            strSpace.Append(" ")
        Next
        Return strSpace.ToString
    End Function

End Class
End Namespace
