' Tracks one state of a flow pattern while a document's signers are resolved. It decides whether
' the state is closed, whether it applies to a given role, and which users sign at it.
' FlowStateList creates one item per pattern state, all sharing one VarsList. AddUid and
' ProcessAddRole collect users in a UidRoleHolder keyed by role, and IsRoleValid sets a latch. The
' close, valid and minimum values and the signer XML are read after those calls.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Flow.Pattern
Imports WELVALIA.CommonClass.Flow.Role
Imports WELVALIA.CommonClass.Flow.EdocUtility.EdocCondiction

Namespace Flow.EdocUtility
'==================================================================================================================================
'==================================================================================================================================
'==================================================================================================================================
Public Class FlowStateItem
    Dim m_UidRoleHolder As UidRoleHolder
    Dim m_StateStruct As StateStruct
    ''' <summary>
    ''' Created on first use, so an item that never receives a user still reports a UidCount of 0.
    ''' </summary>
    Public ReadOnly Property UidRoleHolder() As UidRoleHolder
        Get
            If m_UidRoleHolder Is Nothing Then
                m_UidRoleHolder = New UidRoleHolder()
            End If
            Return m_UidRoleHolder
        End Get
    End Property

    Public ReadOnly Property UidDocumentElementInnerXml() As String
        Get
            Dim xml As New XmlParameter("root")
            Dim isex As Boolean
            ' One element per distinct uid across all roles: if role 5 holds uids 10 and 11 and
            ' role 7 holds 11, only two elements result, and 11 keeps whichever role comes first
            ' in the Hashtable's unspecified key order.
            For Each roleid As Integer In UidRoleHolder.Keys
                For i As Integer = 0 To UidRoleHolder.Items(roleid).Count - 1
                    isex = False
                    ' Scans every element already written, so the work grows with the square of
                    ' the number of users.
                    For j As Integer = 0 To xml.Count - 1
                        If xml(j, "uid", XmlParameterElementMode.Attribute) = UidRoleHolder.Items(roleid)(i).ToString() Then
                            isex = True
                        End If
                    Next
                    If Not isex Then
                        xml.AddParam()
                        ' ApplicantRoleId and roleid come from the role's holder; instord is the
                        ' same for every element of this item.
                        xml.AddParamValue("ApplicantRoleId", UidRoleHolder.Items(roleid).ApplicantRoleid, XmlParameterElementMode.Attribute)
                        xml.AddParamValue("instord", StateStruct.Instord, XmlParameterElementMode.Attribute)
                        xml.AddParamValue("uid", UidRoleHolder.Items(roleid)(i), XmlParameterElementMode.Attribute)
                        xml.AddParamValue("roleid", UidRoleHolder.Items(roleid).Roleid, XmlParameterElementMode.Attribute)
                    End If
                Next
            Next
            Return xml.DocumentElementInnerXml
        End Get
    End Property

    Public ReadOnly Property StateStruct() As StateStruct
        Get
            Return m_StateStruct
        End Get
    End Property
    Public Function IsStateType(ByVal stateType As StateTypes) As Boolean
        If stateType = StateStruct.StateType Then
            Return True
        Else
            Return False
        End If
    End Function
    Private ReadOnly Property CondictionHolder() As CondictionHolder
        Get
            ' Built once for this state's pattern and instord, then reused by every IsRoleValid
            ' call.
            If m_CondictionHolder Is Nothing Then
                m_CondictionHolder = New CondictionHolder(m_StateStruct.Patternid, m_StateStruct.Instord)
            End If
            Return m_CondictionHolder
        End Get
    End Property
    Dim m_CondictionHolder As CondictionHolder
    Dim m_VarsList As VarsList
    Dim m_applicantUid As Integer
    Dim m_createUid As Integer
    Public Sub New(ByVal stateStruct As StateStruct, ByVal varsList As VarsList, ByVal applicantUid As Integer, ByVal createUid As Integer)
        m_StateStruct = stateStruct
        m_VarsList = varsList
        m_applicantUid = applicantUid
        m_createUid = createUid
    End Sub
    Private Sub AddRole(ByVal roleid As Integer, ByVal applicantRoleId As Integer)
        EdocMultiRole.DebugInfo("[FlowStateItem.AddRole()] roleid:" & roleid & " instord:" & StateStruct.Instord)
        ' Each user of the role goes through AddUid under that role's key, so the creator filter
        ' there still applies.
        Dim uidList As ArrayList = RoleUtility.GetRoleUid(roleid)
        For Each uid As Integer In uidList
            AddUid(applicantRoleId, uid, roleid)
        Next
    End Sub
    Public Sub ProcessAddRole(ByVal dn As String, ByVal applicantRoleId As Integer)
        Dim roleid As Integer = 0
        ' System-role states resolve the role from their role class and the dn; other states use
        ' their fixed role id. A result of 0 means no role, and nothing is added.
        If StateStruct.IsSysRole Then
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("dn=" & dn & " StateStruct.RoleClassid=" & StateStruct.RoleClassid)
            roleid = RoleUtility.GetRoleid(StateStruct.RoleClassid, dn)
        Else
            roleid = StateStruct.Roleid
        End If
        EdocMultiRole.DebugInfo("[FlowStateItem.ProcessAddRole()] IsSysRole:" & StateStruct.IsSysRole & " roleclassid:" & StateStruct.RoleClassid & " roleid:" & roleid & " instord:" & StateStruct.Instord)
        If roleid <> 0 Then
            AddRole(roleid, applicantRoleId)
        End If
    End Sub
    Public Sub AddUid(ByVal applicantRoleId As Integer, ByVal uid As Integer, Optional ByVal uidRole As Integer = 0)
        ' Unless the state allows the creator, the user who created the document is not added as a
        ' signer. Without uidRole the user is grouped under role key 0.
        If Not m_StateStruct.IsCreateValid Then
            If m_createUid = uid Then
                EdocMultiRole.DebugInfo("[FlowStateItem.AddUid()] roleid:" & uidRole & " uid:" & uid & " create uid:" & m_createUid & "uid是送出簽核單的人所以不加入")
                Return
            End If
        End If
        UidRoleHolder.Add(applicantRoleId, uid, uidRole)
        EdocMultiRole.DebugInfo("[FlowStateItem.AddUid()] roleid:" & uidRole & " uid:" & uid)
    End Sub
    Public ReadOnly Property CloseValue() As String
        Get
            ' Returns "1" for a closed state and also for an open state that collected no signers,
            ' so a state nobody can sign counts as closed.
            If IsClose() Then
                EdocMultiRole.DebugInfo(StateStruct.Instord & " is closed")
                Return "1"
            Else
                If UidRoleHolder.UidCount = 0 Then
                    EdocMultiRole.DebugInfo(StateStruct.Instord & " no one to sign set closed")
                    Return "1"
                Else
                    Return "0"
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property IsClose() As Boolean
        Get
            ' Closed when the state is flagged closed, or when it is a General state with no role.
            If m_StateStruct.IsClose Or _
                (m_StateStruct.StateType = StateTypes.General And Not (m_StateStruct.HaveRole)) Then
                Return True
            End If
            ' A DefaultSign is created on every read. Because And does not short-circuit,
            ' HaveChangeSignerInstord runs for every state type that reaches this line. A
            ' GeneralReplace state with no changed signer for its instord counts as closed.
            Dim defaultSign As New DefaultSign(m_StateStruct.PatternId, m_applicantUid, 0)
            If m_StateStruct.StateType = StateTypes.GeneralReplace And Not defaultSign.HaveChangeSignerInstord(m_StateStruct.Instord) Then
                Return True
            End If
            Return False
        End Get
    End Property

    Private m_Scond As SCondiction
    Private ReadOnly Property Scondiction() As SCondiction
        Get
            If m_Scond Is Nothing Then
                ' One checker per item, chosen by the state's condition type and reused;
                ' IsRoleValid calls Initialize before each use.
                m_Scond = SCondiction.GetInstance(m_StateStruct.CondType)
            End If
            Return m_Scond
        End Get
    End Property
    Private m_PythonTemplate As PythonTemplate
    Private ReadOnly Property PythonTemplate() As PythonTemplate
        Get
            If m_PythonTemplate Is Nothing Then
                m_PythonTemplate = New PythonTemplate()
                ' The setup runs under a lock on the PythonTemplate type object, which is shared
                ' by all items.
                SyncLock GetType(PythonTemplate)
                    PythonTemplate.PatternId = StateStruct.PatternId
                    m_PythonTemplate.UserLogic = StateStruct.Script
                End SyncLock
            End If
            Return m_PythonTemplate
        End Get
    End Property
    Dim m_IsValid As Boolean = False
    Public Function IsRoleValid(ByVal addRole As Integer) As Boolean
        ' States with a non-zero Group always apply to any role and set the latch.
        If m_StateStruct.Group <> 0 Then
            If Not m_IsValid Then m_IsValid = True
            EdocMultiRole.DebugInfo("[FlowStateItem.IsRoleValid()] addRole:" & addRole & " instord:" & StateStruct.Instord & " " & StateStruct.Name & " group <> 0")
            Return True
        End If
        Dim valid As Boolean = False
        ' Mode 0 checks each stored condition against the variable with the same key for addRole,
        ' using the condition's operator and group. Any other mode passes every variable for
        ' addRole to the state's script and runs it.
        If m_StateStruct.Mode = 0 Then
            Scondiction.Initialize()
            For i As Integer = 0 To CondictionHolder.Count - 1
                Scondiction.AddCheck(CondictionHolder.Item(i).Op, m_VarsList.Item(CondictionHolder.Item(i).Key, addRole).Val, CondictionHolder.Item(i).Value, CondictionHolder.Item(i).Group)
            Next
            valid = Scondiction.CheckOut()
        Else
            ' The template is cached on the item, so Reset runs before the parameters for this
            ' role are added.
            PythonTemplate.Reset()
            For Each key As String In m_VarsList.NameKeys
                PythonTemplate.AddParam(key, m_VarsList.Item(key, addRole).Val)
            Next
            EdocMultiRole.DebugInfo(PythonTemplate.ToString)
            valid = PythonTemplate.Execute()
        End If
        If valid Then
            EdocMultiRole.DebugInfo("[FlowStateItem.IsRoleValid()] addRole:" & addRole & " instord:" & StateStruct.Instord & " " & StateStruct.Name & " is valid")
        Else
            EdocMultiRole.DebugInfo("[FlowStateItem.IsRoleValid()] addRole:" & addRole & " instord:" & StateStruct.Instord & " " & StateStruct.Name & " not valid")
        End If
        ' Once any call finds the state valid, m_IsValid stays True for the item's lifetime, even
        ' if later roles fail.
        If Not m_IsValid Then m_IsValid = valid
        Return valid
    End Function
    Public ReadOnly Property ValidValue() As String
        Get
            ' Reads the latch set by IsRoleValid, so it is "0" when IsRoleValid was never called.
            If m_IsValid Then
                Return "1"
            Else
                EdocMultiRole.DebugInfo(StateStruct.Instord & " " & StateStruct.Name & " not valid")
                Return "0"
            End If
        End Get
    End Property
    Public ReadOnly Property Extminimum() As Double
        Get
            ' Computed from the state's ext type, its checksum and the number of users collected
            ' so far, so it changes as users are added.
            Return EdocCondiction.ECondiction.CountMin(m_StateStruct.Exttype, m_StateStruct.ExtChecksum, UidRoleHolder.UidCount)
        End Get
    End Property
End Class
End Namespace
