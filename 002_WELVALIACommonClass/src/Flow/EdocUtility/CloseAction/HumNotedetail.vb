' Reads the leave-note detail rows for one document id and exposes them through Count and a
' default indexer. Each row is read through one reusable NoteDetailData view, whose properties map
' its columns to typed values.
Imports System.web

Imports WELVALIA.CommonClass.Db

Namespace Flow.EdocUtility.CloseAction

''' <summary>
''' Leave note detail rows for one did, read from the "humanly" connection once in the constructor.
''' Count and Item reflect that snapshot.
''' </summary>
Public Class HumNotedetail
    Private m_Did As Integer
    Private m_DetailData As NoteDetailData
    ''' <summary>
    ''' Holds the snapshot that Count and Item read from; it is never refreshed after construction.
    ''' </summary>
    Private m_Dt As DataTable
    Public ReadOnly Property Did() As Integer
        Get
            Return m_Did
        End Get
    End Property

    Public Sub New(ByVal did As Integer)
        m_Did = did
        m_DetailData = New NoteDetailData
        QueryData()
    End Sub

    Private Sub QueryData()
        Dim database As GenericDb = GenericDb.GetDbInstance
        database.NewCommand("humanly")
        database.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.HumNotedetail_1]"
        database.CommandType = Data.CommandType.StoredProcedure
        database.ParametersAdd("@__did", m_Did)

        m_Dt = database.GetDataTable("")
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Dt.Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the same NoteDetailData object every time, re-pointed at the requested row, so a
    ''' result kept from an earlier call changes when Item is called again. An index outside
    ''' 0..Count-1 throws from the Rows collection.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As NoteDetailData
        Get
            m_DetailData.Row = m_Dt.Rows(index)
            Return m_DetailData
        End Get
    End Property
End Class

''' <summary>
''' Wraps a single DataRow; the Row property must be set before any getter is read, otherwise m_Row
''' is Nothing and the getter throws.
''' </summary>
Public Class NoteDetailData
    Private m_Row As DataRow
    Public WriteOnly Property Row() As DataRow
        Set(ByVal value As DataRow)
            m_Row = value
        End Set
    End Property

    Public ReadOnly Property Uid() As Integer
        Get
            Return m_Row("humnd_uid")
        End Get
    End Property

    Public ReadOnly Property Vaid() As Integer
        Get
            Return m_Row("humnd_vaid")
        End Get
    End Property

    Public ReadOnly Property Noteid() As Integer
        Get
            Return m_Row("humnd_noteid")
        End Get
    End Property

    Public ReadOnly Property Dated() As DateTime
        Get
            Return m_Row("humnd_date")
        End Get
    End Property

    Public ReadOnly Property Origin() As Integer
        Get
            Return m_Row("humnt_origin")
        End Get
    End Property

    Public ReadOnly Property Verify() As Integer
        Get
            Return m_Row("humnt_verify")
        End Get
    End Property

    ''' <summary>
    ''' True only when the column value equals "1"; any other value gives False.
    ''' </summary>
    Public ReadOnly Property IsVac() As Boolean
        Get
            If (m_Row("humva_isvac") = "1") Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
End Class

End Namespace
