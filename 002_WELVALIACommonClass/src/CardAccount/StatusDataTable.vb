' Collects card status rows in an in-memory table of four text columns and exposes the first and
' last card ids. NewRow must be called before writing through Current or the default property,
' because writes go to the most recently added row.
Namespace CardAccount
    Public Class StatusDataTable
        Private m_dt As DataTable
        Private m_row As DataRow
        Sub New()
            m_dt = New DataTable
            m_dt.Columns.Add("depname")
            m_dt.Columns.Add("name")
            m_dt.Columns.Add("cardid")
            m_dt.Columns.Add("status")
        End Sub

        Public Sub NewRow()
            m_row = m_dt.NewRow()
            m_dt.Rows.Add(m_row)
        End Sub

        Public ReadOnly Property Current() As DataRow
            Get
                If m_row Is Nothing Then
                    Throw New Exception("須先執行NewRow()")
                End If
                Return m_row
            End Get
        End Property

        ''' <summary>
        ''' FromCardid reads the first row and ToCardid the last, so both need at least one row to
        ''' exist.
        ''' </summary>
        Public ReadOnly Property FromCardid() As String
            Get
                Return m_dt.Rows(0).Item("cardid")
            End Get
        End Property
        Public ReadOnly Property ToCardid() As String
            Get
                Return m_dt.Rows(Me.Count - 1).Item("cardid")
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return m_dt.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' The enum value is cast to a column position, so its numbers must follow the
        ''' constructor's order: depname 0, name 1, cardid 2, status 3.
        ''' </summary>
        Default Public WriteOnly Property CurrentColumn(ByVal index As Columns) As String
            Set(ByVal value As String)
                Current(CInt(index)) = value
            End Set
        End Property

        Public ReadOnly Property DataTable() As DataTable
            Get
                Return m_dt
            End Get
        End Property
    End Class
End Namespace
