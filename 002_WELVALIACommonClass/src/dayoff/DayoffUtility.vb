' Static helpers that gather per-employee values for e-document flows and leave rules, each backed
' by a stored procedure called through GenericDb. A user id is usually first resolved to its
' directory DN through HumanlyUtility, and the DN is then passed to procedures on the "edoc" or
' "WELVALIA" connections. Several of these calls also send the application-level sysdepid.
' SetEdocVars ties the lookups together: it pushes fixed values plus one parameter per configured
' variable name into a flow document. The remaining methods are small date, capping and yes/no
' checks.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Flow.EdocUtility
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.humanly.HumanlyUtility
Imports WELVALIA.CommonClass.dayoff.range

Namespace dayoff
Public Class DayoffUtility

    ''' <summary>
    ''' Depth of the user's position in the directory, taken as the number of "ou=" matches in the
    ''' user's DN; e.g. "cn=x,ou=a,ou=b" gives 2.
    ''' </summary>
    Public Shared Function GetDnLevel(ByVal uid As Integer) As Integer
        Return EZFn.Matches(GetDnByUid(uid), "ou=").Count
    End Function

    ''' <summary>
    ''' Variant for multi-role documents. It adds the same empcode, oddMonth and per-variable
    ''' parameters as the Edoc overload, each with -1 as the third AddParam argument, but it adds no
    ''' dnLevel.
    ''' </summary>
    Public Shared Sub SetEdocVars(ByVal edoc As EdocMultiRole, ByVal uid As Integer)
        edoc.AddParam("empcode", WELVALIA.CommonClass.humanly.HumanlyUtility.GetEmpcode(uid), -1)
        ' 1 in odd months and 0 in even ones; e.g. March gives 3 Mod 2 = 1.
        edoc.AddParam("oddMonth", DateTime.Today.Month Mod 2, -1)

        ' The DN is fetched once here and reused for every variable in the loop.
        Dim dn As String = WELVALIA.CommonClass.humanly.HumanlyUtility.GetDnByUid(uid)

        ' One parameter per configured variable: its name comes from vn_name and its value from
        ' GetVarValue for this DN and vn_id. Adding a variable row therefore adds a parameter
        ' without code changes.
        For Each dr As DataRow In VarName.VarNameUtility.GetVarList.Rows
            edoc.AddParam(dr("vn_name"), GetVarValue(dn, dr("vn_id")), -1)
        Next

    End Sub
    Public Shared Sub SetEdocVars(ByVal edoc As Edoc, ByVal uid As Integer)
        edoc.AddParam("empcode", WELVALIA.CommonClass.humanly.HumanlyUtility.GetEmpcode(uid))
        edoc.AddParam("oddMonth", DateTime.Today.Month Mod 2)

        ' Only this overload adds dnLevel, and GetDnLevel makes its own DN lookup in addition to
        ' the one below.
        edoc.AddParam("dnLevel", GetDnLevel(uid))
        Dim empName As String = WELVALIA.CommonClass.humanly.HumanlyUtility.GetNameByUid(uid)
        Dim dn As String = WELVALIA.CommonClass.humanly.HumanlyUtility.GetDnByUid(uid)
        For Each dr As DataRow In VarName.VarNameUtility.GetVarList.Rows
            edoc.AddParam(dr("vn_name"), GetVarValue(dn, dr("vn_id")))
        Next

    End Sub
    ''' <summary>
    ''' Despite the name, this overload returns the position level from GetPLevel for the user's DN
    ''' and takes no variable id.
    ''' </summary>
    Public Shared Function GetVarValue(ByVal uid As Integer) As Integer
        Return DayoffUtility.GetPLevel(WELVALIA.CommonClass.humanly.HumanlyUtility.GetDnByUid(uid))
    End Function
    ''' <summary>
    ''' Reads one variable's value for a DN from the "edoc" connection, scoped by the application's
    ''' sysdepid. The scalar is converted implicitly to Integer on return.
    ''' </summary>
    Public Shared Function GetVarValue(ByVal dn As String, ByVal vnId As Integer) As Integer
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("edoc")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_12]"

        cmd.ParametersAdd("@__dn", dn)
        cmd.ParametersAdd("@__id", vnId)
        cmd.ParametersAdd("@__sysdepid", Param.Current.Application("sysdepid"))
        Return cmd.ExecuteScalar

    End Function
    ''' <summary>
    ''' Renders the distinct values from GetVarValueStack as a string through StackToPythonList.
    ''' columnName picks which result column is collected.
    ''' </summary>
    Public Shared Function GetVarValueList(ByVal dn As String, ByVal vnId As Integer, Optional ByVal columnName As String = "vv_code") As String
        Return StringUtility.StackToPythonList(GetVarValueStack(dn, vnId, columnName))
    End Function

    Public Shared Function GetVarValueStack(ByVal dn As String, ByVal vnId As Integer, Optional ByVal columnName As String = "vv_code") As Stack
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("edoc")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_13]"

        cmd.ParametersAdd("@__dn", dn)
        cmd.ParametersAdd("@__id", vnId)
        cmd.ParametersAdd("@__sysdepid", Param.Current.Application("sysdepid"))
        Dim dt As DataTable = cmd.GetDataTable("")
        Dim s As New Stack
        For Each dr As DataRow In dt.Rows
            ' Only values not yet present are pushed, in row order, so the last new value ends up
            ' on top. For example, rows A, B, A give a stack of two with B on top and A beneath,
            ' and an empty result gives an empty stack.
            If Not s.Contains(dr.Item(columnName)) Then
                s.Push(dr.Item(columnName))
            End If

        Next

        Return s
    End Function

    ''' <summary>
    ''' Looks up a variable's id from its name, and the scalar is converted to Integer.
    ''' </summary>
    Public Shared Function GetVarIdByVarName(ByVal varName As String) As Integer
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("edoc")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_14]"

        cmd.ParametersAdd("@__varName", varName)
        Dim result As Integer = cmd.ExecuteScalar

        Return result
    End Function


#Region "职级"
    ''' <summary>
    ''' Resolves the user's DN and delegates to the DN overload.
    ''' </summary>
    Public Shared Function GetPLevel(ByVal uid As Integer) As Integer
        Return DayoffUtility.GetPLevel(WELVALIA.CommonClass.humanly.HumanlyUtility.GetDnByUid(uid))
    End Function
    ''' <summary>
    ''' Unlike GetVarValue, this goes to the "WELVALIA" database and sends no sysdepid.
    ''' </summary>
    Public Shared Function GetPLevel(ByVal dn As String) As Integer
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("WELVALIA")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_7]"

        cmd.ParametersAdd("@__dn", dn)
        Return cmd.ExecuteScalar


    End Function
    Public Shared Function GetPLevelByDepid(ByVal depid As String) As Integer
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("WELVALIA")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_12]"

        cmd.ParametersAdd("@__depid", depid)
        Return cmd.ExecuteScalar

    End Function

#End Region

#Region "行政级"
    ''' <summary>
    ''' Three overloads return a level from separate procedures (_8, _9, _10). This one takes uid
    ''' and roleid, the next also takes a DN, and the last takes only uid. All three run on the
    ''' "WELVALIA" connection and send sysdepid.
    ''' </summary>
    Public Shared Function GetNLevel(ByVal uid As Integer, ByVal roleid As Integer) As Integer
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("WELVALIA")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_8]"

        cmd.ParametersAdd("@__uid", uid)
        cmd.ParametersAdd("@__roleid", roleid)
        cmd.ParametersAdd("@__sysdepid", Param.Current.Application("sysdepid"))
        Return cmd.ExecuteScalar
    End Function
    Public Shared Function GetNLevel(ByVal uid As Integer, ByVal roleid As Integer, ByVal dn As String) As Integer
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("WELVALIA")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_9]"

        cmd.ParametersAdd("@__uid", uid)
        cmd.ParametersAdd("@__roleid", roleid)
        cmd.ParametersAdd("@__dn", dn)
        cmd.ParametersAdd("@__sysdepid", Param.Current.Application("sysdepid"))
        Return cmd.ExecuteScalar

    End Function
    Public Shared Function GetNLevel(ByVal uid As Integer) As Integer
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("WELVALIA")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_10]"

        cmd.ParametersAdd("@__uid", uid)
        cmd.ParametersAdd("@__sysdepid", Param.Current.Application("sysdepid"))
        Return cmd.ExecuteScalar

    End Function
#End Region

    ''' <summary>
    ''' Builds a NoteDetail with Nothing first, then False and two zeros for the trailing arguments.
    ''' Only the user, the time range and the holiday flag vary.
    ''' </summary>
    Public Shared Function GetNoteDetailObject(ByVal uid As Integer, ByVal sdatetime As DateTime, ByVal edatetime As DateTime, ByVal haveHol As Boolean) As NoteDetail
        Return New NoteDetail(Nothing, uid, sdatetime, edatetime, haveHol, False, 0, 0)
    End Function
    ''' <summary>
    ''' Same as the uid overload, except that the uid comes from user_info and the holiday flag from
    ''' the vacation's rule.
    ''' </summary>
    Public Shared Function GetNoteDetailObject(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal sdatetime As DateTime, ByVal edatetime As DateTime) As NoteDetail
        Return New NoteDetail(Nothing, user_info.Uid, sdatetime, edatetime, vacation_info.Rule.Havehol, False, 0, 0)
    End Function
    Public Shared Function GetNoteDetailObject() As NoteDetail
        Return New NoteDetail
    End Function
    ''' <summary>
    ''' Caps a value at upper_bound and has no lower bound. For example, 600 with 480 gives 480,
    ''' while 300 or -5 pass through unchanged.
    ''' </summary>
    Public Shared Function ConstrainValue(ByVal org_val As Integer, ByVal upper_bound As Integer) As Integer
        If org_val > upper_bound Then Return upper_bound Else Return org_val
    End Function
#Region "2010-06-22 新增月出差限制..、..春节休假限制"
    ''' <summary>
    ''' Quarter of the year, from 1 to 4. The month is divided as a floating value and rounded up,
    ''' so May gives ceiling(1.67) = 2 and December gives 4.
    ''' </summary>
    Public Shared Function GetSeason(ByVal appdate As Date) As Integer
        Return CInt(Math.Ceiling(appdate.Month / 3))
    End Function

    ''' <summary>
    ''' True when the procedure's scalar for this record id is greater than zero. IsSickUsed_did
    ''' makes the same check keyed by did, through a different procedure.
    ''' </summary>
    Public Shared Function IsSickUsed(ByVal humnt_id As Integer) As Boolean
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("humanly")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_4]"

        cmd.ParametersAdd("@__humnt_id", humnt_id)
        If cmd.ExecuteScalar > 0 Then
            Return True
        Else
            Return False
        End If


    End Function
    Public Shared Function IsSickUsed_did(ByVal did As Integer) As Boolean


        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("humanly")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_5]"

        cmd.ParametersAdd("@__did", did)
        If cmd.ExecuteScalar > 0 Then
            Return True
        Else
            Return False
        End If
    End Function


#End Region
End Class
End Namespace
