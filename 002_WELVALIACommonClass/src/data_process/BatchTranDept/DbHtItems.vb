' Builds LDAP-style distinguished names for departments read from the database, inserts each
' department and records a status for each row. The constructor runs every step in a fixed order.
' ProcessData loads the rows into dt_result and ht and lists each parent depid. ProcessDn fetches
' known dns for those parents into ht_dn. ParentFirstProcessDn derives the missing dns
' recursively. InsertIntoDepartmentLdap inserts each node and marks its row, and DeleteNormalData
' runs last. All steps share ht and ht_dn, and both keep the first value added for a key.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.data_process.tranDept
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary

Namespace data_process.BatchTranDept
Public Class DbHtItems

    Private uid As Integer
    ''' <summary>
    ''' Rows from GetNormalDataTable plus a process_status column that InsertIntoDepartmentLdap
    ''' fills; exposed through ResultDataTable.
    ''' </summary>
    Private dt_result As DataTable '最後結果
    Private ht As Hashtable  '用變數名稱來存取的depid hashtable
    Private ht_dn As Hashtable '用變數名稱來存取的depid的完整dn hashtable
    Private parent_param As XmlParameter '儲存parent名單 之後再確立不重複
    Private execount As Integer = 0
    Public ReadOnly Property ResultDataTable() As DataTable
        Get
            Return dt_result
        End Get
    End Property
    ''' <summary>
    ''' Only the first row whose eiptd_depid equals depid is updated, so later rows with the same
    ''' depid keep an empty status.
    ''' </summary>
    Private Sub DataTableStatus(ByVal depid As String, ByVal status As String)
        For Each row As DataRow In dt_result.Rows
            If row("eiptd_depid") = depid Then
                row("process_status") = status
                Exit Sub
            End If
        Next
    End Sub
    Shared Function GetNormalDataTable() As DataTable
        Dim _GenericDb As GenericDb = GenericDb.GetDbInstance
        _GenericDb.NewCommand("WELVALIA")
        _GenericDb.CommandText = "[WELVALIA.CommonClass.data_process.tranDept.DbHtItems_1]"
        _GenericDb.CommandType = CommandType.StoredProcedure

        Return _GenericDb.GetDataTable("")
    End Function
    Shared Sub DeleteNormalData()
        Dim _GenericDb As GenericDb = GenericDb.GetDbInstance
        _GenericDb.NewCommand("WELVALIA")
        _GenericDb.CommandText = "[WELVALIA.humanly.data_process.tranDept_3]"
        _GenericDb.CommandType = CommandType.StoredProcedure
        _GenericDb.ExecuteNonQuery()
    End Sub
    Shared Sub DeleteAbNormalData()
        Dim _GenericDb As GenericDb = GenericDb.GetDbInstance
        _GenericDb.NewCommand("WELVALIA")
        _GenericDb.CommandText = "[WELVALIA.humanly.data_process.tranDept_4]"
        _GenericDb.CommandType = CommandType.StoredProcedure
        _GenericDb.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' Construction does all the work, so each new instance reloads the rows, inserts them and then
    ''' calls DeleteNormalData.
    ''' </summary>
    Public Sub New(ByVal uid As Integer)
        Me.uid = uid
        ht = New Hashtable
        ht_dn = New Hashtable
        Me.ProcessData()
        Me.ProcessDn()
        Me.ParentFirstProcessDn()
        Me.InsertIntoDepartmentLdap()
        Me.DeleteNormalData()

    End Sub
    Private Sub ProcessData()
        parent_param = New XmlParameter("root")

        dt_result = GetNormalDataTable()
        ' Added here so DataTableStatus can write the insert result into each row.
        dt_result.Columns.Add("process_status")
        For Each row As DataRow In dt_result.Rows
            ' A duplicate depid keeps its first node in ht, but its parent is still added to
            ' parent_param below.
            AddItem(CStr(row("eiptd_depid")), New DbDeptNode(row))
            '加入查看parent的process
            parent_param.AddParam()
            parent_param.AddParamValue("depid", CStr(row("eiptd_parent")), XmlParameterElementMode.Attribute)
        Next
    End Sub
    Private Sub ProcessDn()
        Dim _GenericDb As GenericDb = GenericDb.GetDbInstance
        _GenericDb.NewCommand("WELVALIA")
        _GenericDb.CommandText = "[WELVALIA.CommonClass.data_process.tranDept.DbHtItems_2]"
        _GenericDb.CommandType = CommandType.StoredProcedure
        ' Depends on parent_param built by ProcessData, so this step must follow it.
        _GenericDb.ParametersAdd("@__depid_str", parent_param.InnerXml)
        Dim _DataTable As DataTable = _GenericDb.GetDataTable("")
        For Each row As DataRow In _DataTable.Rows
            ' These database dns enter ht_dn first, so AddHtdnItem keeps them over any dn computed
            ' later for the same depid.
            AddHtdnItem(CStr(row("depid")), CStr(row("dn")))
        Next
    End Sub

    Private Sub ParentFirstProcessDn()
        '由parent頭開始process
        For Each key As String In ht.Keys
            If Not Items(key).HaveDn Then
                execount = 0
                ProcessNode(key)
            End If
        Next
    End Sub
    ''' <summary>
    ''' 逹迴復的方法計算depid的dn
    ''' </summary>
    ''' <param name="depid"></param>
    ''' <remarks></remarks>
    Private Sub ProcessNode(ByVal depid As String)
        ' execount is reset for each top-level department, so the 999 cap counts calls per
        ' department; a parent cycle never resolves and is stopped only by this cap.
        execount += 1
        If execount > 999 Then
            EZFn.Write("over times")
            Exit Sub
        End If

        If Items(depid) Is Nothing Then
            Exit Sub
        End If
        If Items(depid).HaveDn Then
            Exit Sub '如有dn回傳
        End If

        ' A node that names itself as its parent is a root. Example: with defaultrootdnparent set
        ' to dc=x, depid A10 with parent A10 gets ou=A10,dc=x; then A20 with parent A10 finds A10
        ' in ht_dn on the next branch and gets ou=A20,ou=A10,dc=x.
        If depid = Items(depid).Parent Then
            '無parent
            Items(depid).Dn = "ou=" & depid + "," & Param.Current.Application("defaultrootdnparent")
            AddHtdnItem(depid, Items(depid).Dn)
        ElseIf ht_dn.ContainsKey(Items(depid).Parent) Then
            Items(depid).Dn = "ou=" & depid + "," & ht_dn.Item(Items(depid).Parent)
            AddHtdnItem(depid, Items(depid).Dn)
        Else
            ' Me(depid) is the default Parent property. This stops when the parent has no node in
            ' ht and no dn in ht_dn, and the department is left without a dn.
            If Me(depid) Is Nothing Then
                Exit Sub
            End If
            ' Resolves the parent first, then retries this node, which can now find the parent's
            ' dn in ht_dn.
            ProcessNode(Me(depid).Depid)
            ProcessNode(depid)
        End If
    End Sub

    ''' <summary>
    ''' 寫入部門資料(依照ht.keys加入)
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InsertIntoDepartmentLdap()
        For Each key As String In ht.Keys
            ' An InsertData result above zero counts as success; zero or a negative value marks
            ' the row as failed.
            If Items(key).InsertData(uid) > 0 Then
                DataTableStatus(key, "加入成功")
            Else
                DataTableStatus(key, "加入失敗")
            End If

        Next
    End Sub

    Private Sub AddItem(ByVal key As String, ByVal obj As DbDeptNode)
        If ht.ContainsKey(key) Then
            '找出重複
            Exit Sub
        End If
        ht.Add(key, obj)
    End Sub
    Private Sub AddHtdnItem(ByVal depid As String, ByVal dn As String)
        If ht_dn.ContainsKey(depid) Then
            '找出重複
            Exit Sub
        End If
        ht_dn.Add(depid, dn)
    End Sub

    ''' <summary>
    ''' Returns the parent node of depid, or Nothing when depid or its parent is not in ht; for a
    ''' root it returns the node itself.
    ''' </summary>
    Default Public ReadOnly Property Parent(ByVal depid As String) As DbDeptNode
        Get
            If Items(depid) IsNot Nothing Then
                Return Items(Items(depid).Parent)
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Unknown keys give Nothing instead of throwing, and ProcessNode and Parent rely on that.
    ''' </summary>
    Private ReadOnly Property Items(ByVal key As String) As DbDeptNode
        Get
            If ht.ContainsKey(key) Then
                Return CType(ht.Item(key), DbDeptNode)
            End If
            Return Nothing
        End Get
    End Property

End Class

End Namespace
