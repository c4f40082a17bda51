' Files one day's card swipes for a user into the four attendance slots inherited from
' CardLogProcessorBase, using the card type that each row already carries. ProcessCardlog fetches
' the rows for the Sdatetime to Edatetime range and records every sign time in CardLogHt. It then
' hands each row to AddItem, which picks the handler by the cardlt_num column. Start slots keep
' the earliest swipe, end slots keep the latest, and a closed slot is never changed.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports System.Data
Imports WELVALIA.CommonClass.humanly

Namespace CardLog
Public Class CardLogProcessorWithDutycode
    Inherits CardLogProcessorBase

    Sub New(ByVal uid As Integer, ByVal dated As DateTime, ByVal classset As hum_classset.HumClasssetStruct)
        MyBase.New(uid, dated, classset)
    End Sub


    ''' <summary>
    ''' Keeps the earliest morning-start swipe. The first row fills the slot, and a later row
    ''' replaces it only if it is strictly earlier, so on equal times the door id of the first-seen
    ''' row stays.
    ''' </summary>
    Private Sub ProcessAmst(ByVal row As DataRow)
        If p_AttendAmst.IsClosed Then Exit Sub
        If Not p_AttendAmst.HasValue Then
            p_AttendAmst.SetValue(CardLogProcessorBase.GetSigntime(row), row("crdcl_doorid"))
        ElseIf p_AttendAmst.Datetime > GetSigntime(row) Then
            p_AttendAmst.SetValue(CardLogProcessorBase.GetSigntime(row), row("crdcl_doorid"))
        End If
    End Sub

    ''' <summary>
    ''' Latest-wins counterpart of ProcessAmst; for example, rows at 11:55 then 12:10 leave 12:10
    ''' stored.
    ''' </summary>
    Private Sub ProcessAmet(ByVal row As DataRow)
        If p_AttendAmet.IsClosed Then Exit Sub
        If Not p_AttendAmet.HasValue Then
            p_AttendAmet.SetValue(CardLogProcessorBase.GetSigntime(row), row("crdcl_doorid"))
        ElseIf p_AttendAmet.Datetime < GetSigntime(row) Then
            p_AttendAmet.SetValue(CardLogProcessorBase.GetSigntime(row), row("crdcl_doorid"))
        End If
    End Sub

    ''' <summary>
    ''' Same earliest-wins rule as ProcessAmst, for the afternoon-start slot.
    ''' </summary>
    Private Sub ProcessPmst(ByVal row As DataRow)
        If p_AttendPmst.IsClosed Then Exit Sub
        If Not p_AttendPmst.HasValue Then
            p_AttendPmst.SetValue(CardLogProcessorBase.GetSigntime(row), row("crdcl_doorid"))
        ElseIf p_AttendPmst.Datetime > GetSigntime(row) Then
            p_AttendPmst.SetValue(CardLogProcessorBase.GetSigntime(row), row("crdcl_doorid"))
        End If
    End Sub

    ''' <summary>
    ''' Same latest-wins rule as ProcessAmet, for the afternoon-end slot.
    ''' </summary>
    Private Sub ProcessPmet(ByVal row As DataRow)
        If p_AttendPmet.IsClosed Then Exit Sub
        If Not p_AttendPmet.HasValue Then
            p_AttendPmet.SetValue(CardLogProcessorBase.GetSigntime(row), row("crdcl_doorid"))
        ElseIf p_AttendPmet.Datetime < GetSigntime(row) Then
            p_AttendPmet.SetValue(CardLogProcessorBase.GetSigntime(row), row("crdcl_doorid"))
        End If
    End Sub


    Private Sub AddItem(ByVal row As DataRow)
        ' Type values outside the four cases match no branch, so the row is ignored.
        Dim ct As CardlogType = row("cardlt_num")
        Select Case ct
            Case CardlogType.Amst
                ProcessAmst(row)
            Case CardlogType.Amet
                ProcessAmet(row)
            Case CardlogType.Pmst
                ProcessPmst(row)
            Case CardlogType.Pmet
                ProcessPmet(row)
        End Select
    End Sub

    Protected Overrides Sub ProcessCardlog()
        '取得刷卡記錄
        Dim conn As GenericDb = GenericDb.GetDbInstance()
        conn.NewCommand("dcard")
        conn.CommandText = "[WELVALIA.CommonClass.CardLog.CardLogProcessorWithDutycode_1]"
        conn.CommandType = CommandType.StoredProcedure
        conn.ParametersAdd("@__uid", p_Uid)
        conn.ParametersAdd("@__sdatetime", Sdatetime)
        conn.ParametersAdd("@__edatetime", Edatetime)
        Dim dt As DataTable = conn.GetDataTable("")
        For Each row As DataRow In dt.Rows
            ' Keys are the 1-based sequence as text ("1", "2", ...), so every row is recorded,
            ' even one that AddItem ignores.
            CardLogHt.Add((CardLogHt.Count + 1).ToString, row("crdcl_signtime"))
            AddItem(row)
        Next
        MyBase.DebugPrint("with dutycode")
    End Sub
End Class
End Namespace
