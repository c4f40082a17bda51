' Inherits CloseAction_19 unchanged, so its close moves card-log records into leave records for
' every detail day that has already arrived.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.CardLog.CardLogUtility
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.Flow.EdocUtility.CloseAction
Imports WELVALIA.CommonClass.EDoc.fmUtility
Imports System.Web

Namespace Flow.EdocUtility.CloseAction
    Public Class CloseAction_21
        Inherits CloseAction_19

#Region " Constructor "

        Public Sub New(ByVal did As Integer)
            MyBase.New(did)
        End Sub

#End Region
    End Class
End Namespace
