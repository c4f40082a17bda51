' Caches one GSyncRow per eipgsh_targetUri in a shared Hashtable. Each target calendar is
' therefore validated once per application domain, and later rows reuse that instance, including
' its validity result and first Row.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports WELVALIA.CommonClass.Google

Namespace Google

    Public Class GSyncServiceBase
        Private Shared Ht As New Hashtable

        Public Shared Function GetGSyncService(ByVal row As DataRow) As GSyncRow
            If Ht.Contains(row("eipgsh_targetUri")) = False Then
                Dim gSyncService As New GSyncRow(row)
                Ht.Add(row("eipgsh_targetUri"), gSyncService)
            End If
            Return Ht.Item(row("eipgsh_targetUri"))
        End Function
    End Class
End Namespace
