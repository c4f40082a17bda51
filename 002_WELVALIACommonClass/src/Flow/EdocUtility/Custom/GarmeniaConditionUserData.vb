' Decides, for one document and one signer, whether the condition in the summary below holds by
' chaining setting checks and user checks. GarmeniaCondition reads the allowed vaid list from
' application settings once, at construction. Its default property loads the flow instance on each
' call. It then tests the document's vaid, the flow state type at the given instord, whether the
' applicant and the signer both count as master doctors, and whether they share a department.
' GarmeniaConditionUserData answers the master-doctor test for one user from two more
' pipe-separated settings.
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.Utility

Namespace Flow.EdocUtility.Custom
    ''' <summary>
    ''' 渝安單,符合條件:申請人為醫師,簽核人為醫師且同科,回簽後,提前結束簽核流程
    ''' 後簽部分一律不處理
    ''' </summary>
    Public Class GarmeniaCondition
        Private DidValue As Integer

        Public Sub New(did As Integer)
            DidValue = did
            Initialize()
        End Sub

        ''' <summary>
        ''' The checks run in order and return False at the first failure, so later user lookups are
        ''' skipped. The flow's vaid must be in the configured list and the state type at the given
        ''' instord must be 1. The applicant and the signer must both pass IsMasterDoctor, and their
        ''' Depdn values must be equal. A new FlowInstance is built on every call, so each result
        ''' reflects the current flow state. Values go to the cron log only when FlowExec.IsDebug is
        ''' "1".
        ''' </summary>
        Default Public ReadOnly Property IsInsertFlowStateCondNote(signerUid As Integer, instord As Integer) As Boolean
            Get
                Dim fi As New FlowInstance(DidValue)
                If Param.Current.Application("FlowExec.IsDebug") = "1" Then
                    Cron.CronUtility.Log(Me.GetType.FullName, "IsInsertFlowStateCondNoteVaidListValue.Contains(fi.Vars.Items(""vaid"").Val)=" & IsInsertFlowStateCondNoteVaidListValue.Contains(fi.Vars.Items("vaid").Val))
                End If
                EZFn.DeBugWrite("IsInsertFlowStateCondNoteVaidListValue.Contains(fi.Vars.Items(""vaid"").Val)=" & IsInsertFlowStateCondNoteVaidListValue.Contains(fi.Vars.Items("vaid").Val))

                If Not IsInsertFlowStateCondNoteVaidListValue.Contains(fi.Vars.Items("vaid").Val) Then
                    Return False
                End If

                If Param.Current.Application("FlowExec.IsDebug") = "1" Then
                    Cron.CronUtility.Log(Me.GetType.FullName, "fi.FlowState.CurrentInstordFlowStateTypeId=" & fi.FlowState.CurrentInstordFlowStateTypeId.ToString)
                End If
                EZFn.DeBugWrite("fi.FlowState.CurrentInstordFlowStateTypeId=" & fi.FlowState.CurrentInstordFlowStateTypeId.ToString)
                ' Only state type 1 at this instord qualifies; any other type ends the check.
                If fi.FlowState.CurrentInstordFlowStateTypeId(instord) <> 1 Then
                    Return False
                End If

                Dim ncudApplicant = New GarmeniaConditionUserData(New dayoff.ClassUserData(fi.ApplicantInfo.Uid))
                If Param.Current.Application("FlowExec.IsDebug") = "1" Then
                    Cron.CronUtility.Log(Me.GetType.FullName, "fi.FlowState.CurrentInstordFlowStateTypeId=ncudApplicant.IsMasterDoctor=" & ncudApplicant.IsMasterDoctor)
                End If
                EZFn.DeBugWrite("ncudApplicant.IsMasterDoctor=" & ncudApplicant.IsMasterDoctor)
                If Not ncudApplicant.IsMasterDoctor Then
                    Return False
                End If


                Dim ncudSigner = New GarmeniaConditionUserData(New dayoff.ClassUserData(signerUid))
                If Param.Current.Application("FlowExec.IsDebug") = "1" Then
                    Cron.CronUtility.Log(Me.GetType.FullName, "fi.FlowState.CurrentInstordFlowStateTypeId=ncudSigner.IsMasterDoctor=" & ncudSigner.IsMasterDoctor)
                End If
                EZFn.DeBugWrite("ncudSigner.IsMasterDoctor=" & ncudSigner.IsMasterDoctor)
                If Not ncudSigner.IsMasterDoctor Then
                    Return False
                End If

                EZFn.DeBugWrite("udApplicant.Depdn=" & ncudApplicant.UserData.Depdn)
                EZFn.DeBugWrite("udSigner.Depdn=" & ncudSigner.UserData.Depdn)
                If ncudApplicant.UserData.Depdn <> ncudSigner.UserData.Depdn Then
                    EZFn.DeBugWrite("udApplicant.Depdn <> udSigner.Depdn")

                    '科別不同，不做任何處理
                    Return False
                End If

                Return True
            End Get
        End Property

        ''' <summary>
        ''' Filled by Initialize from the pipe-separated setting. Entries are kept as strings, so
        ''' Contains matches them against the vaid value by Equals.
        ''' </summary>
        Private IsInsertFlowStateCondNoteVaidListValue As New ArrayList
        Protected ReadOnly Property IsInsertFlowStateCondNoteVaidList As String
            Get
                Return Param.Current.Application("GarmeniaCondition.IsInsertFlowStateCondNoteVaidList")
            End Get
        End Property
        Private Sub Initialize()
            IsInsertFlowStateCondNoteVaidListValue.Clear()
            ' For example, a setting of "3|8" yields the entries "3" and "8".
            Dim temp() As String = IsInsertFlowStateCondNoteVaidList.Split("|"c)
            If temp.Length > 0 Then
                For i = 0 To temp.Length - 1
                    IsInsertFlowStateCondNoteVaidListValue.Add(temp(i))
                Next
            End If
        End Sub
    End Class
    Public Class GarmeniaConditionUserData
        Private UserDataValue As ClassUserData
        Private PostIdListValue As New ArrayList
        Private RoleClassIdListValue As New ArrayList

        Public Sub New(cud As ClassUserData)
            UserDataValue = cud
            Initialize()
        End Sub

        ''' <summary>
        ''' Loads both id lists from settings at construction. They are not refreshed afterwards, so
        ''' a change to the settings needs a new instance.
        ''' </summary>
        Private Sub Initialize()
            PostIdListValue.Clear()
            Dim postIdTemp() As String = OverseaCheckItemPostIdList.Split("|"c)
            If postIdTemp.Length > 0 Then
                For i = 0 To postIdTemp.Length - 1
                    PostIdListValue.Add(postIdTemp(i))
                Next
            End If

            RoleClassIdListValue.Clear()
            Dim RoleClassIdListTemp() As String = OverseaCheckItemRoleClassIdList.Split("|"c)
            If RoleClassIdListTemp.Length > 0 Then
                For i = 0 To RoleClassIdListTemp.Length - 1
                    RoleClassIdListValue.Add(RoleClassIdListTemp(i))
                Next
            End If
        End Sub

        Public ReadOnly Property UserData As ClassUserData
            Get
                Return UserDataValue
            End Get
        End Property

        ''' <summary>
        ''' A user counts as a master doctor when either the post id or the role class id, converted
        ''' to text, appears in its list. For example, a post list of "5|9" with Postid 9 gives True
        ''' whatever the role class is.
        ''' </summary>
        Public ReadOnly Property IsMasterDoctor As Boolean
            Get
                If PostIdListValue.Contains(UserData.Postid.ToString) Then
                    Return True
                End If
                If RoleClassIdListValue.Contains(UserData.RoleClassid.ToString) Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Protected ReadOnly Property OverseaCheckItemPostIdList As String
            Get
                Return Param.Current.Application("MabroadAppl.OverseaCheckItemPostIdList")
            End Get
        End Property

        Protected ReadOnly Property OverseaCheckItemRoleClassIdList As String
            Get
                Return Param.Current.Application("MabroadAppl.OverseaCheckItemRoleClassIdList")
            End Get
        End Property
    End Class
End Namespace
