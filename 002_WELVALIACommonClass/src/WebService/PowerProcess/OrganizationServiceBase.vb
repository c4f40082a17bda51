' Defines the overridable organization lookups. All but one have empty bodies and return Nothing
' in the base, so a subclass must supply them. DoIsRoleNonEmpty is implemented here: it builds a
' count query with GetIsRoleNonEmptySql and runs it against the BPM database whose type,
' connection string and name come from PowerProcessServiceClass.
Imports System.Web.Services
Imports System.Web.Services.WebService
Namespace WebService.PowerProcess

    Public Class OrganizationServiceBase
        Inherits CommonClass.WebService.WebServiceBase

        Public Overridable Function DoGetUserInfos(ByVal eingine_host As String, ByVal userIdCol As String()) As UserInfo()

        End Function

        Public Overridable Function DoGetUserInfo(ByVal eingine_host As String, ByVal userID As String) As UserInfo

        End Function

        Public Overridable Function DoGetUnitFromUser(ByVal eingine_host As String, ByVal userID As String) As String

        End Function

        Public Overridable Function DoGetRoleFromUnit(ByVal eingine_host As String, ByVal unitID As String) As String()


        End Function

        Public Overridable Function DoIsRoleNonEmpty(ByVal roleID As String) As Boolean
            Return Me.IsRoleNonEmpty(roleID)
        End Function


        Public Overridable Function DoGetUserFromRole(ByVal eingine_host As String, ByVal roleID As String) As String()

        End Function

        Public Overridable Function DoGetRoleInfo(ByVal eingine_host As String, ByVal roleID As String) As RoleInfo

        End Function

        Public Overridable Function DoGetUnitInfo(ByVal eingine_host As String, ByVal unitID As String) As UnitInfo

        End Function

        Private Function IsRoleNonEmpty(ByVal roleID As String) As Boolean
            ' A fresh database object is requested on every call, and nothing is cached between
            ' checks.
            Dim bpmDb = Db.GenericDb.GetDbInstance(PowerProcessServiceClass.BPMDbType, PowerProcessServiceClass.BPMDbConnectionString)
            bpmDb.NewCommand(PowerProcessServiceClass.BPMDbName)
            bpmDb.CommandText = Me.GetIsRoleNonEmptySql(roleID)
            bpmDb.CommandType = CommandType.Text

            ' The scalar count is compared with zero: 3 matching relation rows give True, while an
            ' unknown role ID counts 0 and gives False.
            If bpmDb.ExecuteScalar > 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        Protected Function GetIsRoleNonEmptySql(ByVal roleID As String) As String
            Dim sb As New System.Text.StringBuilder
            sb.Append("select count(*) ")
            sb.Append("from UserRoleRelation ")
            ' Doubling single quotes keeps the value inside the SQL literal, so ab'c becomes
            ' 'ab''c'.
            sb.Append("Where RoleID = '" & Replace(roleID, "'", "''") & "' ")

            Return sb.ToString
        End Function
    End Class


End Namespace
