' Close action for leave-type flows. Action ids 2, 3 and 8 update agent data for the flow owner.
' Every other id rebuilds work records from card logs for each uid and date in the flow's note
' details.
Imports WELVALIA.CommonClass.CardLog
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.rule
Imports WELVALIA.CommonClass.hum_agent
Imports WELVALIA.CommonClass.HumNotedetail
Imports WELVALIA.CommonClass.Cron

Namespace Flow.EdocUtility.CloseAction

    Public Class CloseActionVac
        Inherits CloseActionBase

        Sub New(ByVal did As Integer)
            MyBase.New(did)
        End Sub

        Protected Overrides Sub Action()
            Select Case ActionId
                Case 2, 3, 8
                    PartialUpdateAgent(GetFlowOwner)
                Case Else
                    Dim hn As New HumNotedetail(m_Did)
                    For i As Integer = 0 To hn.Count - 1
                        Cardlog2Humwr(hn.Item(i).Uid, hn.Item(i).Dated)
                    Next
            End Select
        End Sub
    End Class
End Namespace
