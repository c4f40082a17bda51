Imports WELVALIA.CommonClass.LdapUtility

Namespace Integrations
    ' The LDAP wrapper on a real directory: OpenLDAP's slapd on 127.0.0.1:3890, started by slapd.sh
    ' in this folder (suffix dc=welvalia,dc=test). Each test works in an organisational unit of its own.
    ' The settings give no account: the directory takes anonymous writes (see slapd.sh for why).
    Public Class LdapTests
        Implements IDisposable
        Private Const Suffix As String = "dc=welvalia,dc=test"
        Private ReadOnly Unit As String = "ou=t" & Guid.NewGuid().ToString("N")

        Public Sub New()
            Try
                Using c As New Net.Sockets.TcpClient("127.0.0.1", 3890)
                End Using
            Catch ex As Net.Sockets.SocketException
                Throw New InvalidOperationException("No LDAP server on 127.0.0.1:3890: start it with tests/WELVALIA.CommonClass.Tests/Integrations/slapd.sh", ex)
            End Try
            StandIn.Reset()
            StandIn.Settings("Ldap.Server", "127.0.0.1:3890", "Ldap.UserName", "", "Ldap.Password", "")
            ' Mono's DirectoryEntries.Add leaves the object class to the caller, so each new entry is given it.
            Add(New LdapWrap(Suffix), Unit, "organizationalUnit")
            Add(New LdapWrap(Suffix), Unit.Replace("ou=t", "ou=left"), "organizationalUnit")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each ou In {Unit, Unit.Replace("ou=t", "ou=left")}
                Dim w As New LdapWrap(Suffix) With {.Filter = "(" & ou & ")"}
                w.FindOne()
                If w.IfFoundOne Then w.CurrentDirectoryEntryWrap.DeleteTree()
            Next
        End Sub

        Private Shared Function Add(parent As LdapWrap, name As String, schemaClass As String, ParamArray values As String()) As DirectoryEntryWrap
            Dim entry = parent.AddChildren(name, schemaClass)
            entry("objectClass") = schemaClass
            For i = 0 To values.Length - 1 Step 2
                entry(values(i)) = values(i + 1)
            Next
            entry.CommitChanges()
            Return entry
        End Function

        Private Function Find(filter As String) As LdapWrap
            Dim w As New LdapWrap(Unit & "," & Suffix) With {.Filter = filter}
            w.FindOne()
            Return w
        End Function

        ' Entries are added under a base, found one by one or all together, and read by attribute.
        <Fact>
        Public Sub AddAndFindEntries()
            ' A wrap's entry is closed once a child is committed (under Mono its connection with it): a new wrap for each entry.
            Add(New LdapWrap(Unit & "," & Suffix), "cn=Amy Lin", "inetOrgPerson", "sn", "Lin", "mail", "amy@example.com", "title", "人事專員")
            Add(New LdapWrap(Unit & "," & Suffix), "cn=Bob Wu", "inetOrgPerson", "sn", "Wu", "mail", "bob@example.com")
            Dim amy = Find("(mail=amy@example.com)")
            Assert.True(amy.IfFoundOne)
            Assert.Equal({"Lin", "人事專員", ""}, {amy.CurrentDirectoryEntryWrap("sn"), amy.CurrentDirectoryEntryWrap("title"), amy.CurrentDirectoryEntryWrap("telephoneNumber")})
            Dim all As New LdapWrap(Unit & "," & Suffix) With {.Filter = "(objectClass=inetOrgPerson)"}
            all.FindAll()
            Assert.Equal(2, all.Count)
            Assert.Equal({"Lin", "Wu"}, Enumerable.Range(0, all.Count).Select(Function(i) all(i)("sn")).OrderBy(Function(n) n))
            Assert.False(Find("(mail=nobody@example.com)").IfFoundOne)
        End Sub

        ' An attribute is replaced or added and saved; an entry is renamed, moved to another unit and deleted.
        <Fact>
        Public Sub ChangeRenameMoveAndDelete()
            Add(New LdapWrap(Unit & "," & Suffix), "cn=Amy Lin", "inetOrgPerson", "sn", "Lin", "mail", "amy@example.com")
            Dim amy = Find("(sn=Lin)").CurrentDirectoryEntryWrap
            amy("mail") = "amy.lin@example.com"
            amy("telephoneNumber") = "02-1234"
            amy.CommitChanges()
            Dim found = Find("(mail=amy.lin@example.com)")
            Assert.Equal("02-1234", found.CurrentDirectoryEntryWrap("telephoneNumber"))
            found.CurrentDirectoryEntryWrap.Rename("cn=Amy Chen")
            Assert.Equal("Amy Chen", Find("(sn=Lin)").CurrentDirectoryEntryWrap("cn"))
            Find("(sn=Lin)").CurrentDirectoryEntryWrap.MoveTo(Unit.Replace("ou=t", "ou=left") & "," & Suffix)
            Assert.False(Find("(sn=Lin)").IfFoundOne)
            Dim inLeft = Function()
                             ' A new search each time: Mono's searcher keeps the results of its first.
                             Dim w As New LdapWrap(Unit.Replace("ou=t", "ou=left") & "," & Suffix) With {.Filter = "(sn=Lin)"}
                             w.FindOne()
                             Return w
                         End Function
            Assert.True(inLeft().IfFoundOne)
            inLeft().CurrentDirectoryEntryWrap.DeleteTree()
            Assert.False(inLeft().IfFoundOne)
        End Sub
    End Class
End Namespace
