' Reads a user's department heads grouped by level, and replaces a user's default signers across
' several flow patterns. DeptHead runs a stored procedure for the user's Uid once, in its
' constructor. It wraps each manager row in a DeptHeadStruct and keeps the rows in a Hashtable of
' lists keyed by sysdnlevel, which the default indexer serves by level. DefaultSignInsertBase
' picks one concrete writer class from a configured organize value and caches it in a shared
' table. DefaultSignInsert_Standard first flags the user's existing default signs as deleted, then
' inserts a master row per pattern, each with detail rows for the listed signers.
Imports System.Collections.Generic
Imports WELVALIA.CommonClass.Db
Imports System.Management
Imports System.Data

Namespace Flow.EdocUtility

#Region "EmployeeLevelStruct"
    ''' <summary>
    ''' Read-only view over one stored-procedure row; each property runs CInt on every read, so a
    ''' DBNull or non-numeric column throws when the property is read, not when the struct is built.
    ''' </summary>
    Public Class DeptHeadStruct
        Private RowValue As DataRow
        Public Sub New(ByVal row As DataRow)
            Me.RowValue = row
        End Sub
        Public ReadOnly Property Uid() As Integer
            Get
                Return CInt(RowValue("eiprm_uid"))
            End Get
        End Property
        Public ReadOnly Property Sysdnlevel() As Integer
            Get
                Return CInt(RowValue("sysdnlevel"))
            End Get
        End Property
    End Class
#End Region


#Region "DeptHead"
    Public Class DeptHead
        Private UserInfoValue As WELVALIA.CommonClass.dayoff.ClassUserData
        Private HeadHt As New Hashtable
        ''' <summary>
        ''' Loads the heads immediately, so each DeptHead costs one database round trip and any
        ''' query failure surfaces from the constructor.
        ''' </summary>
        Public Sub New(ByVal userInfo As WELVALIA.CommonClass.dayoff.ClassUserData)
            UserInfoValue = userInfo
            Initialize()
        End Sub
        ''' <summary>
        ''' Builds the user data from the uid and chains to the main constructor, so both paths end
        ''' in Initialize.
        ''' </summary>
        Public Sub New(ByVal uid As Integer)
            Me.New(New WELVALIA.CommonClass.dayoff.ClassUserData(uid))
        End Sub
        Public ReadOnly Property UserInfo() As WELVALIA.CommonClass.dayoff.ClassUserData
            Get
                Return UserInfoValue
            End Get
        End Property
        ''' <summary>
        ''' Fills HeadHt from the stored procedure, run on the WELVALIA connection with the user's
        ''' Uid as the only parameter.
        ''' </summary>
        Private Sub Initialize()
            Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.DeptHead_1]"
            db.ParametersAdd("@__uid", UserInfoValue.Uid)
            Dim tbl As DataTable = db.GetDataTable("")
            For Each row As DataRow In tbl.Rows
                ' Rows whose eiprc_ismng equals "0" are skipped, so only manager rows reach the
                ' table.
                If row("eiprc_ismng") = "0" Then
                    Continue For
                End If
                Dim deptTayStruct As New DeptHeadStruct(row)
                ' The first row at a level creates its list and later rows append to it. Example:
                ' rows at levels 2, 2 and 3 give key 2 with two entries and key 3 with one, in row
                ' order.
                If HeadHt.Contains(deptTayStruct.Sysdnlevel) Then
                    Dim headHt1 As List(Of DeptHeadStruct) = HeadHt(deptTayStruct.Sysdnlevel)
                    headHt1.Add(deptTayStruct)
                    HeadHt(deptTayStruct.Sysdnlevel) = headHt1
                Else
                    Dim tayStruct As New List(Of DeptHeadStruct)
                    tayStruct.Add(deptTayStruct)
                    HeadHt.Add(deptTayStruct.Sysdnlevel, tayStruct)
                End If

            Next
        End Sub
        ''' <summary>
        ''' Default indexer, so callers write heads(level). An unknown level returns a fresh empty
        ''' list that is not stored. A known level returns the stored list itself, so adding to it
        ''' changes what later lookups at that level see.
        ''' </summary>
        Default Public ReadOnly Property GetHead(ByVal sysdnlevel As Integer) As List(Of DeptHeadStruct)
            Get
                If HeadHt.Contains(sysdnlevel) Then
                    Return HeadHt(sysdnlevel)
                Else
                    Return New List(Of DeptHeadStruct)
                End If
            End Get
        End Property
    End Class
#End Region

    Public MustInherit Class DefaultSignInsertBase
        ''' <summary>
        ''' Read once when the type initializes; GetInstance appends this value to
        ''' DefaultSignInsert_ to find the writer class.
        ''' </summary>
        Private Shared Orgaznize As String = WELVALIA.CommonClass.Param.Current.Application("DefaultSign.DefaultSignInsertOrganize")
        ''' <summary>
        ''' Cache of created writers keyed by the organize value, shared by all callers and guarded
        ''' by the SyncLock in GetInstance; since the key never changes after initialization, it
        ''' holds at most one entry.
        ''' </summary>
        Private Shared Ht As New Hashtable
        Protected Sub New()

        End Sub
        ''' <summary>
        ''' With throwOnError set to True, Type.GetType throws when the organize-specific class is
        ''' missing, and the Catch then falls back to DefaultSignInsert_Standard. The instance is
        ''' created on the first call only, inside the lock, so concurrent first calls cannot both
        ''' add it.
        ''' </summary>
        Public Shared Function GetInstance() As DefaultSignInsertBase
            SyncLock Ht
            If Not (Ht.Contains(Orgaznize)) Then
                Dim type As Type
                Try
                    type = System.Type.GetType("WELVALIA.CommonClass.Flow.EdocUtility.DefaultSignInsert_" & Orgaznize, True)

                Catch ex As Exception
                    type = System.Type.GetType("WELVALIA.CommonClass.Flow.EdocUtility.DefaultSignInsert_Standard", True)
                End Try
                ' Activator.CreateInstance needs a public parameterless constructor; a subclass
                ' without its own constructor gets one implicitly, and it calls the protected base
                ' constructor.
                Ht.Add(Orgaznize, Activator.CreateInstance(type))
            End If
            Return Ht(Orgaznize)
            End SyncLock
        End Function

        Public MustOverride Sub InsertDefaultSign(ByVal applicant As Integer, ByVal chiarManList As ArrayList)
    End Class
    Public Class DefaultSignInsert_Standard
        Inherits DefaultSignInsertBase
        ''' <summary>
        ''' Flags all of the applicant's existing default signs as deleted, then handles six
        ''' patterns in turn. Each pattern gets one master row and one detail row per list entry.
        ''' Within each pattern the first entry gets type 1 and the rest type 0. Example: with list
        ''' {"12","34","56"}, each master gets details (12,1), (34,0) and (56,0), which is eighteen
        ''' detail rows in all. An empty list still writes six masters but no details.
        ''' </summary>
        Public Overrides Sub InsertDefaultSign(ByVal applicant As Integer, ByVal chiarManList As System.Collections.ArrayList)
            ' Must come first: the new masters are written with fdfs_isDelete 0 and would be
            ' flagged too if this ran afterwards.
            Call SetALLDefaultSignDelete(applicant)
            Dim masterid As Integer = WriteVacationDefaultSign(applicant)
            Dim type As Integer = 1
            For Each l As String In chiarManList
                Call WriteVacationDefaultSignDetail(masterid.ToString, l, type)
                type = 0
            Next
            masterid = WriteOverseaDefaultSign(applicant)
            ' Reset before each pattern's loop so every master gets exactly one type-1 detail when
            ' the list is not empty.
            type = 1
            For Each l As String In chiarManList
                Call WriteVacationDefaultSignDetail(masterid.ToString, l, type)
                type = 0
            Next
            masterid = WriteCancelApplSignDefaultSign(applicant)
            type = 1
            For Each l As String In chiarManList
                Call WriteVacationDefaultSignDetail(masterid.ToString, l, type)
                type = 0
            Next
            masterid = WriteOvertimeDefaultSign(applicant)
            type = 1
            For Each l As String In chiarManList
                Call WriteVacationDefaultSignDetail(masterid.ToString, l, type)
                type = 0
            Next
            masterid = WriteForgetSignDefaultSign(applicant)
            type = 1
            For Each l As String In chiarManList
                Call WriteVacationDefaultSignDetail(masterid.ToString, l, type)
                type = 0
            Next
            masterid = WriteTravelDefaultSign(applicant)
            type = 1
            For Each l As String In chiarManList
                Call WriteVacationDefaultSignDetail(masterid.ToString, l, type)
                type = 0
            Next

        End Sub
        ''' <summary>
        ''' Inserts one active master row in which uid serves as both admin and owner, then returns
        ''' its identity. The identity comes from scope_identity in the same batch, so it belongs to
        ''' this insert, and CInt converts the decimal scalar.
        ''' </summary>
        Protected Function WriteVacationDefaultSign(ByVal uid As Integer) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("edoc")
            db.CommandType = CommandType.Text
            db.CommandText = "Insert into flow_defaultSign (fdfs_patternid, fdfs_instord, fdfs_isDelete, fdfs_admin, fdfs_ts, fdfs_uid)" & _
                "values(60, 150, 0, " & uid & ", getdate(), " & uid & ");" & _
                "select scope_identity();"
            Return CInt(db.ExecuteScalar())
        End Function
        ''' <summary>
        ''' Same steps as WriteVacationDefaultSign; only the pattern id written differs.
        ''' </summary>
        Protected Function WriteOvertimeDefaultSign(ByVal uid As Integer) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("edoc")
            db.CommandType = CommandType.Text
            db.CommandText = "Insert into flow_defaultSign (fdfs_patternid, fdfs_instord, fdfs_isDelete, fdfs_admin, fdfs_ts, fdfs_uid)" & _
                "values(19, 150, 0, " & uid & ", getdate(), " & uid & ");" & _
                "select scope_identity();"
            Return CInt(db.ExecuteScalar())
        End Function
        ''' <summary>
        ''' Same steps as WriteVacationDefaultSign with a different pattern id.
        ''' </summary>
        Protected Function WriteCancelApplSignDefaultSign(ByVal uid As Integer) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("edoc")
            db.CommandType = CommandType.Text
            db.CommandText = "Insert into flow_defaultSign (fdfs_patternid, fdfs_instord, fdfs_isDelete, fdfs_admin, fdfs_ts, fdfs_uid)" & _
                "values(54, 150, 0, " & uid & ", getdate(), " & uid & ");" & _
                "select scope_identity();"
            Return CInt(db.ExecuteScalar())
        End Function
        ''' <summary>
        ''' The only Overridable writer here, so an organize-specific subclass can change how this
        ''' one master row is written while reusing the rest.
        ''' </summary>
        Protected Overridable Function WriteOverseaDefaultSign(ByVal uid As Integer) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("edoc")
            db.CommandType = CommandType.Text
            db.CommandText = "Insert into flow_defaultSign (fdfs_patternid, fdfs_instord, fdfs_isDelete, fdfs_admin, fdfs_ts, fdfs_uid)" & _
                "values(61, 150, 0, " & uid & ", getdate(), " & uid & ");" & _
                "select scope_identity();"
            Return CInt(db.ExecuteScalar())
        End Function
        ''' <summary>
        ''' Same steps as WriteVacationDefaultSign with a different pattern id.
        ''' </summary>
        Protected Function WriteForgetSignDefaultSign(ByVal uid As Integer) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("edoc")
            db.CommandType = CommandType.Text
            db.CommandText = "Insert into flow_defaultSign (fdfs_patternid, fdfs_instord, fdfs_isDelete, fdfs_admin, fdfs_ts, fdfs_uid)" & _
                "values(3, 150, 0, " & uid & ", getdate(), " & uid & ");" & _
                "select scope_identity();"
            Return CInt(db.ExecuteScalar())
        End Function
        ''' <summary>
        ''' Same steps as WriteVacationDefaultSign with a different pattern id.
        ''' </summary>
        Protected Function WriteTravelDefaultSign(ByVal uid As Integer) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("edoc")
            db.CommandType = CommandType.Text
            db.CommandText = "Insert into flow_defaultSign (fdfs_patternid, fdfs_instord, fdfs_isDelete, fdfs_admin, fdfs_ts, fdfs_uid)" & _
                "values(57, 150, 0, " & uid & ", getdate(), " & uid & ");" & _
                "select scope_identity();"
            Return CInt(db.ExecuteScalar())
        End Function
        ''' <summary>
        ''' Writes one signer under master did, passing all values as command parameters; did
        ''' arrives as the text form of the id returned by a master writer.
        ''' </summary>
        Protected Sub WriteVacationDefaultSignDetail(ByVal did As String, ByVal duid As String, ByVal type As Integer)
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("edoc")
            db.CommandType = CommandType.Text
            db.CommandText = "Insert into flow_defaultSignDetail (fdfsd_master, fdfsd_uid, fdfsd_type)" & _
                "values(@did, @duid, @type)"
            db.ParametersAdd("@did", did)
            db.ParametersAdd("@duid", duid)
            db.ParametersAdd("@type", type)
            db.ExecuteNonQuery()
        End Sub
        ''' <summary>
        ''' Flags every default sign owned by uid, in every pattern and not only the six rewritten
        ''' here. The rows are kept and marked deleted rather than removed.
        ''' </summary>
        Protected Sub SetALLDefaultSignDelete(ByVal uid As Integer)
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("edoc")
            db.CommandType = CommandType.Text
            db.CommandText = "update flow_defaultSign set fdfs_isDelete = 1 where fdfs_uid=" & uid
            db.ExecuteNonQuery()
        End Sub
    End Class

End Namespace
