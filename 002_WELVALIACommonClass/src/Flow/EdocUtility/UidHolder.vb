' Collects signer uids per role for one flow state. UidRoleHolder maps a role id to a UidHolder,
' created by the first Add for that role. Each UidHolder keeps its role, the applicant role given
' at creation, and the distinct uids in the order they were added.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Flow.Role

Namespace Flow.EdocUtility
Public Class UidRoleHolder '(人員選取)
    Private m_Hash As Hashtable
    Private ReadOnly Property Hash() As Hashtable
        Get
            If m_Hash Is Nothing Then
                m_Hash = New Hashtable()
            End If
            Return m_Hash
        End Get
    End Property
    Default Public ReadOnly Property Items(ByVal key As Integer) As UidHolder
        Get
            ' Returns Nothing for a role that was never added.
            Return Hash.Item(key)
        End Get
    End Property
    Public ReadOnly Property Keys() As ICollection
        Get
            Return Hash.Keys
        End Get
    End Property
    Public ReadOnly Property UidCount() As Integer
        Get
            ' A uid held under two roles counts twice here, unlike the deduplicated XML that
            ' FlowStateItem builds.
            Dim c As Integer = 0
            For Each key As Integer In Keys
                c += Items(key).Count
            Next
            Return c
        End Get
    End Property
    Public Sub Add(ByVal applicantRoleId As Integer, ByVal uid As Integer, ByVal roleid As Integer)
        ' The applicantRoleId passed to the first Add for a role is kept; later Adds for that role
        ' with another value do not change it.
        If Not Hash.ContainsKey(roleid) Then
            Hash.Add(roleid, New UidHolder(roleid, applicantRoleId))
        End If
        Items(roleid).AddUid(uid)
    End Sub
End Class
'==================================================================================================================================
'==================================================================================================================================
'==================================================================================================================================
Public Class UidHolder
    Private m_ApplicantRoleid As Integer = 0
    Public ReadOnly Property ApplicantRoleid() As Integer
        Get
            Return m_ApplicantRoleid
        End Get
    End Property
    Private m_Roleid As Integer = 0
    Public ReadOnly Property Roleid() As Integer
        Get
            Return m_Roleid
        End Get
    End Property
    Public Sub New(ByVal roleid As Integer, ByVal applicantRoleId As Integer)
        m_Roleid = roleid
        m_ApplicantRoleid = applicantRoleId
    End Sub
    Private m_List As ArrayList
    Private ReadOnly Property List() As ArrayList
        Get
            If m_List Is Nothing Then
                m_List = New ArrayList()
            End If
            Return m_List
        End Get
    End Property
    Public Sub AddUid(ByVal uid As Integer)
        ' Duplicates are ignored, so adding uid 12 twice leaves one entry; insertion order is kept
        ' for indexed reads.
        If Not List.Contains(uid) Then
            List.Add(uid)
        End If
    End Sub
    Default Public ReadOnly Property Items(ByVal index As Integer) As Integer
        Get
            Return List.Item(index)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            ' Returns 0 without creating the list when no uid has been added.
            If m_List Is Nothing Then Return 0
            Return m_List.Count
        End Get
    End Property
End Class
End Namespace
