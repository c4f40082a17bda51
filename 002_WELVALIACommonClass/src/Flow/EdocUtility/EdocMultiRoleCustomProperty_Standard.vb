' Default handler that adds nothing to the document and returns True; GetInstance falls back to it
' when no organization-specific type is found, and the Belnevo handler ends by calling it.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.dayoff.range
Imports System.Web.UI

Namespace Flow.EdocUtility
Public Class EdocMultiRoleCustomProperty_Standard : Inherits EdocMultiRoleCustomPropertyBase

    Public Overrides Function SetCustomProperty(ByRef edoc As EdocMultiRole, ByRef page As Page, ByVal userInfo As ClassUserData, ByVal noteDetail As NoteDetail, ByVal requestURL As String) As Boolean
        Return True
    End Function

End Class

End Namespace
