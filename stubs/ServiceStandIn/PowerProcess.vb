Imports WELVALIA.CommonClass.WebService.PowerProcess

' Stand-in for the BPM engine ("Power Process") that the library reaches through the WSPowerProcess
' clients (SOAP) and its task feeds (REST, JSON). Data file DIR/bpm.tsv:
'   engine<TAB>host                                      an engine host the services answer for
'   user<TAB>id<TAB>name<TAB>unit<TAB>primaryRole
'   unit<TAB>id<TAB>name<TAB>parentUnit<TAB>unitLevel<TAB>unitManager (a role id, may be empty)
'   role<TAB>id<TAB>name<TAB>unit
'   member<TAB>roleId<TAB>userId                         a user holding a role
'   instance<TAB>instanceId<TAB>documentId<TAB>name<TAB>starterId
'   task<TAB>instanceId<TAB>field=value<TAB>...          a pending task of an instance's feed
'   history<TAB>instanceId<TAB>field=value<TAB>...       a finished task of an instance's feed
Public Class PowerProcess
    ''' <summary>
    ''' The organisation service: getUserInfo(userID), getUnitInfo(unitID), getRoleInfo(roleID),
    ''' getRoleFromUnit(unitID) and getUserFromRole(roleID), each after the engine host. An unknown
    ''' user, unit or role gives nil; an unknown engine host a fault.
    ''' </summary>
    Public Shared Function Organization(dataDir As String, c As Soap.Call) As Object
        CheckHost(dataDir, c)
        Select Case c.Operation
            Case "getUserInfo"
                Dim u = Find(dataDir, "user", c.Arg("userID"))
                If u Is Nothing Then Return Nothing
                Return New UserInfo With {.id = u(1), .loginId = u(1), .name = u(2), .unit = u(3), .unitName = NameFor(dataDir, "unit", u(3)),
                                          .primaryRole = u(4), .primaryRoleName = NameFor(dataDir, "role", u(4)), .active = True, .activeSpecified = True}
            Case "getUnitInfo"
                Dim u = Find(dataDir, "unit", c.Arg("unitID"))
                If u Is Nothing Then Return Nothing
                Return New UnitInfo With {.id = u(1), .name = u(2), .parentUnit = If(u(3) = "", Nothing, u(3)), .parentUnitName = NameFor(dataDir, "unit", u(3)),
                                          .unitLevel = CInt(u(4)), .unitLevelSpecified = True, .unitManager = u(5)}
            Case "getRoleInfo"
                Dim r = Find(dataDir, "role", c.Arg("roleID"))
                If r Is Nothing Then Return Nothing
                Return New RoleInfo With {.id = r(1), .name = r(2), .unit = r(3), .unitName = NameFor(dataDir, "unit", r(3))}
            Case "getRoleFromUnit"
                Return Server.Rows(dataDir, "bpm.tsv", "role").Where(Function(r) r(3) = c.Arg("unitID")).Select(Function(r) r(1)).ToArray()
            Case "getUserFromRole"
                Return Server.Rows(dataDir, "bpm.tsv", "member").Where(Function(m) m(1) = c.Arg("roleID")).Select(Function(m) m(2)).ToArray()
        End Select
        Throw New ArgumentException("no operation " & c.Operation)
    End Function

    ''' <summary>
    ''' The process service: findTopInstance(instanceID, documentID) after the engine host gives the
    ''' instance with both ids, or a fault when there is none.
    ''' </summary>
    Public Shared Function Process(dataDir As String, c As Soap.Call) As Object
        CheckHost(dataDir, c)
        If c.Operation <> "findTopInstance" Then Throw New ArgumentException("no operation " & c.Operation)
        Dim i = Server.Rows(dataDir, "bpm.tsv", "instance").FirstOrDefault(Function(r) r(1) = c.Arg("instanceID") AndAlso r(2) = c.Arg("documentID"))
        If i Is Nothing Then Throw New ArgumentException("no instance " & c.Arg("instanceID") & " of document " & c.Arg("documentID"))
        Return New ProcessInstanceInfo With {.instanceID = i(1), .instanceName = i(3), .executorID = i(4), .alive = True, .aliveSpecified = True,
                                             .data = {New NameValue With {.name = "documentID", .value = i(2)}}}
    End Function

    ''' <summary>
    ''' The task feeds: PATH/task/tasks/topInstance/ID (pending) and PATH/task/taskHistory/topInstance/ID
    ''' (finished), a JSON array of the instance's rows in file order. Each record holds its fields in the
    ''' order given, then "grantReassign":false; null, numbers and true/false are written bare.
    ''' </summary>
    Public Shared Function Feed(dataDir As String, path As String) As String
        Dim parts = path.Split("/"c)
        Dim kind = If(parts(parts.Length - 3) = "taskHistory", "history", "task")
        Dim records = Server.Rows(dataDir, "bpm.tsv", kind).Where(Function(r) r(1) = parts(parts.Length - 1)).
            Select(Function(r) "{" & String.Join(",", r.Skip(2).Select(AddressOf JsonField).Concat({"""grantReassign"":false"})) & "}")
        Return "[" & String.Join(",", records) & "]"
    End Function

    Private Shared Function JsonField(pair As String) As String
        Dim eq = pair.IndexOf("="c)
        Dim name = pair.Substring(0, eq), value = pair.Substring(eq + 1)
        Dim number As Long
        If value = "null" OrElse value = "true" OrElse value = "false" OrElse Long.TryParse(value, number) Then Return """" & name & """:" & value
        Return """" & name & """:""" & value.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    Private Shared Sub CheckHost(dataDir As String, c As Soap.Call)
        Dim host = c.Arg("engine_host")
        If Not Server.Rows(dataDir, "bpm.tsv", "engine").Any(Function(e) e(1) = host) Then Throw New ArgumentException("no engine " & host)
    End Sub

    Private Shared Function Find(dataDir As String, kind As String, id As String) As String()
        Return Server.Rows(dataDir, "bpm.tsv", kind).FirstOrDefault(Function(r) r(1) = id)
    End Function

    Private Shared Function NameFor(dataDir As String, kind As String, id As String) As String
        Dim r = Find(dataDir, kind, id)
        Return If(r Is Nothing, Nothing, r(2))
    End Function
End Class
