' Imports a batch of rows returned by a stored procedure as notes through HumNoteUtility, then
' clears that batch with a second procedure. The DbHtItems constructor loads the rows, adds an
' empty process_status column, and passes each row in turn to a single DbHumNoteNode it reuses for
' the whole batch. The node must get Initialize(row) before InsertData, because every field it
' writes is read from the current row. The node's workid-to-uid cache lives as long as the node,
' so a workid shared by many rows is looked up only once.
Imports System.Data
Imports WELVALIA.CommonClass.Db, System.IO
Imports WELVALIA.CommonClass.PeopleLdap
Imports WELVALIA.CommonClass.Flow.EdocUtility
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.dayoff.range
Namespace data_process.TranHumNote
Public Class DbHtItems
    Private m_DtResult As DataTable
    Private m_DbHumNoteNode As DbHumNoteNode

    Public ReadOnly Property ResultDataTable() As DataTable
        Get
            Return Me.m_DtResult
        End Get
    End Property

    ''' <summary>
    ''' Sets process_status on the first row whose eiptp_id equals id and stops there; if no row
    ''' matches, the table is left unchanged. It relies on the column that ProcessData adds.
    ''' </summary>
    Private Sub DataTableStatus(ByVal id As String, ByVal status As String)
        For Each row As DataRow In m_DtResult.Rows
            If row("eiptp_id") = id Then
                row("process_status") = status
                Exit For
            End If
        Next
    End Sub


    ''' <summary>
    ''' Runs procedure _1 on the WELVALIA connection and returns its rows; the constructor treats
    ''' these as the records to import.
    ''' </summary>
    Public Shared Function GetNormalDataTable() As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "[WELVALIA.CommonClass.data_process.TranHumNote.DbHtItems_1]"
        db.CommandType = CommandType.StoredProcedure
        Return db.GetDataTable("")
    End Function
    Public Shared Function GetAbNormalDataTable() As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "[WELVALIA.CommonClass.data_process.TranHumNote.DbHtItems_2]"
        db.CommandType = CommandType.StoredProcedure
        Return db.GetDataTable("")
    End Function
    ''' <summary>
    ''' Runs procedure _3 with no parameters. The constructor calls it only after every row has been
    ''' inserted.
    ''' </summary>
    Public Shared Sub DeleteNormalData()
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "[WELVALIA.CommonClass.data_process.TranHumNote.DbHtItems_3]"
        db.CommandType = CommandType.StoredProcedure
        db.ExecuteNonQuery()
    End Sub
    Public Shared Sub DeleteAbNormalData()
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "[WELVALIA.CommonClass.data_process.TranHumNote.DbHtItems_4]"
        db.CommandType = CommandType.StoredProcedure
        db.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' The order matters: if any insert throws, DeleteNormalData is never reached, so the loaded
    ''' rows stay in place. uid is recorded as the admin on every note, not as the note's owner.
    ''' </summary>
    Public Sub New(ByVal uid As Integer)
        m_DbHumNoteNode = New DbHumNoteNode(uid)
        Me.ProcessData()
        DeleteNormalData()
    End Sub

    ''' <summary>
    ''' The added process_status column is empty on every row until DataTableStatus sets it.
    ''' </summary>
    Private Sub ProcessData()
        m_DtResult = DbHtItems.GetNormalDataTable()
        m_DtResult.Columns.Add("process_status")
        For Each row As DataRow In m_DtResult.Rows
            m_DbHumNoteNode.Initialize(row)
            m_DbHumNoteNode.InsertData()
        Next
    End Sub

End Class

Public Class DbHumNoteNode

    Private m_Row As DataRow
    ''' <summary>
    ''' Caches workid to uid. Each InsertData reads Uid twice, and every read after the first comes
    ''' from this table.
    ''' </summary>
    Private m_UidMap As Hashtable = New Hashtable()
    Private m_Uid As Integer
    Private m_NoteDetail As NoteDetail
    Private m_NoteStruct As HumNoteStruct = New HumNoteStruct()

    Public Sub New(ByVal uid As Integer)
        m_Uid = uid
    End Sub

    Public Sub Initialize(ByVal row As DataRow)
        m_Row = row
    End Sub

    ''' <summary>
    ''' Builds both the detail and the struct from the current row. sd and ed keep only the date
    ''' part, while st and et keep only the time; a start at 08:30 gives st "08:30", and sd is that
    ''' day at midnight. verify is fixed at 4, and filltime is the time of the call.
    ''' </summary>
    Public Sub InsertData()
        m_NoteDetail = New NoteDetail(Nothing, Uid, Sdatetime, Edatetime, True, False, 0, Vaid)
        m_NoteStruct.Initialize()
        m_NoteStruct.fid = 0
        m_NoteStruct.uid = Uid
        m_NoteStruct.vaid = Vaid
        m_NoteStruct.sd = Me.Sdatetime.Date
        m_NoteStruct.ed = Me.Edatetime.Date
        m_NoteStruct.sdatetime = Me.Sdatetime
        m_NoteStruct.edatetime = Me.Edatetime
        m_NoteStruct.st = Me.Sdatetime.ToString("HH:mm")
        m_NoteStruct.et = Me.Edatetime.ToString("HH:mm")
        m_NoteStruct.total = Me.Total
        m_NoteStruct.verify = 4
        m_NoteStruct.memo = "p2k import"
        m_NoteStruct.admin = Me.m_Uid
        m_NoteStruct.filltime = System.DateTime.Now
        HumNoteUtility.InsertHumNote(m_NoteStruct, m_NoteDetail)
    End Sub

    ''' <summary>
    ''' Hashtable lookups return Object, so the cached value is converted to Integer on return.
    ''' </summary>
    Private ReadOnly Property WorkidToUid(ByVal workid As String) As Integer
        Get
            If m_UidMap.Contains(workid) = False Then
                m_UidMap.Add(workid, PeopleLdapUtility.GetUidFromWorkid(workid))
            End If
            Return m_UidMap(workid)
        End Get
    End Property

    'eipth_workid
    Public ReadOnly Property Workid() As String
        Get
            Return m_Row("eipth_workid")
        End Get
    End Property
    Public ReadOnly Property Uid() As Integer
        Get
            Return Me.WorkidToUid(Me.Workid)
        End Get
    End Property
    ''' <summary>
    ''' The conversion from the row value throws InvalidCastException if the column holds DBNull;
    ''' the same holds for Edatetime, Total and Vaid.
    ''' </summary>
    Public ReadOnly Property Sdatetime() As Date
        Get
            Return m_Row("eipth_sdatetime")
        End Get
    End Property
    Public ReadOnly Property Edatetime() As Date
        Get
            Return m_Row("eipth_edatetime")
        End Get
    End Property
    Public ReadOnly Property Total() As Integer
        Get
            Return m_Row("eipth_total")
        End Get
    End Property
    Public ReadOnly Property Vaid() As Integer
        Get
            Return m_Row("eipth_vaid")
        End Get
    End Property

End Class
End Namespace
