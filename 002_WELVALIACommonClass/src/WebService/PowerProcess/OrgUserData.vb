' Loads a user's organization record once, at construction, from the organization service. It
' fetches the user by work id, then that user's unit and primary role, and stores them in public
' fields. The read-only properties then walk the unit tree from the stored unit, calling the
' service again on each read. They find the manager's user ids, the users in the unit's non-member
' roles, deputy and manager role ids a given number of levels up, and the chain of parent unit
' ids. Manager checks count rows in the BPM database's Unit table. The class keeps no results
' besides the three records, so every property read repeats its service calls.
Imports System.Data
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary

Imports WELVALIA.CommonClass.Utility

Namespace WebService.PowerProcess
  ''' <summary>
  ''' 從OInside服務取得的使用者資料
  ''' </summary>
  <Serializable()> _
    Public Class OrgUserData

    ''' <summary>
    ''' Key passed to the service to load the user; set once by the constructor.
    ''' </summary>
    Public WorkIdValue As String
    Public UserInfoValue As UserInfo
    ''' <summary>
    ''' Nothing when the service finds no unit for the user's unit id; UnitManagerUser and
    ''' AllParentUnitId then return an empty string.
    ''' </summary>
    Public UnitInfoValue As UnitInfo
    ''' <summary>
    ''' Nothing when the role is not found or its lookup throws.
    ''' </summary>
    Public RoleInfoValue As RoleInfo

    ''' <summary>
    ''' All lookups run here, so construction waits on the organization service, and an exception
    ''' from the user or unit lookup is not caught and fails construction.
    ''' </summary>
    Public Sub New(ByVal workId As String)
      WorkIdValue = workId
      Initialize()
    End Sub

    Private Sub Initialize()
      DeBugWrite("WorkIdValue=" & WorkIdValue)
      ' The user record must come first because the unit id and primary role id used below are
      ' read from it.
      UserInfoValue = OrganizationServiceClass.GetInstance().DoGetUserInfo(PowerProcessServiceClass.BPMEngineHost, WorkIdValue)
      UnitInfoValue = OrganizationServiceClass.GetInstance().DoGetUnitInfo(PowerProcessServiceClass.BPMEngineHost, UserInfoValue.unit)
      If UnitInfoValue Is Nothing Then
        Write("Org上找不到此單位代碼UserInfoValue.unit=" & UserInfoValue.unit)
      End If
      ' Only the role lookup is guarded: an exception here leaves RoleInfoValue as Nothing instead
      ' of failing construction.
      Try
        RoleInfoValue = OrganizationServiceClass.GetInstance().DoGetRoleInfo(PowerProcessServiceClass.BPMEngineHost, UserInfoValue.primaryRole)
        If RoleInfoValue Is Nothing Then
          Write("Org上找不到此角色代碼UserInfoValue.primaryRole=" & UserInfoValue.primaryRole)
        End If
      Catch ex As Exception
        Dim msg = ex.Message
      End Try

    End Sub
    ''' <summary>
    ''' 取得所屬部門主管的UserID
    ''' </summary>
    Public ReadOnly Property UnitManagerUser() As String
      Get
        ' Starts at the user's own unit and climbs parents until one yields a manager; each GoTo
        ' replaces currentUnitInfo with the parent fetched from the service. Example: a user whose
        ' primary role manages a level-3 unit moves to the level-2 parent, and if that parent's
        ' manager role holds u1 and u2 the result is "u1,u2".
        Dim currentUnitInfo As UnitInfo = UnitInfoValue
        If currentUnitInfo Is Nothing Then Return String.Empty

        LOOP_POINT:
        DeBugWrite("現在處理的部門")
        DeBugWrite("currentUnitInfo.name=" & currentUnitInfo.name)
        ' If the user's own primary role manages this unit, the user is its manager, so the
        ' parent's manager is used instead. A user whose role was not found manages no unit.
        If RoleInfoValue IsNot Nothing AndAlso currentUnitInfo.unitManager = RoleInfoValue.id And currentUnitInfo.unitLevel > 1 Then
          '同級主管        
          currentUnitInfo = OrganizationServiceClass.GetInstance().DoGetUnitInfo(PowerProcessServiceClass.BPMEngineHost, currentUnitInfo.parentUnit)
          GoTo LOOP_POINT
        ElseIf currentUnitInfo.unitManager.Length = 0 And currentUnitInfo.unitLevel > 1 Then
          '此部門無設定主管
          currentUnitInfo = OrganizationServiceClass.GetInstance().DoGetUnitInfo(PowerProcessServiceClass.BPMEngineHost, currentUnitInfo.parentUnit)
          GoTo LOOP_POINT
        Else
          ' Level-1 units are never left: there the members of the manager role are returned even
          ' when that role is the user's own, or an empty string.
          Dim usersId() As String
          ' When the check is false usersId stays Nothing, so reading its Length below throws; the
          ' Catch treats that like a unit without a manager and climbs when above level 1.
          If OrganizationServiceClass.GetInstance().DoIsRoleNonEmpty(currentUnitInfo.unitManager) Then
            usersId = OrganizationServiceClass.GetInstance().DoGetUserFromRole(PowerProcessServiceClass.BPMEngineHost, currentUnitInfo.unitManager)
          End If
          Try
            DeBugWrite("主管角色裡的人員數量=" & usersId.Length)
          Catch ex As Exception
            DeBugWrite("DoGetUserFromRole(PowerProcessServiceClass.BPMEngineHost, currentUnitInfo.unitManager) 主管角色裡無人員")
            DeBugWrite("currentUnitInfo.name=" & currentUnitInfo.name)
            DeBugWrite("currentUnitInfo.unitManager=" & currentUnitInfo.unitManager)
            DeBugWrite("currentUnitInfo.unitManager.Length=" & currentUnitInfo.unitManager.Length)
            DeBugWrite("currentUnitInfo.unitLevel =" & currentUnitInfo.unitLevel)
            '此部門無設定主管
            If currentUnitInfo.unitLevel > 1 Then
              currentUnitInfo = OrganizationServiceClass.GetInstance().DoGetUnitInfo(PowerProcessServiceClass.BPMEngineHost, currentUnitInfo.parentUnit)
              GoTo LOOP_POINT
            End If
          End Try
          ' Reached at level 1 with usersId still Nothing, where Length throws and the Catch
          ' returns empty, or with a filled array; an empty array above level 1 also climbs.
          Try
            If usersId.Length = 0 And currentUnitInfo.unitLevel > 1 Then
              '此部門主管角色裡無人員                       
              currentUnitInfo = OrganizationServiceClass.GetInstance().DoGetUnitInfo(PowerProcessServiceClass.BPMEngineHost, currentUnitInfo.parentUnit)
              GoTo LOOP_POINT
            End If
          Catch ex As Exception
            DeBugWrite("currentUnitInfo.name=" & currentUnitInfo.name)
            DeBugWrite("currentUnitInfo.unitManager=" & currentUnitInfo.unitManager)
            DeBugWrite("currentUnitInfo.unitManager.Length=" & currentUnitInfo.unitManager.Length)
            Return String.Empty
          End Try

          Dim sb As New Text.StringBuilder
          For i As Integer = 0 To usersId.Length - 1
            sb.Append(usersId(i))
            sb.Append(",")
          Next
          If sb.ToString.Length > 0 Then
            ' Left drops the comma appended after the last id.
            Return Left(sb.ToString, sb.ToString.Length - 1)
          Else
            Return String.Empty
          End If
        End If
      End Get
    End Property

    ''' <summary>
    ''' 所屬單位各角色(排除member)裡成員的UserID，以逗號分隔
    ''' </summary>
    Public ReadOnly Property UnitRoleUser() As String
      Get
        Dim roleIds() As String
        Dim sb As New Text.StringBuilder
        Try
          ' Roles of the user's own unit, not walked upward; a service exception gives an empty
          ' result.
          roleIds = OrganizationServiceClass.GetInstance().DoGetRoleFromUnit(PowerProcessServiceClass.BPMEngineHost, UserInfoValue.unit)
        Catch ex As Exception
          DeBugWrite("UserInfoValue.unit=" & UserInfoValue.unit)
          Return String.Empty
        End Try

        For r As Integer = 0 To roleIds.Length - 1
          ' Role ids containing "member" are skipped, and a failure on one role only skips that
          ' role. A user in two roles appears twice, since ids are appended without removing
          ' duplicates.
          If InStr(1, roleIds(r), "member") > 0 Then
            Continue For
          End If
          Try
            If OrganizationServiceClass.GetInstance().DoIsRoleNonEmpty(roleIds(r)) Then
              Dim usersId() As String = OrganizationServiceClass.GetInstance().DoGetUserFromRole(PowerProcessServiceClass.BPMEngineHost, roleIds(r))
              For i As Integer = 0 To usersId.Length - 1
                sb.Append(usersId(i))
                sb.Append(",")
              Next
            End If
          Catch ex As Exception
            Continue For
          End Try

        Next

        If sb.ToString.Length > 0 Then
          Return Left(sb.ToString, sb.ToString.Length - 1)
        Else
          Return String.Empty
        End If
      End Get

    End Property

    ''' <summary>
    ''' Default property, so obj(n) reads it. Climbs parentLevel parents from the user's unit, where
    ''' 0 or less means the unit itself. Returns the id of the first non-member role whose name
    ''' contains 副, only when that role has at least one user. Running out of parents or a failed
    ''' lookup gives an empty string.
    ''' </summary>
    Default Public ReadOnly Property UnitMinusManagerRoleId(ByVal parentLevel As Integer) As String
      Get
        Dim sb As New Text.StringBuilder
        Dim currentUnitInfo As UnitInfo = UnitInfoValue
        If parentLevel > 0 Then
          For i As Integer = 1 To parentLevel
            Try
              If currentUnitInfo.parentUnit Is Nothing Then
                Return String.Empty
              Else
                currentUnitInfo = OrganizationServiceClass.GetInstance().DoGetUnitInfo(PowerProcessServiceClass.BPMEngineHost, currentUnitInfo.parentUnit)
              End If
            Catch ex As Exception
              Return String.Empty
            End Try
          Next
        End If
        Dim roles() As String
        Try
          roles = OrganizationServiceClass.GetInstance().DoGetRoleFromUnit(PowerProcessServiceClass.BPMEngineHost, currentUnitInfo.id)
        Catch ex As Exception
          DeBugWrite("UserInfoValue.unit=" & UserInfoValue.unit)
          Return String.Empty
        End Try

        If Not roles Is Nothing Then
          For i As Integer = 0 To roles.Length - 1
            If InStr(1, roles(i), "member") > 0 Then
              Continue For
            End If
            Dim ri As RoleInfo = OrganizationServiceClass.GetInstance().DoGetRoleInfo(PowerProcessServiceClass.BPMEngineHost, roles(i))
            DeBugWrite("職務名稱ri.name" & ri.name)
            If ri.name.IndexOf("副") >= 0 Then
              sb.Append(ri.id)
              Exit For
            End If
          Next
        End If
        Dim userIds() As String
        Try
          ' If the check is false userIds stays Nothing and Length throws into the Catch, and an
          ' empty array hits the Length test, so a role without users or any failure returns an
          ' empty string.
          If OrganizationServiceClass.GetInstance().DoIsRoleNonEmpty(sb.ToString) Then
            userIds = OrganizationServiceClass.GetInstance().DoGetUserFromRole(PowerProcessServiceClass.BPMEngineHost, sb.ToString)
          End If
          If userIds.Length = 0 Then
            Return String.Empty
          End If
        Catch ex As Exception
          Return String.Empty
        End Try

        Return sb.ToString
      End Get
    End Property
    ''' <summary>
    ''' 取得所屬單位(依parentLevel往上層)副主管角色裡成員的UserID，以逗號分隔
    ''' </summary>
    Public ReadOnly Property UnitMinusManagerUser(ByVal parentLevel As Integer) As String
      Get
        ' Reuses the deputy role lookup, so the same level and empty-role rules apply; the users
        ' are then fetched again and joined with commas.
        Dim roleId As String = UnitMinusManagerRoleId(parentLevel)
        If roleId.Length = 0 Then
          Return String.Empty
        End If
        Return String.Join(",", OrganizationServiceClass.GetInstance().DoGetUserFromRole(PowerProcessServiceClass.BPMEngineHost, roleId))
      End Get
    End Property
    ''' <summary>
    ''' 取得所屬單位(依parentLevel往上層)中擔任主管的角色代碼(排除副職)
    ''' </summary>
    Public ReadOnly Property UnitManagerRoleId(ByVal parentLevel As Integer) As String
      Get
        Dim sb As New Text.StringBuilder
        Dim currentUnitInfo As UnitInfo = UnitInfoValue
        ' Same upward walk as UnitMinusManagerRoleId: parentLevel 2 lands on the unit's
        ' grandparent.
        If parentLevel > 0 Then
          For i As Integer = 1 To parentLevel
            Try
              If currentUnitInfo.parentUnit Is Nothing Then
                Return String.Empty
              Else
                currentUnitInfo = OrganizationServiceClass.GetInstance().DoGetUnitInfo(PowerProcessServiceClass.BPMEngineHost, currentUnitInfo.parentUnit)
              End If
            Catch ex As Exception
              Return String.Empty
            End Try
          Next
        End If
        Dim roles() As String
        Try
          roles = OrganizationServiceClass.GetInstance().DoGetRoleFromUnit(PowerProcessServiceClass.BPMEngineHost, currentUnitInfo.id)
        Catch ex As Exception
          DeBugWrite("UserInfoValue.unit=" & UserInfoValue.unit)
          Return String.Empty
        End Try

        If Not roles Is Nothing Then
          For i As Integer = 0 To roles.Length - 1
            If InStr(1, roles(i), "member") > 0 Then
              Continue For
            End If
            Dim ri As RoleInfo = OrganizationServiceClass.GetInstance().DoGetRoleInfo(PowerProcessServiceClass.BPMEngineHost, roles(i))
            DeBugWrite("職務名稱ri.name" & ri.name)
            If ri.name.IndexOf("副") >= 0 Then
              Continue For
            End If
            ' Besides not being a deputy, the role must be recorded as manager of some unit in the
            ' BPM database; the first role passing both tests is taken.
            If Not IsUnitManager(ri.id) Then
              Continue For
            End If
            sb.Append(ri.id)
            Exit For
          Next
        End If
        Dim userIds() As String
        Try
          If OrganizationServiceClass.GetInstance().DoIsRoleNonEmpty(sb.ToString) Then
            userIds = OrganizationServiceClass.GetInstance().DoGetUserFromRole(PowerProcessServiceClass.BPMEngineHost, sb.ToString)
          End If
          If userIds.Length = 0 Then
            Return String.Empty
          End If
        Catch ex As Exception
          Return String.Empty
        End Try

        Return sb.ToString
      End Get
    End Property

    Public ReadOnly Property UnitRoleUserArray() As String()
      Get
        ' An empty UnitRoleUser splits into a one-element array holding an empty string, not an
        ' empty array.
        Dim sAry() As String = UnitRoleUser.Split(","c)
        Return sAry
      End Get

    End Property

    ''' <summary>
    ''' Returns the user's unit first, then each parent up to the first unit at level 1 or below; a
    ''' level-3 unit C gives "C,B,A", a level-1 unit A gives "A".
    ''' </summary>
    Public ReadOnly Property AllParentUnitId As String
      Get
        Dim sb As New Text.StringBuilder
        Dim currentUnitInfo As UnitInfo = UnitInfoValue
        If currentUnitInfo Is Nothing Then Return String.Empty
        ' Each step fetches the parent from the service, so the chain costs one call per level
        ' above 1.
        Do While currentUnitInfo.unitLevel > 1
          sb.Append(currentUnitInfo.id)
          sb.Append(",")
          currentUnitInfo = OrganizationServiceClass.GetInstance().DoGetUnitInfo(PowerProcessServiceClass.BPMEngineHost, currentUnitInfo.parentUnit)
        Loop
        sb.Append(currentUnitInfo.id)

        Return sb.ToString
      End Get
    End Property

    Protected ReadOnly Property BPMEngineHost() As String
      Get
        ' Read from the application parameters on every access.
        Dim host As String = WELVALIA.CommonClass.Param.Current.Application("ApplBasePage.BPMEngineHost")
        Return host
      End Get
    End Property
    ''' <summary>
    ''' 此使用者是否為該roleId的主管
    ''' </summary>
    ''' <param name="roleId"></param>
    Public ReadOnly Property IsUnitManager(ByVal roleId As String) As Boolean
      Get
        ' Counts dbo.Unit rows that name roleId as their manager. Any count above zero gives True,
        ' so the answer depends on the role, not on this user.
        Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance(PowerProcessServiceClass.BPMDbType, PowerProcessServiceClass.BPMDbConnectionString)
        db.NewCommand(PowerProcessServiceClass.BPMDbName)
        db.CommandText = GetIsUnitManagerSql(roleId)
        db.CommandType = CommandType.Text
        If db.ExecuteScalar > 0 Then
          Return True
        Else
          Return False
        End If
      End Get
    End Property
    ''' <summary>
    ''' 此使用者是否為該角色的主管
    ''' </summary>
    Public ReadOnly Property IsUnitManager() As Boolean
      Get
        ' Same check using the user's primary role; a user whose role was not found is no manager.
        If RoleInfoValue Is Nothing Then Return False
        Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance(PowerProcessServiceClass.BPMDbType, PowerProcessServiceClass.BPMDbConnectionString)
        db.NewCommand(PowerProcessServiceClass.BPMDbName)
        db.CommandText = GetIsUnitManagerSql(RoleInfoValue.id)
        db.CommandType = CommandType.Text
        If db.ExecuteScalar > 0 Then
          Return True
        Else
          Return False
        End If
      End Get
    End Property
    ''' <summary>
    ''' 取得此使用者是否為該角色的主管 SQl
    ''' </summary>
    Protected Function GetIsUnitManagerSql(ByVal roleId As String) As String
      Dim sb As New Text.StringBuilder
      sb.Append("select  COUNT(*) ")
      sb.Append("from dbo.Unit ")
      ' Single quotes are doubled so the id stays inside the SQL string literal: a'b becomes
      ' 'a''b'.
      sb.Append("where UnitManager = '" & Replace(roleId, "'", "''") & "' ")
      Return sb.ToString()
    End Function

  End Class

End Namespace
