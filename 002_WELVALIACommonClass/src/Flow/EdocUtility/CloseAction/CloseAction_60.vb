' Inherits CloseActionVac without changing anything, so closing this document type follows the
' base vacation close step for step.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.CardLog.CardLogUtility
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.Flow.EdocUtility.CloseAction
Imports WELVALIA.CommonClass.EDoc.fmUtility

Namespace Flow.EdocUtility.CloseAction
    '60 =休假展期單 
    ''' <summary>
    ''' 休假展期
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CloseAction_60
        Inherits CloseActionVac

#Region " Constructor "

        ''' <summary>
        ''' The constructor only forwards the id to CloseActionVac; this class keeps no state of its
        ''' own.
        ''' </summary>
        Public Sub New(ByVal did As Integer)
            MyBase.New(did)
        End Sub

#End Region

#Region " Public "

#End Region

#Region " Private "
#End Region

    End Class
End Namespace
