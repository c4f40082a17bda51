' Builds a list of note items for a user and date range, then drops the items whose note id also
' shows up in a second query. Both queries run stored procedures on the "humanly" connection. The
' constructor calls the overridden GetDataTable to fill the inherited m_List, then
' GetDataTableShrink to find the ids to drop.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.hum_userest
Namespace OnDuty
    Public Class OnDutyHolder
        Inherits IUserestHolder
        ''' <summary>
        ''' Rows from OnDutyHolder_1 become the starting list built in the constructor.
        ''' </summary>
        Protected Overrides Function GetDataTable(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.OnDuty.OnDutyHolder_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdate", sdate)
            db.ParametersAdd("@__edate", edate)
            Return db.GetDataTable("")
        End Function
        ''' <summary>各單位專員使用的</summary>
        ''' <param name="uid"></param>
        ''' <param name="sdate"></param>
        ''' <param name="edate"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date)
            ' Each row becomes one HumNoteItem, in the order the procedure returns them.
            Dim dt As DataTable = GetDataTable(uid, sdate, edate)
            For Each dr As DataRow In dt.Rows
                Me.m_List.Add(New HumNoteItem(dr))
            Next

            '篩選出【除了代理人其他人審核的】
            '這邊要把【代理人填寫的所有人員】篩選出來 並且再從DB撈出【除了代理人其他人審核的】全部記錄濾掉它
            Dim stk As New Stack
            ' Any item whose Noteid equals a humnt_id in this table is removed below.
            Dim dtAgentOrOrdined As DataTable = GetDataTableShrink(uid, sdate, edate)
            ' Each index is pushed at most once, because the inner loop stops at its first
            ' matching row.
            For i As Integer = 0 To Count - 1 Step 1
                For Each dr As DataRow In dtAgentOrOrdined.Rows
                    If Me.Items(i).Noteid = dr("humnt_id") Then
                        stk.Push(i)
                        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("remove index=" & i.ToString() & " humnt_id=" & dr("humnt_id"))
                        Exit For
                    End If
                Next
            Next

            ' The upper bound is read once, so the loop pops every index. Indices were pushed in
            ' ascending order and pop in descending order, so pushing 1 then 4 removes 4 before 1
            ' and the lower index stays valid.
            For i As Integer = 0 To stk.Count - 1 Step 1
                Me.m_List.RemoveAt(CType(stk.Pop(), Integer))
            Next
        End Sub
        ''' <summary>
        ''' 找出經過【代理人審核】、【代理人填寫】的所有記錄
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="sdate"></param>
        ''' <param name="edate"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function GetDataTableShrink(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
            ' The rows must carry a humnt_id column, which the constructor compares against each
            ' Noteid.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.OnDuty.OnDutyHolder_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdate", sdate)
            db.ParametersAdd("@__edate", edate)
            Return db.GetDataTable("")
        End Function
    End Class
End Namespace
