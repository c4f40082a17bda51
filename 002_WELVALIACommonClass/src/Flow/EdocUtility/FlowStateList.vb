' Holds the flow states of one pattern for a document and routes role and user additions to them.
' The constructor loads the pattern and wraps each state in a FlowStateItem. Every item shares one
' VarsList plus the applicant and creator ids. SetOther and AddRole fill the items. StateInnerXml
' and UidInnerXml then serialize the results, which reflect those earlier calls.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Flow.Pattern
Imports WELVALIA.CommonClass.Flow.Role
Imports WELVALIA.CommonClass.Flow.EdocUtility.EdocCondiction
Imports System.Text
Namespace Flow.EdocUtility
Public Class FlowStateList
    Dim m_List As ArrayList
    Dim m_Patternid As Integer
    Dim m_ApplicantUid As Integer
    Dim m_CreateUid As Integer
    Dim m_StatePattern As StatePattern
    Dim m_VarsList As VarsList

    Public ReadOnly Property VarsList() As VarsList
        Get
            Return m_VarsList
        End Get
    End Property
    Public Sub New(ByVal patternid As Integer, ByVal applicantUid As Integer, ByVal createUid As Integer)
        m_Patternid = patternid
        m_ApplicantUid = applicantUid
        m_CreateUid = createUid
        Initialize()
    End Sub

    Private Sub Initialize()
        m_StatePattern = New StatePattern(m_Patternid)
        ' Every item receives this same VarsList object, so variables set through the VarsList
        ' property reach every item's condition checks.
        m_VarsList = New VarsList()
        m_List = New ArrayList()
        For i As Integer = 0 To m_StatePattern.Count - 1
            m_List.Add(New FlowStateItem(m_StatePattern.Item(i), m_VarsList, m_ApplicantUid, m_CreateUid))
        Next
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Return m_List.Count
        End Get
    End Property

    Default Public ReadOnly Property Items(ByVal index As Integer) As FlowStateItem
        Get
            Return m_List(index)
        End Get
    End Property
    Public ReadOnly Property StateInnerXml() As String
        Get
            ' One element per state in pattern order. The isClose and isValid values reflect the
            ' AddRole and SetOther calls made before this read.
            Dim xml As New XmlParameter("root")
            For Each item As FlowStateItem In m_List
                xml.AddParam()
                xml.AddParamValue("instord", item.StateStruct.Instord, XmlParameterElementMode.Attribute)
                xml.AddParamValue("isClose", item.CloseValue(), XmlParameterElementMode.Attribute)
                xml.AddParamValue("isValid", item.ValidValue(), XmlParameterElementMode.Attribute)
                xml.AddParamValue("extminimum", item.Extminimum, XmlParameterElementMode.Attribute)
            Next
            Return xml.InnerXml
        End Get
    End Property
    Public ReadOnly Property UidInnerXml() As String
        Get
            ' Concatenates each item's uid elements, in state order, inside one root element.
            Dim sb As New StringBuilder
            sb.Append("<root>")
            For Each item As FlowStateItem In m_List
                sb.Append(item.UidDocumentElementInnerXml)
            Next
            sb.Append("</root>")
            Return sb.ToString
        End Get
    End Property

    '其他人員均設定為加簽人員

    Public Sub SetOther(ByVal uid As Integer, ByVal stateType As StateTypes, ByVal addRole As Integer)
        If uid < 0 Then Return '新增流程製作要重新編譯時會有問題.
        ' General states are skipped here and filled only through AddRole.
        If stateType = StateTypes.General Then Return
        Dim isFlowStateRoleNameByApplicant As Boolean = CBool(Param.Current.Application("MultiAgent.FlowStateRoleNameByApplicant"))
        For i As Integer = 0 To Count - 1
            If Items(i).IsClose() Then Continue For
            If Not Items(i).IsStateType(stateType) Then Continue For
            If Items(i).IsRoleValid(addRole) Then
                ' The user is grouped under role key 0 when the setting is off or the user is the
                ' creator, otherwise under addRole; Or does not short-circuit, so both tests run.
                If Not isFlowStateRoleNameByApplicant Or m_CreateUid = uid Then
                    Items(i).AddUid(addRole, uid)
                Else
                    Items(i).AddUid(addRole, uid, addRole)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds the role's users to every open General or GeneralReplace state whose conditions accept
    ''' addRole; dn is used only where a system-role state resolves its role.
    ''' </summary>
    Public Sub AddRole(ByVal addRole As Integer, ByVal dn As String)
        For i As Integer = 0 To Count - 1
            If Items(i).IsClose Then
                EdocMultiRole.DebugInfo("[FlowStateList.addRole()] roleid:" & addRole & " instord:" & Items(i).StateStruct.Instord & " " & Items(i).StateStruct.Name & " close")
                Continue For
            End If
            If Not (Items(i).IsStateType(StateTypes.General) Or Items(i).IsStateType(StateTypes.GeneralReplace)) Then Continue For
            If Items(i).IsRoleValid(addRole) Then
                Items(i).ProcessAddRole(dn, addRole)
            End If
        Next
    End Sub
End Class
End Namespace
