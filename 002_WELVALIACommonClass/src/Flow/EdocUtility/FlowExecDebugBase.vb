' Shared debug switch and logger for flow programs: IsDebug re-reads FlowExec.IsDebug on each
' access and is true only for "1", and Log tags entries with the runtime type name.
Namespace Flow.EdocUtility
Public Class FlowExecDebugBase

    Public ReadOnly Property IsDebug() As Boolean
        Get
            If Param.Current.Application("FlowExec.IsDebug") = "1" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Sub Log(ByVal info As String)
        Try
            Cron.CronUtility.Log(Me.GetType.FullName, info)
        Catch ex As Exception
            '有可能info裡面有%符號
        End Try
    End Sub
End Class
End Namespace
