' Groups inventory entries by user id: AddItem creates an InventoryItem the first time a uid
' appears, then appends a struct that InventoryUtility builds, and the indexer throws
' KeyNotFoundException for an unknown uid.
Imports System.Collections.Generic
Imports WELVALIA.CommonClass.Utility.EZFn

Namespace Overtime.OvertimeInventory
Public Class InventoryHolder

    Private m_UserDictionary As New Dictionary(Of Integer, InventoryItem)
    Private m_InventoryUtility As New InventoryUtility

    Default Public ReadOnly Property Items(ByVal uid As Integer) As InventoryItem
        Get
            Return m_UserDictionary(uid)
        End Get
    End Property

    Public ReadOnly Property Keys() As Dictionary(Of Integer, InventoryItem).KeyCollection
        Get
            Return m_UserDictionary.Keys
        End Get
    End Property

    Public Sub AddItem(ByVal uid As Integer, ByVal targetDate As DateTime, ByVal addat As Integer)
        If Not m_UserDictionary.ContainsKey(uid) Then
            m_UserDictionary.Add(uid, New InventoryItem(uid))
        End If

        ' TotalHours is read before the new struct is added, so each struct is built from the
        ' hours already accumulated for that user.
        m_UserDictionary(uid).AddItem(m_InventoryUtility.GetInventoryStruct(uid, targetDate, addat, m_UserDictionary(uid).TotalHours))
    End Sub

End Class
End Namespace
