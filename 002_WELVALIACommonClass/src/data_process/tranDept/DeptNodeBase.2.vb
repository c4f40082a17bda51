' Base for one department record read from an import source, where a subclass supplies the fields
' through Init and the overridden properties. The constructor runs Init and then the name, depid
' and parent checks; the first failing check is stored in first_status and closes the node. Later
' tree and duplicate passes can set second_status and close the node, but only while it is still
' open. Status reports first_status unless that is Ok, and InsertTmp writes the node together with
' any nodes recorded as its duplicates.
Imports Microsoft.VisualBasic
Imports System.DirectoryServices
Imports WELVALIA.CommonClass.Db

Namespace data_process.tranDept
Public MustInherit Class DeptNodeBase
    Protected children_arr As ArrayList
    ''' <summary>
    ''' first_status comes from the constructor checks, and second_status comes from the later
    ''' passes; both start as Init.
    ''' </summary>
    Protected first_status As tranErrorCodeDept = tranErrorCodeDept.Init
    ''' <summary>
    ''' Once a node is closed, later passes leave its second_status alone, so the first status it
    ''' received is kept.
    ''' </summary>
    Private close As Boolean = False
    Protected second_status As tranErrorCodeDept = tranErrorCodeDept.Init
    ''' <summary>
    ''' Nodes registered through SetDuplicated, which InsertTmp writes along with this one.
    ''' </summary>
    Private duplicated As ArrayList
    Protected MustOverride Sub Init(ByVal obj As Object)
    Public MustOverride ReadOnly Property Name() As String
    Public MustOverride ReadOnly Property Depid() As String
    Public MustOverride ReadOnly Property Parent() As String
    Public MustOverride ReadOnly Property Tel() As String
    Public MustOverride ReadOnly Property Fax() As String
    Public MustOverride ReadOnly Property Email() As String
    Public MustOverride ReadOnly Property Address() As String

    ''' <summary>
    ''' ASCII space and the full-width ideographic space, which subclasses pass to Trim.
    ''' </summary>
    Protected Shared space() As Char = {" "c, "　"c}
    ''' <summary>
    ''' Sends all seven fields plus Status as an integer, and returns the affected-row count from
    ''' ExecuteNonQuery.
    ''' </summary>
    Private Function RealInsertTmp() As Integer
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "[WELVALIA.CommonClass.data_process.tranDept.DeptNodeBase_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__name", Name)
        db.ParametersAdd("@__depid", Depid)
        db.ParametersAdd("@__parent", Parent)
        db.ParametersAdd("@__tel", Tel)
        db.ParametersAdd("@__fax", Fax)
        db.ParametersAdd("@__email", Email)
        db.ParametersAdd("@__address", Address)
        db.ParametersAdd("@__status", CInt(Status))
        Return db.ExecuteNonQuery()
    End Function
    ''' <summary>
    ''' Duplicates are written first; the returned count covers only this node's own row.
    ''' </summary>
    Public Function InsertTmp() As Integer
        InsertDuplicated()
        Return RealInsertTmp()
    End Function
    Private Sub InsertDuplicated()
        If duplicated Is Nothing Then Exit Sub
        For Each node As DeptNodeBase In duplicated
            node.RealInsertTmp()
        Next
    End Sub

    ''' <summary>
    ''' Init runs inside the base constructor, before the subclass constructor body, so overrides
    ''' can rely only on obj.
    ''' </summary>
    Public Sub New(ByVal obj As Object)
        Init(obj)
        FirstStatusCheck()
    End Sub
    Public Sub AddChild(ByVal child As DeptNodeBase)
        If children_arr Is Nothing Then
            children_arr = New ArrayList()
        End If
        children_arr.Add(child)
    End Sub
    Public ReadOnly Property ChildrenCount() As Integer
        Get
            If children_arr Is Nothing Then
                Return 0
            Else
                Return children_arr.Count
            End If
        End Get
    End Property
    ''' <summary>
    ''' With no children, children_arr is Nothing and any index throws.
    ''' </summary>
    Public ReadOnly Property Children(ByVal index As Integer) As DeptNodeBase
        Get
            Return children_arr(index)
        End Get
    End Property

    ''' <summary>
    ''' Marks every open descendant NoSuchParent, recursing down the tree. A child that is already
    ''' closed is skipped along with its whole subtree.
    ''' </summary>
    Public Sub SetChildrenClose()
        If children_arr Is Nothing Then Exit Sub
        For Each node As DeptNodeBase In children_arr
            If node.IsClosed = False Then
                node.SecondStatus = tranErrorCodeDept.NoSuchParent
                node.IsClosed = True
                node.SetChildrenClose()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same as SetChildrenClose, but for direct children only.
    ''' </summary>
    Public Sub SetChildrenCloseShallow()
        If children_arr Is Nothing Then Exit Sub
        For Each node As DeptNodeBase In children_arr
            If node.IsClosed = False Then
                node.SecondStatus = tranErrorCodeDept.NoSuchParent
                node.IsClosed = True
            End If
        Next
    End Sub
    ''' <summary>
    ''' Checks run in the order name, depid, parent, and the first failure stops the rest; a node
    ''' with both name and depid empty gets NameEmpty. The constructor ignores the return value,
    ''' since first_status holds it.
    ''' </summary>
    Private Function FirstStatusCheck() As tranErrorCodeDept
        first_status = CheckName()
        If first_status <> tranErrorCodeDept.Ok Then
            IsClosed = True
            Return first_status
        End If
        first_status = CheckDepid()
        If first_status <> tranErrorCodeDept.Ok Then
            IsClosed = True
            Return first_status
        End If
        first_status = CheckParent()
        If first_status <> tranErrorCodeDept.Ok Then
            IsClosed = True
            Return first_status
        End If
        Return first_status
    End Function
    Public Property IsClosed() As Boolean
        Get
            Return close
        End Get
        Set(ByVal value As Boolean)
            close = value
        End Set
    End Property
    Public Property SecondStatus() As tranErrorCodeDept
        Get
            Return Me.second_status
        End Get
        Set(ByVal value As tranErrorCodeDept)
            Me.second_status = value
        End Set
    End Property
    ''' <summary>
    ''' When the checks passed and no later pass set a status, this returns Init, and that value is
    ''' what RealInsertTmp writes.
    ''' </summary>
    Public ReadOnly Property Status() As tranErrorCodeDept
        Get
            If first_status <> tranErrorCodeDept.Ok Then
                Return first_status
            Else
                Return second_status
            End If
        End Get
    End Property
    Public Function CheckName() As tranErrorCodeDept
        ' In VB, Nothing = "" is True, so a Nothing value also fails here, and likewise in the
        ' other two checks.
        If Me.Name = "" Then
            Return tranErrorCodeDept.NameEmpty
        End If
        Return tranErrorCodeDept.Ok
    End Function
    Public Function CheckDepid() As tranErrorCodeDept
        If Me.Depid = "" Then
            Return tranErrorCodeDept.DepidEmpty
        End If
        Return tranErrorCodeDept.Ok
    End Function
    Public Function CheckParent() As tranErrorCodeDept
        If Me.Parent = "" Then
            Return tranErrorCodeDept.ParentEmpty
        End If
        Return tranErrorCodeDept.Ok
    End Function
    ''' <summary>
    ''' Both nodes get DepidDuplicated unless already closed, in which case their earlier status is
    ''' kept. Registering the same node twice makes InsertTmp write it twice.
    ''' </summary>
    Public Sub SetDuplicated(ByVal node As DeptNodeBase)
        If node.IsClosed = False Then
            node.SecondStatus = tranErrorCodeDept.DepidDuplicated
            node.IsClosed = True
        End If
        If Me.IsClosed = False Then
            Me.SecondStatus = tranErrorCodeDept.DepidDuplicated
            Me.IsClosed = True
        End If
        If duplicated Is Nothing Then
            duplicated = New ArrayList()
        End If
        duplicated.Add(node)
    End Sub
End Class
End Namespace
