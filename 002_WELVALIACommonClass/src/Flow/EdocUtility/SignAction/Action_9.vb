' Implements the GoNextInstordRatio sign step, reusing Action_1 for the actual signing. It calls
' the Action_9_1 procedure and decides from the first row's valid, isClose and nextInstord
' columns. When continuing is enabled and the same uid already has a state at the next stage, it
' signs that stage too through Action_1 and returns that result. Otherwise, a valid result may
' jump to a substitute stage, notifies the stage entered, and closes the document when isClose is
' 1.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports WELVALIA.CommonClass.Cron


Namespace Flow.EdocUtility.SignAction
Public Class Action_9
    Inherits Action_1


    ''' <summary>
    ''' Passed to the close notice so it records which kind of action ended the document.
    ''' </summary>
    Private ReadOnly Property ActionType() As ActionBase.ActionTypes
        Get
            Return ActionBase.ActionTypes.GoNextInstordRatio
        End Get
    End Property


    ''' <summary>
    ''' Returns False when the hook rejects the action or the procedure returns no row. Only the
    ''' first row is used.
    ''' </summary>
    Public Overrides Function Action(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean

        If Not IsActionValid() Then
            Return False
        End If

        Dim tb As DataTable = GetActionResult(did, uid, instord, content)

        If tb.Rows.Count = 0 Then
            Return False
        End If


        ' Both flags are read because VB's And does not short-circuit. Auto-continue applies only
        ' to a valid step that does not close the document.
        If tb.Rows(0)("valid") = 1 And tb.Rows(0)("isClose") = 0 Then

            If IsSignContinueInstord() Then

                Dim tbx As DataTable = GetInstordFlowStateUid(did, tb.Rows(0)("nextInstord"), uid)

                ' Signs the next stage as the same uid by calling Action_1's Action with instord
                ' replaced. The base's result is returned directly, so the notice and close steps
                ' below are skipped.
                If tbx.Rows.Count > 0 Then  '濾除一個關卡中相同身份連續簽核

                    instord = tb.Rows(0)("nextInstord")
                    Return MyBase.Action(did, uid, instord, content)

                End If
            End If
        End If
        ' Reached when valid is 1 but auto-continue did not apply. Any other valid value returns
        ' False.
        If tb.Rows(0)("valid") = 1 Then
            Dim gotoInstord As Integer = tb.Rows(0)("nextInstord")

            CronUtility.Log("SignAction", GetInstordFlowState(did, tb.Rows(0)("nextInstord")))
            ' Example: nextInstord 3 has no positive state and GetValidInstord returns 5. Then
            ' gotoInstord becomes 5, the document is moved to 5 and the jump is logged. If
            ' GetValidInstord returns 0, stage 3 is kept.
            If GetInstordFlowState(did, tb.Rows(0)("nextInstord")) = False And Not (GetValidInstord(did, tb.Rows(0)("nextInstord")) = 0) Then
                gotoInstord = GetValidInstord(did, tb.Rows(0)("nextInstord"))
                UpdateInstordToNext(did, gotoInstord)
                CronUtility.Log("SignAction", "did=" & did & ",原簽核關卡異常=" & tb.Rows(0)("nextInstord") & ",當前執行至=" & gotoInstord)
            End If

            ' A target of 0 or below sends no entry notice.
            If gotoInstord > 0 Then
                EnterNotice.Notice(did, gotoInstord)
            End If

            ' Closing runs after the notice. The literal 9 equals GoNextInstordRatio's value.
            If tb.Rows(0)("isClose") = 1 Then
                CloseAction.CloseActionBase.Execute(did, 9)
                CloseAction.CloseNotice.NoticeApplicantAndProgress(did, ActionType)
            End If


            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' The procedure's first row must supply the valid, isClose and nextInstord columns that Action
    ''' reads.
    ''' </summary>
    Protected Function GetActionResult(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As DataTable

        Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance()

        database.NewCommand("edoc")
        database.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.SignAction.Action_9_1]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__did", did)
        database.ParametersAdd("@__uid", uid)
        database.ParametersAdd("@__instord", instord)
        database.ParametersAdd("@__content", content)

        Return database.GetDataTable("")

    End Function

End Class

End Namespace
