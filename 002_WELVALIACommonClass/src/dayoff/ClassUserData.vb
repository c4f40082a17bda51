' Loads one person's record through a stored procedure, looked up by numeric uid or by work id,
' and exposes its fields as read-only properties. Each constructor fills dt_user with the result
' table and builds a PeopleLdapClass and a HumClasssetStruct from its first row. Most properties
' read either that row directly or one of those two wrappers. Others, such as the manager checks,
' the role name, the org lookups and the per-level department lookups, run a fresh stored
' procedure keyed by Uid on every read. PersonMemo is created on first access and reused after
' that.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data

Namespace dayoff
    Public Class ClassUserData
        ''' <summary>
        ''' Result table of the lookup procedure. Every property that indexes Rows(0) relies on the
        ''' constructors having thrown if this table came back empty.
        ''' </summary>
        Private dt_user As DataTable
        ''' <summary>
        ''' Built from the same first row as dt_user. It backs Uid, the date fields, the post fields
        ''' and most other properties that do not read a column directly.
        ''' </summary>
        Private m_People As WELVALIA.CommonClass.setting.PeopleLdapClass
        ''' <summary>
        ''' Cache for the PersonMemo property; it stays Nothing until that property is first read.
        ''' </summary>
        Private PersonMemoValue As WELVALIA.CommonClass.ApplyAccount.PersonMemo

        ''' <summary>
        ''' Built from the first user row. The Nt and El time strings and DayMins all read from it.
        ''' </summary>
        Private m_HumClasssetStruct As WELVALIA.CommonClass.hum_classset.HumClasssetStruct

        Public ReadOnly Property ValidData() As Boolean
            Get
                ' Both constructors throw when no row is found, so any instance that was
                ' constructed successfully reports True here.
                If dt_user.Rows.Count = 0 Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        ''' <summary>
        ''' Looks up the person by numeric uid and throws if no row matches.
        ''' </summary>
        Sub New(ByVal uid As Integer)

            NewUid(uid)

        End Sub

        ''' <summary>
        ''' Looks up the person by work id, falling back to treating the work id as a uid when no
        ''' row matches.
        ''' </summary>
        Sub New(ByVal workId As String)

            NewWorkId(workId)

        End Sub

        ''' <summary>
        ''' Fills dt_user from the uid lookup procedure and builds both wrappers from its first row.
        ''' NewWorkId also calls it as a fallback, and then it overwrites dt_user.
        ''' </summary>
        Private Sub NewUid(ByVal uid As Integer)

            Dim wkOd As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            wkOd.NewCommand()
            wkOd.CommandText = "[WELVALIA.CommonControl.dayoff.user_1]"
            wkOd.CommandType = CommandType.StoredProcedure
            wkOd.ParametersAdd("@__uid", uid)

            dt_user = wkOd.GetDataTable("")

            ' Stops before the wrappers are built, because both need Rows(0) and would fail with
            ' an index error on an empty table. The message carries the uid that was searched for.
            If dt_user.Rows.Count = 0 Then
                Throw New Exception("無法找到人員資料Uid: " & uid)
            End If

            ' The struct and the PeopleLdapClass both read this same first row, and any further
            ' rows in the result are ignored.
            m_HumClasssetStruct = New WELVALIA.CommonClass.hum_classset.HumClasssetStruct(dt_user.Rows(0))

            m_People = New WELVALIA.CommonClass.setting.PeopleLdapClass()

            m_People.SetRow(dt_user.Rows(0))

        End Sub


        ''' <summary>
        ''' Same steps as NewUid but with the work-id procedure. The parameter is passed as a
        ''' string, so nothing checks that it is numeric before the query.
        ''' </summary>
        Private Sub NewWorkId(ByVal workId As String)

            Dim wkOd As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            wkOd.NewCommand()
            wkOd.CommandText = "[WELVALIA.CommonControl.dayoff.user_3]"
            wkOd.CommandType = CommandType.StoredProcedure
            wkOd.ParametersAdd("@__workId", workId)

            dt_user = wkOd.GetDataTable("")
            ' With no match by work id, the text is tried as a numeric uid, so work id "1234"
            ' becomes uid 1234. NewUid then replaces dt_user and builds both wrappers itself.
            If dt_user.Rows.Count = 0 Then
                Try
                    NewUid(Integer.Parse(workId))
                Catch ex As Exception

                    Throw New Exception("無法找到人員資料WorkId: " & workId)
                End Try
            End If

            ' Reached either with the work-id row or, after the fallback, with the row NewUid
            ' loaded. In the fallback case this rebuilds both wrappers from the same row NewUid
            ' already used.
            m_HumClasssetStruct = New WELVALIA.CommonClass.hum_classset.HumClasssetStruct(dt_user.Rows(0))

            m_People = New WELVALIA.CommonClass.setting.PeopleLdapClass()

            m_People.SetRow(dt_user.Rows(0))

        End Sub


        Public ReadOnly Property PersonMemo() As WELVALIA.CommonClass.ApplyAccount.PersonMemo
            Get
                ' Created from Uid on the first read; every later read returns the same instance.
                If PersonMemoValue Is Nothing Then
                    PersonMemoValue = New WELVALIA.CommonClass.ApplyAccount.PersonMemo(Uid)
                End If
                Return PersonMemoValue
            End Get
        End Property

        Public ReadOnly Property HumClasssetStruct() As WELVALIA.CommonClass.hum_classset.HumClasssetStruct
            Get
                Return m_HumClasssetStruct
            End Get
        End Property

        ''' <summary>
        ''' Uid comes from the PeopleLdapClass, not from dt_user. IsManager, MaxRoleName, PersonMemo
        ''' and the per-level lookups all key their queries on it.
        ''' </summary>
        Public ReadOnly Property Uid() As Integer
            Get
                Return m_People.Uid
            End Get
        End Property

        Public ReadOnly Property Id() As String
            Get
                Return m_People.Id
            End Get
        End Property

        Public ReadOnly Property WorkId() As String
            Get
                Return m_People.WorkId
            End Get
        End Property

        Public ReadOnly Property Dn() As String
            Get
                Return m_People.Dn
            End Get
        End Property

        Public ReadOnly Property IsSchedule() As String
            Get
                Return m_People.IsSchedule
            End Get
        End Property

        Public ReadOnly Property HaveinterruptValue() As String
            Get
                Return m_People.HaveinterruptValue
            End Get
        End Property

        Public ReadOnly Property IfCardFree() As Integer
            Get
                Return m_People.IfCardFree
            End Get
        End Property

        Public ReadOnly Property RoleClassid() As Integer
            Get
                Return m_People.Roleclassid
            End Get
        End Property

        Public ReadOnly Property RoleClassName() As String
            Get
				' Unlike RoleClassid, this goes through HumanlyUtility by uid instead of reading
				' the loaded data.
				Return WELVALIA.CommonClass.humanly.HumanlyUtility.GetRoleClassName(m_People.Uid)
            End Get
        End Property

        Public ReadOnly Property Salary() As Integer
            Get
                Return m_People.Salary
            End Get
        End Property

        Public ReadOnly Property IsManager() As Boolean
            Get
                ' The query runs on every read and is not cached. The person counts as a manager
                ' when the procedure returns at least one row.
                Dim wkOd As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
                ' The on-demand queries in this class call NewCommand with "WELVALIA", while the
                ' constructors use the parameterless overload.
                wkOd.NewCommand("WELVALIA")
                wkOd.CommandText = "[WELVALIA.CommonClass.dayoff.ClassUserData_1]"
                wkOd.CommandType = CommandType.StoredProcedure
                wkOd.ParametersAdd("@__uid", Uid)
                Dim dt_mgr As DataTable = wkOd.GetDataTable("")
                If dt_mgr.Rows.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public ReadOnly Property IsManager2() As Boolean
            Get
                Dim wkOd As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
                wkOd.NewCommand("WELVALIA")
                wkOd.CommandText = "[WELVALIA.CommonClass.dayoff.ClassUserData_2]"
                wkOd.CommandType = CommandType.StoredProcedure
                wkOd.ParametersAdd("@__uid", Uid)
                ' Same row-count test as IsManager, but the procedure also receives the
                ' Attendance.IncludeFirstLevelMgrRoleClassId application setting, so the result
                ' can change with configuration.
                wkOd.ParametersAdd("@__includeFirstLevelMgrRoleClassId", WELVALIA.CommonClass.Param.Current.Application("Attendance.IncludeFirstLevelMgrRoleClassId"))
                Dim dt_mgr As DataTable = wkOd.GetDataTable("")
                If dt_mgr.Rows.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public ReadOnly Property MaxRoleName() As String
            Get
                Dim wkOd As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
                wkOd.NewCommand("WELVALIA")
                wkOd.CommandText = "[WELVALIA.CommonControl.dayoff.user_5]"
                wkOd.CommandType = CommandType.StoredProcedure
                wkOd.ParametersAdd("@__uid", Uid)
                Dim dt_role As DataTable = wkOd.GetDataTable("")
                ' Takes rolename from the first row only. If the procedure returns no rows,
                ' Rows(0) throws instead of yielding an empty name.
                Return dt_role.Rows(0)("rolename")
            End Get
        End Property

        Public ReadOnly Property Postid() As Integer
            Get
                Return m_People.Postid
            End Get
        End Property

        Public ReadOnly Property PostTypeId() As Integer
            Get
                Return m_People.PostTypeId
            End Get
        End Property

        Public ReadOnly Property Sysdnlevel() As Integer
            Get
                Return m_People.Sysdnlevel
            End Get
        End Property

        Public ReadOnly Property PostidName() As String
            Get
                Return m_People.PostidName
            End Get
        End Property

        ''' <summary>
        ''' Depdn, DepName and Depid read the loaded row, while the overloads taking sysdnlevel
        ''' further down query the database. Like the other plain column properties, a DBNull value
        ''' here fails the implicit conversion to the return type. Only BankCode, BankAccount, Photo
        ''' and Account test for DBNull first.
        ''' </summary>
        Public ReadOnly Property Depdn() As String
            Get
                Return dt_user.Rows(0)("depdn")
            End Get
        End Property
        Public ReadOnly Property DepName() As String
            Get
                Return dt_user.Rows(0)("depname")
            End Get
        End Property

        Public ReadOnly Property Depid() As String
            Get

                Return dt_user.Rows(0)("depid")
            End Get
        End Property

        Public ReadOnly Property DepidOrigin() As String
            Get
                Return dt_user.Rows(0)("depidOrigin")
            End Get
        End Property

        Public ReadOnly Property DepidRestday() As String
            Get

                Return dt_user.Rows(0)("depidRestday")
            End Get
        End Property

        Public ReadOnly Property CrkCode() As Integer
            Get
                Return dt_user.Rows(0)("crkcod")
            End Get
        End Property


        Public ReadOnly Property AvdayType() As Integer
            Get
                Return dt_user.Rows(0)("avdaytype")
            End Get
        End Property

        Public ReadOnly Property WorkTime() As Integer
            Get
                Return dt_user.Rows(0)("worktime")
            End Get
        End Property

        Public ReadOnly Property Classset() As Integer
            Get
                Return dt_user.Rows(0)("classset")
            End Get
        End Property

        Public ReadOnly Property Admin() As Integer
            Get
                Return dt_user.Rows(0)("admin") '0未組 1已組 2為輔導員
            End Get
        End Property

        Public ReadOnly Property BankCode() As Integer
            Get
                ' DBNull is mapped to 0 so the Integer conversion is never attempted on it.
                If dt_user.Rows(0)("eippb_bankCode") IsNot DBNull.Value Then
                    Return dt_user.Rows(0)("eippb_bankCode")
                Else
                    Return 0
                End If

            End Get
        End Property

        Public ReadOnly Property BankAccount() As String
            Get
                ' A missing account comes back as String.Empty.
                If dt_user.Rows(0)("eippb_bankAccount") IsNot DBNull.Value Then
                    Return dt_user.Rows(0)("eippb_bankAccount")
                Else
                    Return String.Empty
                End If

            End Get
        End Property


        Public ReadOnly Property OverTimeSet() As Integer
            Get
                Return dt_user.Rows(0)("overtimeset")
            End Get
        End Property

        Public ReadOnly Property EmpCode() As Integer
            Get
                Return dt_user.Rows(0)("empcode")
            End Get
        End Property

        Public ReadOnly Property Militarytime() As Integer
            Get
                Return dt_user.Rows(0)("militarytime")  '有無役男薪資   '設定不同   0表示現役  24表示為預備役  20為為后備
            End Get
        End Property

        Public ReadOnly Property ReduceTime() As Integer
            Get
                Return dt_user.Rows(0)("reduceTime")  '扣減工時分鐘數 ,,,  0不需扣減   60需扣減1小時
            End Get
        End Property

        Public ReadOnly Property Point() As Integer
            Get
                Return dt_user.Rows(0)("point")
            End Get
        End Property

        Public ReadOnly Property PointUnit() As Integer
            Get
                Return dt_user.Rows(0)("pointUnit")
            End Get
        End Property


        Public ReadOnly Property AddManage() As Integer
            Get
                Return dt_user.Rows(0)("addManage")
            End Get
        End Property

        Public ReadOnly Property AddProfession() As Integer
            Get
                Return dt_user.Rows(0)("addProfession")
            End Get
        End Property

        Public ReadOnly Property MonthlySalary() As Integer
            Get
                Return dt_user.Rows(0)("monthlySalary")
            End Get
        End Property
        Public ReadOnly Property RecurrentPay() As Integer
            Get
                Return dt_user.Rows(0)("recurrentPay") '每月費用
            End Get
        End Property

        Public ReadOnly Property TotalSalary() As Integer
            Get
                ' Sum of four row columns, for example 30000 + 2000 + 1000 + 500 = 33500. Each
                ' addend goes through its own property, so a DBNull in any of them makes the whole
                ' sum fail.
                Return MonthlySalary + AddManage + AddProfession + RecurrentPay
            End Get
        End Property

        ''' <summary>
        ''' Indexed overload of Depdn. On every read it asks the database for the department dn at
        ''' the given level for this uid and returns the scalar converted to String.
        ''' </summary>
        Public ReadOnly Property Depdn(ByVal sysdnlevel As Integer) As String
            Get

                Dim wkOd As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
                wkOd.NewCommand("WELVALIA")
                wkOd.CommandText = "[WELVALIA.CommonControl.dayoff.user_4]"
                wkOd.CommandType = CommandType.StoredProcedure
                wkOd.ParametersAdd("@__uid", Uid)
                wkOd.ParametersAdd("@__sysdnlevel", sysdnlevel)
                Return wkOd.ExecuteScalar
            End Get
        End Property

        ''' <summary>
        ''' Indexed overload of DepName. It follows the same pattern as Depdn(sysdnlevel) but
        ''' returns the department name.
        ''' </summary>
        Public ReadOnly Property DepName(ByVal sysdnlevel As Integer) As String
            Get
                Dim wkOd As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
                wkOd.NewCommand("WELVALIA")
                wkOd.CommandText = "[WELVALIA.CommonControl.dayoff.user_6]"
                wkOd.CommandType = CommandType.StoredProcedure
                wkOd.ParametersAdd("@__uid", Uid)
                wkOd.ParametersAdd("@__sysdnlevel", sysdnlevel)
                Return wkOd.ExecuteScalar
            End Get
        End Property

        Public ReadOnly Property Orgiid() As String
            Get
                Dim wkOd As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
                wkOd.NewCommand("WELVALIA")
                wkOd.CommandText = "[WELVALIA.CommonControl.dayoff.user_9]"
                wkOd.CommandType = CommandType.StoredProcedure
                wkOd.ParametersAdd("@__uid", Uid)
                ' Returns "0" when the scalar is DBNull. Otherwise the procedure runs a second
                ' time to get the value that is returned, so each read of Orgiid executes it
                ' twice.
                If wkOd.ExecuteScalar Is DBNull.Value Then
                    Return "0"
                End If
                Return wkOd.ExecuteScalar

            End Get
        End Property

        '第一次發薪的dn(以部門為主)
        Public ReadOnly Property OrgidDn() As String
            Get
                Dim wkOd As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
                wkOd.NewCommand("WELVALIA")
                wkOd.CommandText = "[WELVALIA.CommonControl.dayoff.user_7]"
                wkOd.CommandType = CommandType.StoredProcedure
                wkOd.ParametersAdd("@__uid", Uid)
                ' When no value is stored, this falls back to the department dn at the FirstLevel
                ' setting minus one, so FirstLevel "3" gives Depdn(2). A non-numeric setting makes
                ' Integer.Parse throw. As in Orgiid, a non-null result comes from a second
                ' execution.
                If wkOd.ExecuteScalar Is DBNull.Value Then
                    Return Depdn(Integer.Parse(WELVALIA.CommonClass.Param.Current.Application("FirstLevel")) - 1)
                End If
                Return wkOd.ExecuteScalar
            End Get
        End Property

        '第一次發薪的name(以部門為主)
        Public ReadOnly Property OrgidName() As String
            Get
                Dim wkOd As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
                wkOd.NewCommand("WELVALIA")
                wkOd.CommandText = "[WELVALIA.CommonControl.dayoff.user_8]"
                wkOd.CommandType = CommandType.StoredProcedure
                wkOd.ParametersAdd("@__uid", Uid)
                If wkOd.ExecuteScalar Is DBNull.Value Then
                    ' Same fallback as OrgidDn but through DepName(FirstLevel - 1), so the name
                    ' corresponds to the level chosen for the dn.
                    Return DepName(Integer.Parse(WELVALIA.CommonClass.Param.Current.Application("FirstLevel")) - 1)
                End If
                Return wkOd.ExecuteScalar
            End Get
        End Property


        Public ReadOnly Property Name() As String
            Get
                Return dt_user.Rows(0)("name")
            End Get
        End Property

        Public ReadOnly Property EngName() As String
            Get
                Return dt_user.Rows(0)("engname")
            End Get
        End Property

        Public ReadOnly Property EmgName() As String
            Get
                Return dt_user.Rows(0)("emgname")
            End Get
        End Property
        Public ReadOnly Property EmgTel() As String
            Get
                Return dt_user.Rows(0)("emgtel")
            End Get
        End Property


        Public ReadOnly Property Photo() As Byte()
            Get
                Dim result As Byte()
                ' A DBNull photo yields a one-element array holding a single zero byte, so Length
                ' is 1 in that case, not 0.
                If dt_user.Rows(0)("photo") IsNot DBNull.Value Then
                    result = dt_user.Rows(0)("photo")
                Else
                    Dim arr_btye(0) As Byte
                    result = arr_btye

                End If
                Return result
            End Get
        End Property


        Public ReadOnly Property Gender() As String
            Get
                Return dt_user.Rows(0)("gender")
            End Get
        End Property
        Public ReadOnly Property Marriage() As String
            Get
                Return dt_user.Rows(0)("marriage")
            End Get
        End Property

        Public ReadOnly Property InterruptBack() As String
            Get
                Return dt_user.Rows(0)("interruptBack")
            End Get
        End Property

        Public ReadOnly Property InsSRC() As String
            Get
                Return dt_user.Rows(0)("insSRC")
            End Get
        End Property

        Public ReadOnly Property BAddressCode() As String
            Get
                Return dt_user.Rows(0)("baddresscode")
            End Get
        End Property

        Public ReadOnly Property BAddress() As String
            Get
                Return dt_user.Rows(0)("baddress")
            End Get
        End Property
        Public ReadOnly Property AddressCode() As String
            Get
                Return dt_user.Rows(0)("addresscode")
            End Get
        End Property
        Public ReadOnly Property Address() As String
            Get
                Return dt_user.Rows(0)("address")
            End Get
        End Property


        Public ReadOnly Property Language() As String
            Get

                Return dt_user.Rows(0)("language")
            End Get
        End Property

        Public ReadOnly Property Email() As String
            Get

                Return dt_user.Rows(0)("email")
            End Get
        End Property

        Public ReadOnly Property Tel() As String
            Get

                Return dt_user.Rows(0)("tel")
            End Get
        End Property

        Public ReadOnly Property CellPhone() As String
            Get

                Return dt_user.Rows(0)("cellPhone")
            End Get
        End Property

        Public ReadOnly Property PhoneExt() As String
            Get

                Return dt_user.Rows(0)("phoneExt")
            End Get
        End Property


        Public ReadOnly Property Smonth() As Integer
            Get
                Return m_People.Smonth
            End Get
        End Property

        Public ReadOnly Property Emonth() As Integer
            Get
                Return m_People.Emonth
            End Get
        End Property

        Public ReadOnly Property Ntamst() As String
            Get
                ' Each of these eight time properties formats one field of the struct built from
                ' the user row through its TimeSpanStr.
                Return m_HumClasssetStruct.Ntamst.TimeSpanStr
            End Get
        End Property

        Public ReadOnly Property Ntamet() As String
            Get
                Return m_HumClasssetStruct.Ntamet.TimeSpanStr
            End Get
        End Property

        Public ReadOnly Property Ntpmst() As String
            Get
                Return m_HumClasssetStruct.Ntpmst.TimeSpanStr
            End Get
        End Property

        Public ReadOnly Property Ntpmet() As String
            Get
                Return m_HumClasssetStruct.Ntpmet.TimeSpanStr
            End Get
        End Property

        Public ReadOnly Property Elamst() As String
            Get
                Return m_HumClasssetStruct.Elamst.TimeSpanStr
            End Get
        End Property

        Public ReadOnly Property Elamet() As String
            Get
                Return m_HumClasssetStruct.Elamet.TimeSpanStr
            End Get
        End Property

        Public ReadOnly Property Elpmst() As String
            Get
                Return m_HumClasssetStruct.Elpmst.TimeSpanStr
            End Get
        End Property

        Public ReadOnly Property Elpmet() As String
            Get
                Return m_HumClasssetStruct.Elpmet.TimeSpanStr
            End Get
        End Property

        Public ReadOnly Property DayMins() As Integer
            Get
                Return m_HumClasssetStruct.DayMins
            End Get
        End Property

        Public ReadOnly Property Emptime() As Integer
            Get
                Return m_People.Emptime
            End Get
        End Property

        Public ReadOnly Property IsSpecial() As Boolean
            Get
                ' The threshold is strict: Emptime 11 gives True and 12 gives False.
                If Emptime < 12 Then
                    Return True
                End If

                Return False
            End Get
        End Property

        Public ReadOnly Property Arrdate() As DateTime
            Get
                Return m_People.Arrdate
            End Get
        End Property

        Public ReadOnly Property Birth() As DateTime
            Get
                Return m_People.Birth
            End Get
        End Property

        Public ReadOnly Property InitialempDate() As Date
            Get
                Return m_People.Initialempdate
            End Get
        End Property

        Public ReadOnly Property Quitdate() As DateTime
            Get
                Return m_People.Quitdate
            End Get
        End Property

        ''' <summary>
        ''' 到職日是否已經跨年度
        ''' </summary>
        ''' <remarks>對人員而言檢查是否要跨年度</remarks>
        Public ReadOnly Property AcrossYear() As Boolean
            Get

                ' Compares today's date with the first day of month Smonth in the year after
                ' GetAvdayYear(Arrdate, Smonth). For example, a result of year Y with Smonth 4
                ' puts the threshold at April 1 of Y+1, and any day from then on returns True. An
                ' Smonth outside 1 to 12 makes the Date constructor throw.
                Dim toDay As Date = Date.Now.Date
                Dim ssDate As New Date(WELVALIA.CommonClass.Utility.ProcessUtility.GetAvdayYear(Arrdate, Smonth) + 1, Smonth, 1)
                If toDay >= ssDate Then
                    Return True
                End If

                Return False

            End Get
        End Property

        Public ReadOnly Property Account() As String
            Get
                ' When Account equals DBNull.Value, an empty string is returned instead of the raw
                ' value.
                If m_People.Account IsNot DBNull.Value Then
                    Return m_People.Account
                End If
                Return String.Empty
            End Get
        End Property
        ''' <summary>
        ''' 年齡
        ''' </summary>
        Public ReadOnly Property Age() As Integer
            Get
                ' Counts by calendar year only, plus one. Someone born in year Y is 31 throughout
                ' year Y+30, whether or not the birthday has passed.
                Return Now.Year - Birth.Year + 1
            End Get
        End Property

    End Class
End Namespace
