' Picks the custom-property handler for the organization named in application settings and reuses
' one instance of it. GetInstance appends that name to EdocMultiRoleCustomProperty_, falls back to
' the _Standard type when the lookup throws, and caches the created object in a shared Hashtable
' keyed by organization.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.dayoff.range
Imports System.Web.UI

Namespace Flow.EdocUtility
Public MustInherit Class EdocMultiRoleCustomPropertyBase

    Private Shared Orgaznize As String
    Private Shared Ht As Hashtable
    Shared Sub New()
        Orgaznize = Param.Current.Application("DayoffBasePage.EdocMultiRoleCustomPropertyOrganize")
        Ht = New Hashtable
    End Sub

    Public Shared Function GetInstance() As EdocMultiRoleCustomPropertyBase
        ' The lock stops two first callers from both creating an instance and colliding on
        ' Hashtable.Add.
        SyncLock Ht
        If Not Ht.Contains(Orgaznize) Then
            Dim tp As Type
            Try
                tp = Type.GetType("WELVALIA.CommonClass.Flow.EdocUtility.EdocMultiRoleCustomProperty_" + Orgaznize, True)
            Catch ex As Exception
                tp = Type.GetType("WELVALIA.CommonClass.Flow.EdocUtility.EdocMultiRoleCustomProperty_Standard", True)
            End Try
            Dim ins As Object = Activator.CreateInstance(tp)
            Ht.Add(Orgaznize, ins)
        End If
        End SyncLock
        Return DirectCast(Ht.Item(Orgaznize), EdocMultiRoleCustomPropertyBase)
    End Function

    Public MustOverride Function SetCustomProperty(ByRef edoc As EdocMultiRole, ByRef page As Page, ByVal userInfo As ClassUserData, ByVal noteDetail As NoteDetail, ByVal requestURL As String) As Boolean

End Class
End Namespace
