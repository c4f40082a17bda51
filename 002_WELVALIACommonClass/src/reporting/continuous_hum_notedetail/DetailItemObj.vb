' Adapts a dayoff.range.DetailItem to IDetail so ContinuousObj can group it: date and minutes come
' from the item, while uid and the day's minute quota come from SetRow. SetRow has to run before
' Dated or Total is read, since both read the stored item.
Namespace reporting.continuous_hum_notedetail
    Public Class DetailItemObj
        Implements IDetail
        Private Row As WELVALIA.CommonClass.dayoff.range.DetailItem
        Private UidVal As Integer
        Private DayMinsVal As Integer

        Public Sub SetRow(ByVal row As WELVALIA.CommonClass.dayoff.range.DetailItem, ByVal uid As Integer, ByVal dayMins As Integer)
            Me.Row = row
            UidVal = uid
            DayMinsVal = dayMins
        End Sub

        Public ReadOnly Property DayMins() As Integer Implements continuous_hum_notedetail.IDetail.DayMins
            Get
                Return DayMinsVal
            End Get
        End Property

        Public ReadOnly Property Uid() As Integer Implements continuous_hum_notedetail.IDetail.Uid
            Get
                Return UidVal
            End Get
        End Property

        Public ReadOnly Property Dated() As Date Implements continuous_hum_notedetail.IDetail.Dated
            Get
                Return Row.dated
            End Get
        End Property

        Public ReadOnly Property NoteId() As Integer Implements continuous_hum_notedetail.IDetail.NoteId
            Get
                ' Every such row reports note id -1, so each day built from these rows holds only
                ' -1 in its note list, and FindGroup(-1) matches the first group that contains any
                ' of these days.
                Return -1
            End Get
        End Property

        Public ReadOnly Property Total() As Integer Implements continuous_hum_notedetail.IDetail.Total
            Get
                Return Row.total
            End Get
        End Property
    End Class
End Namespace
