' Runs directory searches against the server and credentials named in application settings. The
' constructor roots a subtree search at baseDn, Filter and ResultFileds shape the search, and
' FindOne or FindAll runs it. Results come back through one shared DirectoryEntryWrap: FindOne
' points it at the match, and the indexer repoints it when the index changes. A wrapper taken for
' an earlier index is therefore the same object and now refers to the newer entry. Count and the
' indexer need FindAll to have run first.
Imports WELVALIA.CommonClass.Param

Namespace LdapUtility

Public Class LdapWrap
    Private m_Searcher As DirectoryServices.DirectorySearcher = New DirectoryServices.DirectorySearcher
    Private m_SearchResult As DirectoryServices.SearchResult
    Private m_SearchResultCollection As DirectoryServices.SearchResultCollection
    ''' <summary>
    ''' -1 means no entry is loaded yet. Each search resets it, so the next indexer call always
    ''' loads afresh.
    ''' </summary>
    Private m_CurrentIndex As Integer = -1
    Private m_DirectoryEntryWrap As DirectoryEntryWrap = New DirectoryEntryWrap

    Public Shared ReadOnly Property LdapServer() As String
        Get
            Return Current.Application("Ldap.Server")
        End Get
    End Property

    Public Shared ReadOnly Property LdapUserName() As String
        Get
            Return Current.Application("Ldap.UserName")
        End Get
    End Property

    Public Shared ReadOnly Property LdapPassword() As String
        Get
            Return Current.Application("Ldap.Password")
        End Get
    End Property

    Public Sub New(ByVal baseDn As String)
        MyBase.New()
        m_Searcher.SearchRoot = New DirectoryServices.DirectoryEntry("LDAP://" & LdapServer & "/" & baseDn, LdapUserName, LdapPassword, System.DirectoryServices.AuthenticationTypes.Secure)
        m_Searcher.SearchScope = DirectoryServices.SearchScope.Subtree
    End Sub

    ReadOnly Property DirectoryEntry() As DirectoryServices.DirectoryEntry
        Get
            Return m_Searcher.SearchRoot
        End Get
    End Property


    WriteOnly Property ResultFileds() As String()
        Set(ByVal Value As String())
            ' AddRange appends, so setting this twice adds both sets of fields to the search.
            m_Searcher.PropertiesToLoad.AddRange(Value)
        End Set
    End Property

    WriteOnly Property Filter() As String
        Set(ByVal Value As String)
            m_Searcher.Filter = Value
        End Set
    End Property

    Public Sub FindOne()
        ' FindOne returns Nothing when there is no match. The shared wrapper then keeps its
        ' previous entry, so check IfFoundOne first.
        m_SearchResult = m_Searcher.FindOne
        m_CurrentIndex = -1
        If Not m_SearchResult Is Nothing Then
            m_DirectoryEntryWrap.SetDirectoryEntry(m_SearchResult.GetDirectoryEntry)
        End If
    End Sub

    Public ReadOnly Property IfFoundOne() As Boolean
        Get
            If Not m_SearchResult Is Nothing Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public Sub FindAll()
        If Not m_SearchResultCollection Is Nothing Then
            ' The previous collection is disposed before it is replaced.
            m_SearchResultCollection.Dispose()
        End If
        m_SearchResultCollection = m_Searcher.FindAll
        m_CurrentIndex = -1
    End Sub

    ReadOnly Property Count() As Integer
        Get
            Return m_SearchResultCollection.Count
        End Get
    End Property

    ''' <summary>
    ''' Items(2) called twice loads the entry once, but Items(3) repoints the same wrapper that
    ''' Items(2) returned.
    ''' </summary>
    Default ReadOnly Property Items(ByVal index As Integer) As DirectoryEntryWrap
        Get
            If Not index = m_CurrentIndex Then
                m_CurrentIndex = index
                m_DirectoryEntryWrap.SetDirectoryEntry(m_SearchResultCollection.Item(index).GetDirectoryEntry())
            End If
            Return CurrentDirectoryEntryWrap
        End Get
    End Property

    ReadOnly Property CurrentDirectoryEntryWrap() As DirectoryEntryWrap
        Get
            Return m_DirectoryEntryWrap
        End Get
    End Property

    Public Function AddChildren(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntryWrap
        ' The child is added under the search root, not under any found entry.
        Return New DirectoryEntryWrap(m_Searcher.SearchRoot.Children.Add(name, schemaClassName))
    End Function

End Class

End Namespace
