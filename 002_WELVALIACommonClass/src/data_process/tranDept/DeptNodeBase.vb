' Department records come either from a CSV record (CSVDeptNode) or from a database row
' (DbDeptNode), and both expose the same fields through DeptNodeBase. DbHtItems runs an import
' batch entirely from its constructor. It loads rows from a stored procedure, seeds known
' distinguished names (Dn) for the parent ids, links children to parents and derives each node's
' Dn from its parent's. It then inserts the open nodes and finally calls the delete procedure. Two
' tables are shared by these steps: ht maps depid to node and ht_dn maps depid to Dn. Each step
' reads what the step before it filled, so the order must be kept. The outcome for each row is
' written to the process_status column of ResultDataTable.
Imports LumenWorks.Framework.IO.Csv
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility

Namespace data_process.tranDept
	Public Class CSVDeptNode
		Inherits DeptNodeBase


		Private __name As String
		Private __depid As String
		Private __parent As String
		Private __tel As String
		Private __fax As String
		Private __email As String
		Private __address As String


		Sub New(ByVal doc As CsvReader)
			MyBase.New(doc)
		End Sub

        ''' <summary>
        ''' None of the columns is guarded, so if any column is missing the constructor throws. The
        ''' email is trimmed of whitespace first and then of space.
        ''' </summary>
        Protected Overrides Sub Init(ByVal obj As Object)
            Dim doc As CsvReader = obj
            __name = doc("name").Trim(space)
            __depid = doc("depid").Trim(space)
            __parent = doc("parent").Trim(space)
            __tel = doc("tel").Trim(space)
            __fax = doc("fax").Trim(space)
            __email = doc("email").Trim().Trim(space)
            __address = doc("address").Trim(space)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                Return __name
            End Get
        End Property

        Public Overrides ReadOnly Property Depid() As String
            Get
                Return __depid
            End Get
        End Property

        Public Overrides ReadOnly Property Parent() As String
            Get
                Return __parent
            End Get
        End Property

        Public Overrides ReadOnly Property Tel() As String
            Get
                Return __tel
            End Get
        End Property

        Public Overrides ReadOnly Property Fax() As String
            Get
                Return __fax
            End Get
        End Property

        Public Overrides ReadOnly Property Email() As String
            Get
                Return __email
            End Get
        End Property

        Public Overrides ReadOnly Property Address() As String
            Get
                Return __address
            End Get
        End Property

    End Class

	''' <summary>
	''' The properties read the wrapped DataRow each time they are called. A DBNull in a column
	''' makes the getter throw when the value is converted to String.
	''' </summary>
	Public Class DbDeptNode
		Inherits DeptNodeBase

		Private row As DataRow
		Private dn_str As String = ""

		Public Sub New(ByVal row As DataRow)
			MyBase.New(row)
		End Sub

		Protected Overrides Sub Init(ByVal obj As Object)
			row = obj
		End Sub

		''' <summary>
		''' The result is the affected-row count from ExecuteNonQuery, and InsertIntoDepartmentLdap
		''' counts a value above 0 as success. The Dn is sent as it stands, even when it is empty.
		''' </summary>
		Public Function InsertData(ByVal uid As Integer) As Integer

			Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")

			db.CommandText = "[WELVALIA.CommonClass.data_process.tranDept.DbDeptNode_1]"
			db.CommandType = CommandType.StoredProcedure
			db.ParametersAdd("@__name", Name)
			db.ParametersAdd("@__depid", Depid)
			db.ParametersAdd("@__parent", Parent)
			db.ParametersAdd("@__tel", Tel)
			db.ParametersAdd("@__fax", Fax)
			db.ParametersAdd("@__email", Email)
			db.ParametersAdd("@__address", Address)
			db.ParametersAdd("@__dn", Dn)
			db.ParametersAdd("@__orgid", Param.Current.Application("orgid"))
			' The level is the number of "ou=" matches in Dn. For example, "ou=C,ou=P," followed
			' by the root gives 2, plus any that the root itself contains.
			db.ParametersAdd("@__sysdnlevel", EZFn.Matches(Dn, "ou=").Count)
			db.ParametersAdd("@__admuser", uid)
            Return db.ExecuteNonQuery()

		End Function

		Public Property Dn() As String
			Get
				Return dn_str
			End Get
			Set(ByVal value As String)
				dn_str = value
			End Set
		End Property

		''' <summary>
		''' This becomes True once ProcessNode or a caller has set a non-empty Dn.
		''' </summary>
		Public ReadOnly Property HaveDn() As Boolean
			Get
				If dn_str <> "" Then
					Return True
				Else
					Return False
				End If
			End Get
		End Property

		Public Overrides ReadOnly Property Name() As String
			Get
				Return row("eiptd_name")
			End Get
		End Property

		Public Overrides ReadOnly Property Depid() As String
			Get
				Return row("eiptd_depid")
			End Get
		End Property

		Public Overrides ReadOnly Property Parent() As String
			Get
				Return row("eiptd_parent")
			End Get
		End Property

		Public Overrides ReadOnly Property Tel() As String
			Get
				Return row("eiptd_tel")
			End Get
		End Property

		Public Overrides ReadOnly Property Fax() As String
			Get
				Return row("eiptd_fax")
			End Get
		End Property

		Public Overrides ReadOnly Property Email() As String
			Get
				Return row("eiptd_email")
			End Get
		End Property

		Public Overrides ReadOnly Property Address() As String
			Get
				Return row("eiptd_address")
			End Get
		End Property
	End Class


	Public Class DbHtItems
		Private uid As Integer
        Private dt_result As DataTable
		Private ht As Hashtable
		Private ht_dn As Hashtable
		Private parent_param As XmlParameter
		''' <summary>
		''' This counts ProcessNode calls and is reset before each walk from ParentFirstProcessDn.
		''' </summary>
		Private execount As Integer = 0

        Public ReadOnly Property ResultDataTable() As DataTable
            Get
                Return dt_result
            End Get
        End Property

        ''' <summary>
        ''' Only the first row with a matching depid is updated. Because AddItem keeps only the
        ''' first node for a depid, later duplicate rows keep an empty status.
        ''' </summary>
        Private Sub DataTableStatus(ByVal depid As String, ByVal status As String)
            For Each dr As DataRow In dt_result.Rows
                If dr("eiptd_depid") = depid Then
                    dr("process_status") = status
                    Return
                End If
            Next
        End Sub

        Public Shared Function GetNormalDataTable() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")

            db.CommandText = "[WELVALIA.CommonClass.data_process.tranDept.DbHtItems_1]"
            db.CommandType = CommandType.StoredProcedure
            Return db.GetDataTable("")
        End Function

		Public Shared Sub DeleteNormalData()

			Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")

			db.CommandText = "[WELVALIA.humanly.data_process.tranDept_3]"
			db.CommandType = CommandType.StoredProcedure
			db.ExecuteNonQuery()
		End Sub

		Public Shared Sub DeleteAbNormalData()

			Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")

			db.CommandText = "[WELVALIA.humanly.data_process.tranDept_4]"
			db.CommandType = CommandType.StoredProcedure
			db.ExecuteNonQuery()

		End Sub


		''' <summary>
		''' The order matters. ProcessData fills ht and the parent list, ProcessDn seeds ht_dn from
		''' that list, and ParentFirstProcessDn needs both before InsertIntoDepartmentLdap can
		''' insert.
		''' </summary>
		Public Sub New(ByVal uid As Integer)
			Me.uid = uid
			ht = New Hashtable()
			ht_dn = New Hashtable()
			ProcessData()
			ProcessDn()
			ParentFirstProcessDn()
			InsertIntoDepartmentLdap()
			DeleteNormalData()
		End Sub

		Private Sub ProcessData()
			parent_param = New XmlParameter("root")
			dt_result = GetNormalDataTable()
            ' The column starts empty and is filled per row by DataTableStatus.
            dt_result.Columns.Add("process_status")
			For Each dr As DataRow In dt_result.Rows
				AddItem(dr("eiptd_depid"), New DbDeptNode(dr))
				' One element is added for each row, carrying that row's parent depid as an
				' attribute. ProcessDn sends the whole list as XML.
				parent_param.AddParam()
				parent_param.AddParamValue("depid", dr("eiptd_parent"), XmlParameterElementMode.Attribute)
			Next
		End Sub

		Private Sub ProcessDn()

			Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")

			db.CommandText = "[WELVALIA.CommonClass.data_process.tranDept.DbHtItems_2]"
			db.CommandType = CommandType.StoredProcedure
			db.ParametersAdd("@__depid_str", parent_param.InnerXml)

			' Each returned depid/dn pair seeds ht_dn. This lets a node whose parent is outside
			' the batch build its Dn directly.
			Dim dt As DataTable = db.GetDataTable("")
			For Each dr As DataRow In dt.Rows
				AddHtdnItem(dr("depid"), dr("dn"))
			Next

		End Sub

		Private Sub ParentFirstProcessDn()

			' Each node hangs under its parent in this batch, so closing a node closes those under it.
			For Each depid As String In ht.Keys
				' Me(depid) is the default Parent property, which gives the parent node only when
				' the parent is also in this batch.
				If Me(depid) IsNot Nothing Then Me(depid).AddChild(Items(depid))
			Next
			For Each depid As String In ht.Keys
				If Not Items(depid).HaveDn Then
					' Resetting here gives each walk its own budget of 999 calls.
					execount = 0
					Call ProcessNode(depid)
				End If
			Next
		End Sub

        Private Sub ProcessNode(ByVal depid As String)
            ' The cap counts calls for each top-level node in ParentFirstProcessDn. Once it passes
            ' 999, that node returns without a Dn, and this also ends parent chains that loop.
            execount += 1
            If execount > 999 Then
                Write("over times")
                Return
            End If

            If Items(depid) Is Nothing OrElse Items(depid).IsClosed Then
                Return
            End If

            If Items(depid).HaveDn Then
                Return
            End If
            ' 假如該子是爸爸
            If depid = Items(depid).Parent Then
                Items(depid).Dn = "ou=" + depid + "," & Param.Current.Application("defaultrootdnparent")
                AddHtdnItem(depid, Items(depid).Dn)
            Else
                ' 假如該子的dn已經產生
                If ht_dn.ContainsKey(Items(depid).Parent) Then
                    Items(depid).Dn = "ou=" + depid + "," & ht_dn(Items(depid).Parent)
                    AddHtdnItem(depid, Items(depid).Dn)
                ElseIf Me(depid) Is Nothing Then
                    ' The parent is neither in the file nor in the database: this node and those
                    ' under it are closed.
                    Items(depid).SecondStatus = tranErrorCodeDept.NoSuchParent
                    Items(depid).IsClosed = True
                    Items(depid).SetChildrenClose()
                Else
                    ' 否則該子的dn尚未產生
                    ProcessNode(Me(depid).Depid)
                    ProcessNode(depid)

                End If
            End If
        End Sub

		Private Sub InsertIntoDepartmentLdap()
			' Every open node is inserted, including one whose Dn is still empty. A closed node gets
			' its status instead.
			For Each depid As String In ht.Keys
				' A closed node is never sent to the database. Its status text is recorded
				' instead.
				If Items(depid).IsClosed Then
					DataTableStatus(depid, Items(depid).Status.ToString())
				ElseIf Items(depid).InsertData(uid) > 0 Then
                    DataTableStatus(depid, "加入成功")
                Else
                    DataTableStatus(depid, "加入失敗")
				End If
			Next
		End Sub


		''' <summary>
		''' When a depid appears more than once, the first row's node wins and later rows are
		''' ignored.
		''' </summary>
		Private Sub AddItem(ByVal key As String, ByVal obj As DbDeptNode)
			If ht.ContainsKey(key) Then
				Return
			End If
			ht.Add(key, obj)
		End Sub

		Private Sub AddHtdnItem(ByVal depid As String, ByVal dn As String)
			If Not ht_dn.ContainsKey(depid) Then
				ht_dn.Add(depid, dn)
			End If
		End Sub


		''' <summary>
		''' Returns Nothing when the node is unknown or when its parent is not in this batch.
		''' </summary>
		Default Public ReadOnly Property Parent(ByVal depid As String) As DbDeptNode
			Get
				If Items(depid) Is Nothing Then
					Return Nothing
				End If
				Return Items(Items(depid).Parent)
			End Get
		End Property

		''' <summary>
		''' An unknown key returns Nothing instead of throwing, which the callers rely on for their
		''' Is Nothing checks.
		''' </summary>
		Private ReadOnly Property Items(ByVal key As String) As DbDeptNode
			Get
                If ht.ContainsKey(key) Then
                    Return CType(ht(key), DbDeptNode)
                Else
                    Return Nothing
                End If
			End Get
		End Property


	End Class
End Namespace
