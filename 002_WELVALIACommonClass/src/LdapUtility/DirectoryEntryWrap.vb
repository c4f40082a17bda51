' Wraps one directory entry so callers can read and write its attributes as plain strings, and can
' add children to it, rename, move, delete and commit it. LdapWrap reuses a single wrapper for its
' search results by calling SetDirectoryEntry.
Namespace LdapUtility

Public Class DirectoryEntryWrap
    Private m_DirectoryEntry As DirectoryServices.DirectoryEntry

    ''' <summary>
    ''' This leaves no entry set, so SetDirectoryEntry must run before any other member is used.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal directoryEntry As DirectoryServices.DirectoryEntry)
        MyBase.New()
        m_DirectoryEntry = directoryEntry
    End Sub

    Public Sub SetDirectoryEntry(ByVal directoryEntry As DirectoryServices.DirectoryEntry)
        m_DirectoryEntry = directoryEntry
    End Sub

    ''' <summary>
    ''' The getter returns only the first value of a multi-valued attribute, or "" when the
    ''' attribute is absent. The setter overwrites an existing value and otherwise adds one.
    ''' </summary>
    Default Property Properties(ByVal propertyName As String) As String
        Set(ByVal Value As String)
            If (m_DirectoryEntry.Properties.Contains(propertyName)) Then
                m_DirectoryEntry.Properties(propertyName).Value = Value
            Else
                m_DirectoryEntry.Properties(propertyName).Add(Value)
            End If
        End Set
        Get
            If (m_DirectoryEntry.Properties.Contains(propertyName)) Then
                Return m_DirectoryEntry.Properties(propertyName).Item(0).ToString
            End If
            Return ""
        End Get
    End Property

    Public Function AddChildren(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntryWrap
        Return New DirectoryEntryWrap(m_DirectoryEntry.Children.Add(name, schemaClassName))
    End Function

    ''' <summary>
    ''' Besides committing, this also closes the underlying entry.
    ''' </summary>
    Public Sub CommitChanges()
        m_DirectoryEntry.CommitChanges()
        m_DirectoryEntry.Close()
    End Sub

    Public Sub Rename(ByVal newName As String)
        m_DirectoryEntry.Rename(newName)
    End Sub

    Public Sub MoveTo(ByVal newParent As DirectoryServices.DirectoryEntry)
        m_DirectoryEntry.MoveTo(newParent)
    End Sub

    ''' <summary>
    ''' Binds to the new parent through an LdapWrap rooted at that DN. The parent is disposed in
    ''' Finally, even when MoveTo throws.
    ''' </summary>
    Public Sub MoveTo(ByVal newParentDn As String)
        Dim l As LdapWrap = New LdapWrap(newParentDn)
        Dim parent As DirectoryServices.DirectoryEntry = Nothing
        Try
            parent = l.DirectoryEntry
            m_DirectoryEntry.MoveTo(parent)
        Finally
            If parent IsNot Nothing Then
                parent.Dispose()
            End If
        End Try
    End Sub

    Public Sub DeleteTree()
        m_DirectoryEntry.DeleteTree()
    End Sub
End Class

End Namespace
