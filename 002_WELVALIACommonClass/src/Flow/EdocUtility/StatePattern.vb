' Reads the configured stages of a flow pattern and answers sign-list counts for a user.
' StatePattern loads all rows of one pattern in its constructor and wraps each in a StateStruct in
' the order the procedure returns them. StateStruct is a read-only view over its DataRow that
' converts a column on every property read. Statistic holds shared counting queries whose
' procedure, connection and parameters depend on application settings.
Imports Microsoft.VisualBasic
Imports System


Namespace Flow.EdocUtility

Public Class StatePattern
    Private m_Patternid As Integer
    ''' <summary>
    ''' Filled once by Initialize. It holds StateStruct objects, which the indexer casts back.
    ''' </summary>
    Private m_StateArray As Collections.ArrayList


    ''' <summary>
    ''' Returns every stage row for the pattern from the "edoc" connection.
    ''' </summary>
    Private Shared Function GetStatePattern(ByVal patternid As Integer) As DataTable

        Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance()

        database.NewCommand("edoc")
        database.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.Edoc_3]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__patternid", patternid)

        Return database.GetDataTable("")
    End Function


    ''' <summary>
    ''' Loads at construction time, so a database failure surfaces from New.
    ''' </summary>
    Public Sub New(ByVal patternid As Integer)
        m_Patternid = patternid
        Initialize()
    End Sub

    ''' <summary>
    ''' An empty result gives Count 0 rather than an error.
    ''' </summary>
    Private Sub Initialize()
        Dim tb As DataTable = GetStatePattern(m_Patternid)

        m_StateArray = New Collections.ArrayList
        For Each row As DataRow In tb.Rows
            m_StateArray.Add(New StateStruct(row))
        Next

    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return m_StateArray.Count
        End Get
    End Property


    ''' <summary>
    ''' Zero-based. An index outside 0 to Count-1 makes ArrayList throw ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As StateStruct
        Get
            Return CType(m_StateArray(index), StateStruct)
        End Get
    End Property

End Class


Public Class StateStruct
    ''' <summary>
    ''' Keeps a reference to the row, so each property reflects the row's value at the moment it is
    ''' read.
    ''' </summary>
    Private m_Row As DataRow

    Public Sub New(ByVal row As DataRow)
        m_Row = row
    End Sub


    Public ReadOnly Property StateType() As StateTypes
        Get
            ' The integer is cast as-is, so a number with no matching StateTypes member still
            ' converts without error.
            Return CType(TypeId, StateTypes)
        End Get
    End Property

    Public ReadOnly Property TypeId() As Integer
        Get
            Return CInt(m_Row("sttpt_typeid"))
        End Get
    End Property

    Public ReadOnly Property PatternId() As Integer
        Get
            Return CInt(m_Row("sttpt_patternid"))
        End Get
    End Property

    Public ReadOnly Property Instord() As Integer
        Get
            Return CInt(m_Row("sttpt_instord"))
        End Get
    End Property


    Public ReadOnly Property Name() As String
        Get
            Return CStr(m_Row("sttpt_name"))
        End Get
    End Property


    Public ReadOnly Property IsClose() As Boolean
        Get
            ' True only when the column equals "1"; for example "0" gives False.
            If m_Row("sttpt_isClose") = "1" Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property IsSysRole() As Boolean
        Get
            ' A stage counts as a system role when its role's department matches the sysdepid
            ' application setting.
            If m_Row("eiprl_depid") = param.Current.Application("sysdepid") Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property Roleid() As Integer
        Get
            Return CInt(m_Row("sttpt_roleid"))
        End Get
    End Property

    Public ReadOnly Property HaveRole() As Boolean
        Get
            ' The only property that tests for DBNull. Check it before RoleClassid, because CInt
            ' on DBNull throws InvalidCastException.
            If m_Row("eiprl_id") Is DBNull.Value Then
                Return False
            End If
            Return True
        End Get
    End Property


    Public ReadOnly Property RoleClassid() As Integer
        Get
            Return CInt(m_Row("eiprl_roleclassid"))
        End Get
    End Property

    Public ReadOnly Property Exttype() As String
        Get
            Return CStr(m_Row("sttpt_exttype"))
        End Get
    End Property

    Public ReadOnly Property ExtChecksum() As Integer
        Get
            Return CInt(m_Row("sttpt_extchecksum"))
        End Get
    End Property


    Public ReadOnly Property CondType() As Integer
        Get
            Return CInt(m_Row("sttpt_condtype"))
        End Get
    End Property


    Public ReadOnly Property Group() As Integer
        Get
            Return CInt(m_Row("sttpt_group"))
        End Get
    End Property

    Public ReadOnly Property Mode() As Integer
        Get
            Return CInt(m_Row("sttpt_mode"))
        End Get
    End Property

    Public ReadOnly Property Script() As String
        Get
            Return CStr(m_Row("sttpt_script"))
        End Get
    End Property

    Public ReadOnly Property IsCreateValid() As Boolean
        Get
            If m_Row("sttpt_isCreateValid") = "1" Then
                Return True
            End If
            Return False
        End Get
    End Property
End Class


Public Class Statistic
    Public Shared Function GetReadyForSignCount(ByVal uid As Integer) As Integer
        Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance()

        database.NewCommand("edoc")

        If IsAgentedApplVisible() Then
            database.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.Statistic_4]"
        Else
            database.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.Statistic_1]"
        End If

        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__uid", uid)

        ' The setting is read again here, so a change between the two reads could pair a procedure
        ' with the wrong parameters.
        If Not IsAgentedApplVisible() Then
            database.ParametersAdd("@__CPUnumber", Val(CommonClass.param.Current.Application("Flow.CPUnumber")))

        End If

        Return database.ExecuteScalar()
    End Function

    ''' <summary>
    ''' 取得待簽文單的申請人和數量
    ''' </summary>

    Public Shared Function GetReadyForSignNameCount(ByVal uid As Integer) As DataTable

        Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance()

        database.NewCommand("edoc")

        database.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.Statistic_5]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__uid", uid)

        Return database.GetDataTable("")

    End Function

    Public Shared Function IsAgentedApplVisible() As Boolean
        ' Only the exact value "1" counts as visible.
        If param.Current.Application("Flow.IsAgentedApplVisible") = "1" Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function GetExaminingListCount(ByVal uid As Integer, ByVal isJoinBPM As Boolean) As Integer
        Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance()

        database.NewCommand("edoc")
        database.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.Statistic_2]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__uid", uid)
        '加入參數區分包含不包含BPM申請
        database.ParametersAdd("@__isJoinBPM", isJoinBPM.ToString)

        Return database.ExecuteScalar()
    End Function

    Public Shared Function GetDeniedListCount(ByVal uid As Integer) As Integer
        Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance()

        database.NewCommand("edoc")
        database.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.Statistic_3]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__uid", uid)

        Return database.ExecuteScalar()
    End Function


    ''' <summary>
    ''' Uses the "humanly" connection and counts the returned rows instead of reading a scalar.
    ''' </summary>
    Public Shared Function GetTempListCount(ByVal uid As Integer) As Integer

        Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance()

        database.NewCommand("humanly")
        database.CommandText = "[WELVALIA.CommonClass.dayoff.UsageUtiltiy_6]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__uid", uid)

        Dim tb As DataTable = database.GetDataTable("")

        Return tb.Rows.Count
    End Function

    ''' <summary>
    ''' Reads a scalar through the "Reward" connection, converted to Integer on return.
    ''' </summary>
    Public Shared Function GetRewardCount(ByVal uid As Integer) As Integer

        Dim database As Db.GenericDb = Db.GenericDb.GetDbInstance()

        database.NewCommand("Reward")
        database.CommandText = "[WELVALIA.CommonClass.dayoff.UsageUtiltiy_7]"
        database.CommandType = CommandType.StoredProcedure
        database.ParametersAdd("@__uid", uid)

        Return database.ExecuteScalar()
    End Function

End Class
End Namespace
