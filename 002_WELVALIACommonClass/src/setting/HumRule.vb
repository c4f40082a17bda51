' Wraps one rule row read-only and converts the humru_type, humru_days and humru_limit columns to
' Integer on every read, so a DBNull value fails when it is read, not at construction.
Imports WELVALIA.CommonClassLocale
Namespace setting
    Public Class HumRule
        Private row As DataRow
        Public Sub New(ByVal row As DataRow)
            Me.row = row
        End Sub

        Public ReadOnly Property Type() As Integer
            Get
                Return row.Item("humru_type")
            End Get
        End Property

        Public ReadOnly Property Days() As Integer
            Get
                Return row.Item("humru_days")
            End Get
        End Property

        Public ReadOnly Property Limit() As Integer
            Get
                Return row.Item("humru_limit")
            End Get
        End Property
    End Class
End Namespace
