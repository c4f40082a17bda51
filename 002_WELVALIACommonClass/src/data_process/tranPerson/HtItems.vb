' Keys person nodes by string; when a key repeats, the first node stays in the table and the later
' one is handed to it through SetDuplicated.
Namespace data_process.tranPerson
    Public Class HtItems

        Dim ht As Hashtable = New Hashtable

        Public Sub AddItem(ByVal key As String, ByVal obj As PersonNodeBase)
            If ht.ContainsKey(key) Then
                '重複
                Items(key).SetDuplicated(obj)
            Else
                ht.Add(key, obj)
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing for an unknown key instead of throwing.
        ''' </summary>
        Default Public ReadOnly Property Items(ByVal key As String) As PersonNodeBase
            Get
                If ht.ContainsKey(key) Then
                    Return ht.Item(key)
                End If
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Keys() As ICollection
            Get
                Return ht.Keys
            End Get
        End Property

    End Class
End Namespace
