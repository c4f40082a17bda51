' On close, looks up the card-log entry for the document and converts that user's card records for
' the day of its sign time with Cardlog2Humwr.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.CardLog.CardLogUtility
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.Flow.EdocUtility.CloseAction
Imports WELVALIA.CommonClass.EDoc.fmUtility
Namespace Flow.EdocUtility.CloseAction

    Public Class CloseAction_3
        Inherits CloseActionBase

        Private m_Uid As Integer
        Private m_Dated As Date
#Region " Constructor "

        Public Sub New(ByVal did As Integer)
            MyBase.New(did)
        End Sub

#End Region

#Region " Public "

        Protected Overrides Sub Action()
            ' QueryData must run first, because it sets m_Uid and m_Dated, which are otherwise 0
            ' and the default date.
            QueryData()

            Cardlog2Humwr(m_Uid, m_Dated)
        End Sub

#End Region

#Region " Private "

        ''' <summary>
        ''' Reads the first row of CloseAction_3_1 on the "dcard" connection. If there is no row, it
        ''' throws and stops the close action before any conversion.
        ''' </summary>
        Private Sub QueryData()
            Dim gdb As GenericDb = GenericDb.GetDbInstance()
            gdb.NewCommand("dcard")
            gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseAction_3_1]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__did", m_Did)
            Dim dt As DataTable = gdb.GetDataTable("")
            If dt.Rows.Count() = 0 Then
                Throw New Exception("找不到did=" & m_Did & "的CardLog資料")
            End If
            m_Uid = dt.Rows(0)("crdcl_uid")
            ' .Date drops the time part, so a sign time at 08:15 becomes midnight of that same
            ' day.
            m_Dated = CDate(dt.Rows(0)("crdcl_signtime")).Date
        End Sub

#End Region

    End Class
End Namespace
