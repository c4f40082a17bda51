' Processes person rows returned by a stored procedure and resolves their department, role, crk
' and post codes to ids in batches before each row is handled. DbHtItems does all the work from
' its constructor. It loads the rows, wraps each in a DbPersonNode keyed by eiptp_id, and gathers
' the distinct codes into a ComboHash. It then fills that ComboHash from four lookup procedures,
' passes it to each node's InsertData, and records a per-row status in the result table. Last, it
' runs the procedure behind DeleteNormalData. CSVPersonNode is a PersonNodeBase that is filled
' from a CSV record instead of a DataRow.
Namespace data_process.tranPerson

    ''' <summary>
    ''' Keeps four code-to-id maps, one per kind of code. Keys are first added with empty values so
    ''' the key sets can be sent as lookup parameters, and the lookup results then overwrite those
    ''' values.
    ''' </summary>
    Public Class ComboHash

        Dim dn_hash As Hashtable = New Hashtable
        Dim roleid_hash As Hashtable = New Hashtable
        Dim crkid_hash As Hashtable = New Hashtable
        Dim postid_hash As Hashtable = New Hashtable

        ''' <summary>
        ''' Only the keys go into the XML, each under a value element, so the values filled in later
        ''' do not change it.
        ''' </summary>
        Public ReadOnly Property DepidXML() As String
            Get
                Return Utility.XmlParameter.FromHashKey(dn_hash, "value").InnerXml
            End Get
        End Property

        Public ReadOnly Property RolecodeXML() As String
            Get
                Return Utility.XmlParameter.FromHashKey(roleid_hash, "value").InnerXml
            End Get
        End Property

        Public ReadOnly Property CrkcodeXML() As String
            Get
                Return Utility.XmlParameter.FromHashKey(crkid_hash, "value").InnerXml
            End Get
        End Property

        Public ReadOnly Property PostcodeXML() As String
            Get
                Return Utility.XmlParameter.FromHashKey(postid_hash, "value").InnerXml
            End Get
        End Property

        ''' <summary>
        ''' Reading an unknown code returns an empty string instead of throwing. Setting a code adds
        ''' the key or overwrites its value, so assigning the same code twice keeps one entry. The
        ''' other three indexed properties follow the same rules.
        ''' </summary>
        Default Public Property Dn(ByVal depid As String) As String
            Get
                If dn_hash.ContainsKey(depid) Then
                    Return dn_hash(depid)
                Else
                    Return ""
                End If
            End Get
            Set(ByVal Value As String)
                If dn_hash.ContainsKey(depid) Then
                    dn_hash(depid) = Value
                Else
                    dn_hash.Add(depid, Value)
                End If
            End Set
        End Property

        Public Property Roleid(ByVal rolecode As String) As String
            Get
                If roleid_hash.ContainsKey(rolecode) Then
                    Return roleid_hash(rolecode)
                Else
                    Return ""
                End If
            End Get
            Set(ByVal Value As String)
                If roleid_hash.ContainsKey(rolecode) Then
                    roleid_hash(rolecode) = Value
                Else
                    roleid_hash.Add(rolecode, Value)
                End If
            End Set
        End Property
        Public Property Crkid(ByVal crkcode As String) As String
            Get
                If crkid_hash.ContainsKey(crkcode) Then
                    Return crkid_hash(crkcode)
                Else
                    Return ""
                End If
            End Get
            Set(ByVal Value As String)
                If crkid_hash.ContainsKey(crkcode) Then
                    crkid_hash(crkcode) = Value
                Else
                    crkid_hash.Add(crkcode, Value)
                End If
            End Set
        End Property

        Public Property Postid(ByVal postcode As String) As String
            Get
                If postid_hash.ContainsKey(postcode) Then
                    Return postid_hash(postcode)
                Else
                    Return ""
                End If
            End Get
            Set(ByVal Value As String)
                If postid_hash.ContainsKey(postcode) Then
                    postid_hash(postcode) = Value
                Else
                    postid_hash.Add(postcode, Value)
                End If
            End Set
        End Property

    End Class


    ''' <summary>
    ''' A person node whose fields come from the current record of a CsvReader that has a header
    ''' row.
    ''' </summary>
    Public Class CSVPersonNode
        Inherits PersonNodeBase

        Sub New(ByVal doc As LumenWorks.Framework.IO.Csv.CsvReader)
            MyBase.New(doc)
        End Sub

        ''' <summary>
        ''' Takes an Object to match the base signature and casts it to CsvReader, so any other type
        ''' throws InvalidCastException. Each column is read by name and trimmed with space.
        ''' </summary>
        Protected Overrides Sub Init(ByVal obj As Object)
            With CType(obj, LumenWorks.Framework.IO.Csv.CsvReader)
                __id = .Item("id").Trim(space)
                __workid = .Item("workid").Trim(space)
                __name = .Item("name").Trim(space)
                __engname = .Item("engname").Trim(space)
                __depid = .Item("depid").Trim(space)
                __postcode = .Item("postcode").Trim(space)
                __rolecode = .Item("rolecode").Trim(space)
                __crkcode = .Item("crkcode").Trim(space)
                __arrdate = .Item("arrdate").Trim(space)
                __initialempdate = .Item("initialempdate").Trim(space)
                __birth = .Item("birth").Trim(space)
                __tel = .Item("tel").Trim(space)
                __email = .Item("email").Trim(space)
                __gender = .Item("gender").Trim(space)
            End With
        End Sub

        Private __id As String
        Private __workid As String
        Private __name As String
        Private __engname As String
        Private __depid As String
        Private __postcode As String
        Private __rolecode As String
        Private __crkcode As String
        Private __arrdate As String
        Private __initialempdate As String
        Private __birth As String
        Private __tel As String
        Private __email As String
        Private __gender As String

        Public Overrides ReadOnly Property Id() As String
            Get
                Return __id
            End Get
        End Property

        Public Overrides ReadOnly Property Workid() As String
            Get
                Return __workid
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return __name
            End Get
        End Property

        Public Overrides ReadOnly Property Engname() As String
            Get
                Return __engname
            End Get
        End Property

        Public Overrides ReadOnly Property Depid() As String
            Get
                Return __depid
            End Get
        End Property

        Public Overrides ReadOnly Property Postcode() As String
            Get
                Return __postcode
            End Get
        End Property

        Public Overrides ReadOnly Property Rolecode() As String
            Get
                Return __rolecode
            End Get
        End Property

        Public Overrides ReadOnly Property Crkcode() As String
            Get
                Return __crkcode
            End Get
        End Property

        Public Overrides ReadOnly Property Arrdate() As String
            Get
                Return __arrdate
            End Get
        End Property

        Public Overrides ReadOnly Property Initialempdate() As String
            Get
                Return __initialempdate
            End Get
        End Property

        Public Overrides ReadOnly Property Birth() As String
            Get
                Return __birth
            End Get
        End Property

        Public Overrides ReadOnly Property Tel() As String
            Get
                Return __tel
            End Get
        End Property

        Public Overrides ReadOnly Property Email() As String
            Get
                Return __email
            End Get
        End Property

        Public Overrides ReadOnly Property Gender() As String
            Get
                Return __gender
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Runs the whole transfer once, from its constructor. Afterwards ResultDataTable holds the
    ''' source rows, with process_status filled for each key that was processed.
    ''' </summary>
    Public Class DbHtItems
        ''' <summary>
        ''' Passed unchanged to each node's InsertData.
        ''' </summary>
        Private uid As Integer
        Private dt_result As DataTable
        ''' <summary>
        ''' Maps eiptp_id to its DbPersonNode; when two rows share an id, the first row wins.
        ''' </summary>
        Private ht As Hashtable

        Private combohash As ComboHash

        Public ReadOnly Property ResultDataTable() As DataTable
            Get
                Return dt_result
            End Get
        End Property

        ''' <summary>
        ''' A linear scan that stops at the first row whose eiptp_id equals id. Later rows with the
        ''' same id keep an empty status.
        ''' </summary>
        Private Sub DataTableStatus(ByVal id As String, ByVal status As String)
            For Each dr As DataRow In dt_result.Rows
                If dr("eiptp_id") = id Then
                    dr("process_status") = status
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Source rows for the transfer; ProcessData reads their eiptp_id column and hands each row
        ''' to DbPersonNode.
        ''' </summary>
        Public Shared Function GetNormalDataTable() As DataTable
            Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.data_process.tranPerson.DbHtItems_5]"
            db.CommandType = CommandType.StoredProcedure
            Return db.GetDataTable("")
        End Function

        Public Shared Sub DeleteNormalData()
            Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.humanly.data_process.tranPerson_4]"
            db.CommandType = CommandType.StoredProcedure
            db.ExecuteNonQuery()
        End Sub

        Public Shared Sub DeleteAbNormalData()
            Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.humanly.data_process.tranPerson_5]"
            db.CommandType = CommandType.StoredProcedure
            db.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' The steps depend on their order. Nodes must exist before codes are gathered, ids must be
        ''' resolved before InsertData, and DeleteNormalData runs only after every InsertData call.
        ''' An exception in any step stops the rest, and DeleteNormalData is then skipped.
        ''' </summary>
        Public Sub New(ByVal uid As Integer)
            Me.uid = uid
            ht = New Hashtable
            ProcessData()
            GetParam()
            InsertIntoPeopleLdap()
            DeleteNormalData()

        End Sub

        Private Sub ProcessData()
            dt_result = GetNormalDataTable()
            ' Added before any status is written so that DataTableStatus has a column to fill.
            ' Every row starts with no status.
            dt_result.Columns.Add("process_status")
            For Each dr As DataRow In dt_result.Rows
                ' Each DbPersonNode wraps its own DataRow, and AddItem ignores a repeated
                ' eiptp_id.
                AddItem(dr("eiptp_id"), New DbPersonNode(dr))
            Next
        End Sub


        ''' <summary>
        ''' Makes four round trips, one per kind of code, and each sends all the distinct codes at
        ''' once as XML.
        ''' </summary>
        Private Sub GetParam()
            combohash = New ComboHash

            For Each key As String In ht.Keys
                ' Registers each code with an empty id. A code the lookups do not find keeps "",
                ' and that is the value InsertData receives through combohash.
                combohash.Dn(Me(key).Depid) = ""
                combohash.Roleid(Me(key).Rolecode) = ""
                combohash.Crkid(Me(key).Crkcode) = ""
                combohash.Postid(Me(key).Postcode) = ""
            Next

            Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.data_process.tranPerson.DbHtItems_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__xml", combohash.DepidXML)
            Dim dt As DataTable = db.GetDataTable("")

            For Each dr As DataRow In dt.Rows
                ' Overwrites the placeholder for each code the procedure returns. A depid that was
                ' sent and found gets its dn, while one that was not found stays empty.
                combohash.Dn(dr("depid")) = dr("dn")
            Next

            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.data_process.tranPerson.DbHtItems_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__xml", combohash.RolecodeXML)
            dt = db.GetDataTable("")

            For Each dr As DataRow In dt.Rows
                combohash.Roleid(dr("eiprc_code")) = dr("eiprc_id")
            Next

            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.data_process.tranPerson.DbHtItems_3]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__xml", combohash.CrkcodeXML)
            dt = db.GetDataTable("")

            For Each dr As DataRow In dt.Rows
                combohash.Crkid(dr("eipcc_code")) = dr("eipcc_id")
            Next

            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.data_process.tranPerson.DbHtItems_4]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__xml", combohash.PostcodeXML)
            dt = db.GetDataTable("")

            For Each dr As DataRow In dt.Rows
                combohash.Postid(dr("eippc_code")) = dr("eippc_id")
            Next

        End Sub

        ''' <summary>
        ''' Hashtable key order is unspecified, so nodes are handled in no fixed order. A positive
        ''' InsertData result marks the row with the success label, and zero or less marks it with
        ''' the failure label.
        ''' </summary>
        Private Sub InsertIntoPeopleLdap()
            For Each Key As String In ht.Keys
                If Me(Key).InsertData(uid, combohash) > 0 Then
                    DataTableStatus(Key, "加入成功")
                Else
                    DataTableStatus(Key, "加入失敗")
                End If
            Next
        End Sub


        ''' <summary>
        ''' A duplicate key is dropped without error, so the first node is kept.
        ''' </summary>
        Private Sub AddItem(ByVal key As String, ByVal obj As DbPersonNode)
            If ht.ContainsKey(key) Then Return
            ht.Add(key, obj)
        End Sub

        ''' <summary>
        ''' Returns Nothing for an unknown key, so a caller with an arbitrary key must check the
        ''' result before reading its members.
        ''' </summary>
        Public Default ReadOnly Property Items(ByVal key As String) As DbPersonNode
            Get
                If ht.ContainsKey(key) Then
                    Return CType(ht(key), DbPersonNode)
                Else
                    Return Nothing
                End If
            End Get
        End Property


    End Class
End Namespace
