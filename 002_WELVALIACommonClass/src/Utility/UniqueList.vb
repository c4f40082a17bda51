Namespace Utility
    Public Class UniqueList
        Private m_ArrayList As New ArrayList

        ''' <summary>
        ''' Duplicates are skipped using ArrayList.Contains, which is a linear scan with
        ''' case-sensitive string equality, so "a" and "A" are both kept.
        ''' </summary>
        Public Sub AddParam(ByVal id As String)
            If m_ArrayList.Contains(id) Then

            Else
                m_ArrayList.Add(id)
            End If
        End Sub

        ''' <summary>
        ''' Produces one "id" attribute entry per stored value, in the order the values were first
        ''' added.
        ''' </summary>
        Public ReadOnly Property InnerXml() As String
            Get
                Dim XPar As New XmlParameter("root")
                Dim str As String
                For Each str In m_ArrayList
                    XPar.AddParam()
                    XPar.AddParamValue("id", str, XmlParameterElementMode.Attribute)
                Next
                Return XPar.InnerXml
            End Get
        End Property

#Region "測試是否需要 AddParam前先檢查key_id list 如果已有則不用再增加"

        Public ReadOnly Property Count() As Integer
            Get
                Return m_ArrayList.Count
            End Get
        End Property


#End Region

    End Class
End Namespace
