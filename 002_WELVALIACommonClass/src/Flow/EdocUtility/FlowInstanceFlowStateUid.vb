' Loads and maintains the per-signer state rows of one flow instance, keyed by a document id and
' an instance order, through stored procedures on the edoc connection. The constructor fetches the
' rows once into a DataTable, and List wraps each row in a FlowInstanceFlowStateUidStruct every
' time it is read. A struct built without a row collects values that Add sends to the insert
' procedure. A struct built from a row reads its columns directly and can delete itself by serial.
' The table is filled only in the constructor, so List shows the rows as they were when the object
' was created.
Imports WELVALIA.CommonClass.Flow.EdocUtility

Namespace Flow.EdocUtility
    Public Class FlowInstanceFlowStateUid
        Private DidValue As Integer
        Private InstordValue As Integer

        ''' <summary>
        ''' Filled once by Initialize. Every List access reads from it.
        ''' </summary>
        Private FlowStateUidDatatable As DataTable

        Public Sub New(ByVal did As Integer, ByVal instord As Integer)
            DidValue = did
            InstordValue = instord

            ' Both key fields must be assigned before this call because Initialize sends them as
            ' procedure parameters, so constructing the object already costs a database round
            ' trip.
            Initialize()
        End Sub

        Private Sub Initialize()
            Dim command As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            command.NewCommand("edoc")
            command.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowInstanceFlowStateUid_1]"
            command.CommandType = CommandType.StoredProcedure
            command.ParametersAdd("@__did", DidValue)
            command.ParametersAdd("@__instord", InstordValue)
            ' The returned table replaces the cached one. The argument passed to GetDataTable is
            ' an empty name.
            FlowStateUidDatatable = command.GetDataTable("")

        End Sub

        ''' <summary>
        ''' Each access builds a new list of new wrappers over the same DataRow objects. Adding or
        ''' removing items in a returned list therefore does not carry over to the next call.
        ''' </summary>
        Public ReadOnly Property List() As List(Of FlowInstanceFlowStateUidStruct)
            Get
                Dim dtableList As New List(Of FlowInstanceFlowStateUidStruct)

                For Each drow As DataRow In FlowStateUidDatatable.Rows
                    dtableList.Add(New FlowInstanceFlowStateUidStruct(drow))
                Next

                Return dtableList
            End Get
        End Property

        ''' <summary>
        ''' Inserts one state row from the struct's property values. For a row-backed struct, those
        ''' values come from its row's columns rather than from anything set on it. Returns True
        ''' only when the scalar result is above zero: 1 gives True, 0 gives False. The loaded table
        ''' is left unchanged.
        ''' </summary>
        Public Function Add(ByVal fifsus As FlowInstanceFlowStateUidStruct) As Boolean
            Dim command As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            command.NewCommand("edoc")
            command.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowInstanceFlowStateUid_2]"
            command.CommandType = CommandType.StoredProcedure
            command.ParametersAdd("@__fsu_did", fifsus.Did)
            command.ParametersAdd("@__fsu_instord", fifsus.Instord)
            command.ParametersAdd("@__fsu_uid", fifsus.Uid)
            command.ParametersAdd("@__fsu_ouid", fifsus.OUid)
            command.ParametersAdd("@__fsu_signtype", fifsus.SignType)
            command.ParametersAdd("@__fsu_osigntype", fifsus.OSignType)
            command.ParametersAdd("@__fsu_actionid", fifsus.ActionId)
            command.ParametersAdd("@__fsu_signname", fifsus.SignName)
            command.ParametersAdd("@__fsu_content", fifsus.Content)
            command.ParametersAdd("@__fsu_addts", fifsus.Addts)
            command.ParametersAdd("@__fsu_roleid", fifsus.RoleId)
            command.ParametersAdd("@__fsu_applicantRoleId", fifsus.ApplicantRoleId)
            If command.ExecuteScalar > 0 Then Return True Else Return False
        End Function

        ''' <summary>
        ''' Deletes each loaded row whose serial matches the given struct's serial, using that row's
        ''' own Delete. It stops with False at the first delete that fails. When no loaded row
        ''' matches, nothing is deleted and the result is still True. The given struct must be
        ''' row-backed, because Serial reads only from the row.
        ''' </summary>
        Public Function Delete(ByVal fifsus As FlowInstanceFlowStateUidStruct) As Boolean
            For Each fifsusItem As FlowInstanceFlowStateUidStruct In List()
                If fifsusItem.Serial = fifsus.Serial Then
                    If Not fifsusItem.Delete() Then
                        Return False
                    End If
                    List.Remove(fifsusItem)
                End If
            Next
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Holds one state row. It is either backed by a DataRow from the loaded table or filled
    ''' through setters for a new insert.
    ''' </summary>
    Public Class FlowInstanceFlowStateUidStruct
        ''' <summary>
        ''' When a row is attached, each getter below reads the matching fsu_ column from it and
        ''' ignores the private backing field.
        ''' </summary>
        Private RowValue As DataRow

        Private DidValue As Integer
        Private InstordValue As Integer
        Private UidValue As Integer
        Private OUidValue As Integer
        Private SignTypeValue As Integer = 0 'enumSignType.Sign
        Private OSignTypeValue As Integer = 0 'enumSignType.Sign
        Private ActionIdValue As Integer = -1  '-1表示不设置
        Private SignNameValue As String = ""
        Private ContentValue As String = ""
        ''' <summary>
        ''' Now is taken when the struct is created, so a row inserted later carries the creation
        ''' time unless Addts is set.
        ''' </summary>
        Private AddtsValue As Date = Now
        Private RoleIdValue As Integer = 0
        Private ApplicantRoleIdValue As Integer = 0

        Public Sub New()

        End Sub

        ''' <summary>
        ''' After this, getters return the row's column values. Setters still change only the
        ''' backing fields, so set values are not returned.
        ''' </summary>
        Public Sub New(ByVal row As DataRow)
            RowValue = row
        End Sub

        Public Property Did() As Integer
            Get
                ' The column object is converted implicitly to the property type, which needs a
                ' non-null value in the column.
                If RowValue IsNot Nothing Then Return RowValue("fsu_did") Else Return DidValue
            End Get
            Set(ByVal value As Integer)
                DidValue = value
            End Set
        End Property

        Public Property Instord() As Integer
            Get
                If RowValue IsNot Nothing Then Return RowValue("fsu_instord") Else Return InstordValue
            End Get
            Set(ByVal value As Integer)
                InstordValue = value
            End Set
        End Property

        Public Property Uid() As Integer
            Get
                If RowValue IsNot Nothing Then Return RowValue("fsu_uid") Else Return UidValue
            End Get
            Set(ByVal value As Integer)
                UidValue = value
            End Set
        End Property

        Public Property OUid() As Integer
            Get
                If RowValue IsNot Nothing Then Return RowValue("fsu_ouid") Else Return OUidValue
            End Get
            Set(ByVal value As Integer)
                OUidValue = value
            End Set
        End Property

        Public Property SignType() As Integer
            Get
                If RowValue IsNot Nothing Then Return RowValue("fsu_signtype") Else Return SignTypeValue
            End Get
            Set(ByVal value As Integer)
                SignTypeValue = value
            End Set
        End Property

        Public Property OSignType() As Integer
            Get
                If RowValue IsNot Nothing Then Return RowValue("fsu_osigntype") Else Return OSignTypeValue
            End Get
            Set(ByVal value As Integer)
                OSignTypeValue = value
            End Set
        End Property

        Public Property ActionId() As Integer
            Get
                If RowValue IsNot Nothing Then Return RowValue("fsu_actionid") Else Return ActionIdValue
            End Get
            Set(ByVal value As Integer)
                ActionIdValue = value
            End Set
        End Property

        Public Property SignName() As String
            Get
                If RowValue IsNot Nothing Then Return RowValue("fsu_signname") Else Return SignNameValue
            End Get
            Set(ByVal value As String)
                SignNameValue = value
            End Set
        End Property

        Public Property Content() As String
            Get
                If RowValue IsNot Nothing Then Return RowValue("fsu_content") Else Return ContentValue
            End Get
            Set(ByVal value As String)
                ContentValue = value
            End Set
        End Property

        Public Property Addts() As DateTime
            Get
                If RowValue IsNot Nothing Then Return RowValue("fsu_addts") Else Return AddtsValue
            End Get
            Set(ByVal value As DateTime)
                AddtsValue = value
            End Set
        End Property

        Public Property RoleId() As Integer
            Get
                If RowValue IsNot Nothing Then Return RowValue("fsu_roleid") Else Return RoleIdValue
            End Get
            Set(ByVal value As Integer)
                RoleIdValue = value
            End Set
        End Property

        Public Property ApplicantRoleId() As Integer
            Get
                If RowValue IsNot Nothing Then Return RowValue("fsu_applicantRoleId") Else Return ApplicantRoleIdValue
            End Get
            Set(ByVal value As Integer)
                ApplicantRoleIdValue = value
            End Set
        End Property

        ''' <summary>
        ''' Exists only for row-backed structs; there is no backing field to fall back on.
        ''' </summary>
        Public ReadOnly Property Serial() As Integer
            Get
                Return RowValue("fsu_serial")
            End Get
        End Property

        Public ReadOnly Property FillTime() As Date
            Get
                ' A null fsu_ftime is mapped to TimeCalculate.NullDateTime, so callers always
                ' receive a Date.
                If RowValue("fsu_ftime") IsNot DBNull.Value Then Return RowValue("fsu_ftime") Else Return WELVALIA.CommonClass.Utility.TimeCalculate.NullDateTime
            End Get
        End Property

        ''' <summary>
        ''' Writes the serial to the cron debug log before calling the delete procedure. Returns
        ''' True only when the scalar result is above zero.
        ''' </summary>
        Public Function Delete() As Boolean
            WELVALIA.CommonClass.Cron.CronUtility.DebugLog("FlowInstanceFlowStateUidStruct.Delete", "Delete fsu_serial=" & Serial.ToString)

            Dim command As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            command.NewCommand("edoc")
            command.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowInstanceFlowStateUidStruct_1]"
            command.CommandType = CommandType.StoredProcedure
            command.ParametersAdd("@__fsu_serial", Serial)
            If command.ExecuteScalar > 0 Then Return True Else Return False
        End Function
    End Class
End Namespace
