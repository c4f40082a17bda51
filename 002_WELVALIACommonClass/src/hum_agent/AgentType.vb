' Reads one agency-type row selected by dn and exposes it as a department scope and a self flag;
' when no row matches, the defaults UnderDept and False stay. A shared method deletes a type by
' id, and another turns a scope value into display text.
Imports WELVALIA.CommonClass.Db

Namespace hum_agent

Public Class AgentType

    Private __dept As ENumDepts = ENumDepts.UnderDept '代理單位
    Private __self As Boolean = False

    ''' <summary>
    ''' Returns True only when the procedure reports at least one affected row; zero or a negative
    ''' count gives False.
    ''' </summary>
    Public Shared Function DeleteAgentType(ByVal id As Integer, ByVal admin As Integer) As Boolean
        Dim gdb As GenericDb = GenericDb.GetDbInstance()
        gdb.NewCommand("humanly")
        gdb.CommandText = "[WELVALIA.humanly.hum_agenttype_retrieve_2]"
        gdb.CommandType = CommandType.StoredProcedure
        gdb.ParametersAdd("@__humat_id", id)
        gdb.ParametersAdd("@__humat_admin", admin)
        If gdb.ExecuteNonQuery() > 0 Then Return True
        Return False
    End Function

    Public Sub New(ByVal dn As String)
        Dim gdb As GenericDb = GenericDb.GetDbInstance()
        gdb.NewCommand("humanly")
        gdb.CommandType = CommandType.StoredProcedure
        gdb.CommandText = "[WELVALIA.CommonClass.hum_agent.AgentType_1]"
        gdb.ParametersAdd("@__dn", dn)
        Dim dt As DataTable = gdb.GetDataTable("")
        If dt.Rows.Count = 0 Then Exit Sub
        ' The Object value is compared to strings by late binding: "1" gives AllDept, "2" gives
        ' SameDept, and anything else keeps UnderDept.
        Dim o As Object = dt.Rows(0)("humat_dept")
        If o = "1" Then
            __dept = ENumDepts.AllDept
        ElseIf o = "2" Then
            __dept = ENumDepts.SameDept
        Else
            __dept = ENumDepts.UnderDept
        End If

        ' Only a value equal to "1" turns the flag on.
        If dt.Rows(0)("humat_self") = "1" Then __self = True
    End Sub

    Public ReadOnly Property MayDept() As ENumDepts
        Get
            Return __dept
        End Get
    End Property

    Public ReadOnly Property MaySelf() As Boolean
        Get
            Return __self
        End Get
    End Property

    ''' <summary>
    ''' Any value outside 1 and 2, such as 0 or 5, returns the UnderDept text.
    ''' </summary>
    Public Shared Function GetEnumDeptText(ByVal enums As Integer) As String
        Select Case enums
            Case ENumDepts.AllDept
                Return "整個單位"
            Case ENumDepts.SameDept
                Return "同一級單位"
            Case Else
                Return "不可跨單位"
        End Select

    End Function

    ''' <summary>
    ''' The numbers match the "1" and "2" codes read in the constructor, and 0 is the default scope.
    ''' </summary>
    Public Enum ENumDepts
        UnderDept = 0
        AllDept = 1
        SameDept = 2
    End Enum

End Class

End Namespace
