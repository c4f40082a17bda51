' Reads IDetail values from a DataRow by fixed column names, converting each to Date or Integer
' implicitly on read. SetRow has to come first, and the row is kept by reference, so later edits
' to it show through.
Namespace reporting.continuous_hum_notedetail
    Public Class DetailObj
        Implements IDetail

        Private Row As DataRow

        Public Sub SetRow(ByVal row As DataRow)
            Me.Row = row
        End Sub

        Public ReadOnly Property Dated() As Date Implements continuous_hum_notedetail.IDetail.Dated
            Get
                Return Row.Item("humnd_date")
            End Get
        End Property

        Public ReadOnly Property DayMins() As Integer Implements continuous_hum_notedetail.IDetail.DayMins
            Get
                ' This column has a different prefix from the other four, so the source row must
                ' carry both sets of columns.
                Return Row.Item("humnt_dayMins")
            End Get
        End Property

        Public ReadOnly Property NoteId() As Integer Implements continuous_hum_notedetail.IDetail.NoteId
            Get
                Return Row.Item("humnd_noteid")
            End Get
        End Property

        Public ReadOnly Property Total() As Integer Implements continuous_hum_notedetail.IDetail.Total
            Get
                Return Row.Item("humnd_total")
            End Get
        End Property

        Public ReadOnly Property Uid() As Integer Implements continuous_hum_notedetail.IDetail.Uid
            Get
                Return Row.Item("humnd_uid")
            End Get
        End Property
    End Class
End Namespace
