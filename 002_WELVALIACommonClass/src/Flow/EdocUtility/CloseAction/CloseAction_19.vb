' On close, moves card-log records into leave records through Cardlog2Humwr for each day listed in
' the document's details, once that day has arrived.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.CardLog.CardLogUtility
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.Flow.EdocUtility.CloseAction
Imports WELVALIA.CommonClass.EDoc.fmUtility
Imports System.Web

Namespace Flow.EdocUtility.CloseAction

    Public Class CloseAction_19
        Inherits CloseActionBase

#Region " Constructor "

        Public Sub New(ByVal did As Integer)
            MyBase.New(did)
        End Sub

#End Region

#Region " Public "

        Protected Overrides Sub Action()
            '1. 把投單日之前（含當日）的刷卡記錄轉至請假檔
            '2. 把請銷假單所有的投單日的刷卡記錄轉至請假檔

            Dim cp As New HumNotedetail(m_Did)
            ' For each detail dated today or earlier, converts the day before and the day itself,
            ' and a day already past also gets the next day. For example, yesterday converts two
            ' days ago, yesterday and today, and a future day is skipped.
            For i As Integer = 0 To cp.Count() - 1
                If cp.Item(i).Dated <= DateTime.Today Then
                    Cardlog2Humwr(cp.Item(i).Uid, cp.Item(i).Dated.AddDays(-1))
                    Cardlog2Humwr(cp.Item(i).Uid, cp.Item(i).Dated)
                    If cp.Item(i).Dated < DateTime.Today Then '補日期寫刷卡機
                        Cardlog2Humwr(cp.Item(i).Uid, cp.Item(i).Dated.AddDays(1))
                    End If
                End If
            Next
        End Sub

#End Region

    End Class



End Namespace
