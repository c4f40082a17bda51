Namespace setting
    ''' <summary>
    ''' The leave rules (HumRule) of one post, in the order of their rows (humru_type ascending, as
    ''' CalRestdays expects).
    ''' </summary>
    Public Class SpecificHumRules
        Private m_Postid As Integer
        Private rules As New ArrayList

        Public Sub New(ByVal postid As Integer)
            m_Postid = postid
        End Sub

        Public Sub AddRule(ByVal row As DataRow)
            rules.Add(New HumRule(row))
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return rules.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As HumRule
            Get
                Return CType(rules(index), HumRule)
            End Get
        End Property
    End Class
End Namespace
