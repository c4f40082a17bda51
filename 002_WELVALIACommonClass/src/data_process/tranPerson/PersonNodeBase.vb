' Holds one person record from an import source, validates it when it is built, and stages it into
' a temporary table through a stored procedure, together with any records that share its key. A
' subclass fills the abstract fields in Init, and the constructor then runs the checks in a fixed
' order and records the first failure. SetDuplicated can later set a second status. Status reports
' the first-stage result whenever it is not Ok. InsertTmp writes the attached duplicates before
' the node itself.
Imports WELVALIA.CommonClass.Db

Namespace data_process.tranPerson
    Public MustInherit Class PersonNodeBase

        ''' <summary>
        ''' Result of the construction-time checks: Ok only when every check passed, otherwise the
        ''' code of the first check that failed.
        ''' </summary>
        Protected first_status As tranErrorCodePerson = tranErrorCodePerson.Init
        Private close As Boolean = False
        ''' <summary>
        ''' Set from outside after construction, for example to IdRepeat by SetDuplicated; Status
        ''' reads it only when first_status is Ok.
        ''' </summary>
        Protected second_status As tranErrorCodePerson = tranErrorCodePerson.Init

        Protected Shared space() As Char = {" "c, "　"c}

        ''' <summary>
        ''' Runs on the "WELVALIA" connection and passes Status as an integer. Rejected rows are staged
        ''' as well, carrying their error code.
        ''' </summary>
        Private Function RealInsertTmp() As Integer
            With GenericDb.GetDbInstance
                .NewCommand("WELVALIA")
                .CommandText = "[WELVALIA.humanly.data_process.tranPerson_1]"
                .CommandType = CommandType.StoredProcedure
                .ParametersAdd("@__workid", Workid)
                .ParametersAdd("@__id", Id)
                .ParametersAdd("@__name", Name)
                .ParametersAdd("@__depid", Depid)
                .ParametersAdd("@__engname", Engname)
                .ParametersAdd("@__postcode", Postcode)
                .ParametersAdd("@__rolecode", Rolecode)
                .ParametersAdd("@__crkcode", Crkcode)
                .ParametersAdd("@__arrdate", Arrdate)
                .ParametersAdd("@__initialempdate", Initialempdate)
                .ParametersAdd("@__birth", Birth)
                .ParametersAdd("@__email", Email)
                .ParametersAdd("@__tel", Tel)
                .ParametersAdd("@__gender", Gender)
                .ParametersAdd("@__status", CInt(Status))

                ' Returns whatever count ExecuteNonQuery reports for the procedure call.
                Return .ExecuteNonQuery()
            End With
        End Function

        ''' <summary>
        ''' Duplicates go first, so each call stages every node attached through SetDuplicated plus
        ''' this one; their return values are discarded and only this node's count is returned.
        ''' </summary>
        Public Function InsertTmp() As Integer
            Call InsertDuplicated()
            Return RealInsertTmp()
        End Function

        ''' <summary>
        ''' Does nothing when no duplicate was ever attached, since the list is created only on the
        ''' first SetDuplicated call.
        ''' </summary>
        Private Sub InsertDuplicated()
            If duplicated Is Nothing Then
                Exit Sub
            End If

            For Each child As PersonNodeBase In duplicated
                child.RealInsertTmp()
            Next

        End Sub

        ''' <summary>
        ''' Init must run before the checks because every check reads the abstract properties that a
        ''' subclass fills from obj.
        ''' </summary>
        Public Sub New(ByVal obj As Object)
            Init(obj)
            Call FirstStatusCheck()
        End Sub


        ''' <summary>
        ''' Runs the checks in the order name, department, id, role, crk, post, arrival date,
        ''' gender, and stops at the first non-Ok code, closing the node; a record with both an
        ''' empty name and an empty id reports NameEmpty only.
        ''' </summary>
        Private Function FirstStatusCheck() As tranErrorCodePerson

            first_status = CheckName()
            If first_status <> tranErrorCodePerson.Ok Then
                IsClosed = True
                Return first_status
            End If

            first_status = CheckDept()
            If first_status <> tranErrorCodePerson.Ok Then
                IsClosed = True
                Return first_status
            End If

            first_status = CheckId()
            If first_status <> tranErrorCodePerson.Ok Then
                IsClosed = True
                Return first_status
            End If

            first_status = CheckRole()
            If first_status <> tranErrorCodePerson.Ok Then
                IsClosed = True
                Return first_status
            End If

            first_status = CheckCrk()
            If first_status <> tranErrorCodePerson.Ok Then
                IsClosed = True
                Return first_status
            End If

            first_status = CheckPostid()
            If first_status <> tranErrorCodePerson.Ok Then
                IsClosed = True
                Return first_status
            End If

            first_status = CheckArrdate()
            If first_status <> tranErrorCodePerson.Ok Then
                IsClosed = True
                Return first_status
            End If

            first_status = CheckGender()
            If first_status <> tranErrorCodePerson.Ok Then
                IsClosed = True
                Return first_status
            End If


            Return first_status
        End Function

        Public Property IsClosed() As Boolean
            Get
                Return close
            End Get
            Set(ByVal Value As Boolean)
                close = Value
            End Set
        End Property

        Public Property SecondStatus() As tranErrorCodePerson
            Get
                Return second_status
            End Get
            Set(ByVal value As tranErrorCodePerson)
                second_status = value
            End Set
        End Property

        ''' <summary>
        ''' A node with an empty department reports DepidEmpty even if it is later flagged as a
        ''' repeat; a node that passed every check reports second_status, which stays Init unless
        ''' something sets it.
        ''' </summary>
        Public ReadOnly Property Status() As tranErrorCodePerson
            Get
                If first_status <> tranErrorCodePerson.Ok Then
                    Return first_status
                Else
                    Return second_status
                End If
            End Get
        End Property

        Private duplicated As ArrayList
        ''' <summary>
        ''' Called on the node already held for a key, with the newcomer as the argument. Both nodes
        ''' are closed and marked IdRepeat unless already closed, so an earlier validation failure
        ''' keeps its own code. The newcomer is appended to this node's list so InsertTmp stages it
        ''' too, and a third record with the same key joins the same list.
        ''' </summary>
        Public Sub SetDuplicated(ByVal node As PersonNodeBase)
            If Not node.IsClosed Then
                '設置為已關閉...重複的node
                node.SecondStatus = tranErrorCodePerson.IdRepeat
                node.IsClosed = True
            End If

            If Not Me.IsClosed Then
                '設置為已關閉..重複的node
                SecondStatus = tranErrorCodePerson.IdRepeat
                IsClosed = True
            End If

            If duplicated Is Nothing Then
                duplicated = New ArrayList()
            End If

            duplicated.Add(node)
        End Sub

        Protected MustOverride Sub Init(ByVal obj As Object)

        Public MustOverride ReadOnly Property Id() As String
        Public MustOverride ReadOnly Property Workid() As String
        Public MustOverride ReadOnly Property Name() As String
        Public MustOverride ReadOnly Property Engname() As String
        Public MustOverride ReadOnly Property Depid() As String
        Public MustOverride ReadOnly Property Postcode() As String
        Public MustOverride ReadOnly Property Rolecode() As String
        Public MustOverride ReadOnly Property Crkcode() As String
        Public MustOverride ReadOnly Property Arrdate() As String
        Public MustOverride ReadOnly Property Initialempdate() As String
        Public MustOverride ReadOnly Property Birth() As String
        Public MustOverride ReadOnly Property Tel() As String
        Public MustOverride ReadOnly Property Email() As String
        Public MustOverride ReadOnly Property Gender() As String

#Region " 下面的函數是返回 Ok 時 ... 數據是合法的 "
        ''' <summary>
        ''' None of these checks queries the database; for most of them an empty string is the only
        ''' failure.
        ''' </summary>
        Public Function CheckName() As tranErrorCodePerson
            '組織人員名稱檢查

            If Me.Name = "" Then
                Return tranErrorCodePerson.NameEmpty
            End If

            Return tranErrorCodePerson.Ok
        End Function

        Public Function CheckDept() As tranErrorCodePerson
            ' 檢查...部門是否存在
            If Me.Depid = "" Then
                Return tranErrorCodePerson.DepidEmpty
            End If

            Return tranErrorCodePerson.Ok
        End Function

        Public Function CheckId() As tranErrorCodePerson
            ' 檢查...帐号是否存在
            If Me.Id = "" Then
                Return tranErrorCodePerson.IdEmpty
            End If


            Return tranErrorCodePerson.Ok
        End Function

        ' 檢查...角色是否存在
        Public Function CheckRole() As tranErrorCodePerson
            If Me.Rolecode = "" Then
                Return tranErrorCodePerson.RoleEmpty
            End If

            Return tranErrorCodePerson.Ok
        End Function
        ' 檢查...崗位是否存在
        Public Function CheckCrk() As tranErrorCodePerson
            If Me.Crkcode = "" Then
                Return tranErrorCodePerson.CrkEmpty
            End If
            Return tranErrorCodePerson.Ok
        End Function

        '檢查...職級是否存在
        Public Function CheckPostid() As tranErrorCodePerson
            If Me.Postcode = "" Then
                Return tranErrorCodePerson.PostidEmpty
            End If

            Return tranErrorCodePerson.Ok
        End Function
        '檢查...到職日期是否存在及格式
        Public Function CheckArrdate() As tranErrorCodePerson
            If Me.Arrdate = "" Then
                Return tranErrorCodePerson.ArrdateEmpty
            End If

            ' Date.Parse follows the current culture, so the same text can pass on one machine and
            ' fail on another depending on regional settings; any text it cannot read gives
            ' ArrdateFormatError.
            Try
                Date.Parse(Arrdate)
            Catch ex As Exception
                Return tranErrorCodePerson.ArrdateFormatError
            End Try

            Return tranErrorCodePerson.Ok
        End Function

        '檢查...性別是否存在
        Public Function CheckGender() As tranErrorCodePerson
            If Me.Gender = "" Then
                Return tranErrorCodePerson.GenderEmpty
            End If

            ' The comparison is exact and case-sensitive, so a lowercase m or a value padded with
            ' spaces fails with GenderFormatError.
            If Me.Gender <> "M" And Me.Gender <> "F" Then
                Return tranErrorCodePerson.GenderFormatError
            End If

            Return tranErrorCodePerson.Ok
        End Function
#End Region

    End Class
End Namespace
