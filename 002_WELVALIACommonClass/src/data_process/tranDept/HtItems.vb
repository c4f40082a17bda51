' Keeps the first node added under each key. A later node with the same key is handed to that
' first node through SetDuplicated, so only first nodes appear in Keys.
Imports Microsoft.VisualBasic

Namespace data_process.tranDept
Public Class HtItems
    Private ht As Hashtable
    Public Sub New()
        ht = New Hashtable()
    End Sub
    Public Sub AddItem(ByVal key As String, ByVal obj As DeptNodeBase)
        If ht.ContainsKey(key) = True Then
            Items(key).SetDuplicated(obj)
        Else
            ht.Add(key, obj)
        End If
    End Sub
    ''' <summary>
    ''' Looks up the node for depid, then the node keyed by its Parent value; returns Nothing if
    ''' either is missing.
    ''' </summary>
    ReadOnly Property Parent(ByVal depid As String) As DeptNodeBase
        Get
            If ht.ContainsKey(depid) = True Then
                Return Items(Items(depid).Parent)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ReadOnly Property Items(ByVal key As String) As DeptNodeBase
        Get
            If ht.ContainsKey(key) = True Then
                Return ht(key)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ReadOnly Property Keys() As ICollection
        Get
            Return ht.Keys
        End Get
    End Property
End Class
End Namespace
