' Models one leave-limit rule and its child filter sets, each read and written through stored
' procedures on the humanly connection. A rule holds a headcount or a percentage and the
' department values it covers, as param XML. Sets of vacation types, posts, role classes, employee
' codes and effective date ranges are keyed by the rule's id. Loading by id reads the master row
' and then each child set, while a rule built from raw values has id -1 and is stored through
' Save, which returns a reloaded copy. Contains decides whether a rule applies, and
' GetPeopleLimitNumber turns the rule into a headcount.
Imports System.Collections.Generic
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility.TimeCalculate

Namespace VacationLimit

    ''' <summary>
    ''' 假單上限物件
    ''' </summary>
    ''' <remarks></remarks>
    Public Class VacationLimitObject

        ''' <summary>
        ''' -1 marks a rule not yet in the database; Save requires a negative id before it inserts.
        ''' </summary>
        Private Vlid As Integer = -1
        ''' <summary>
        ''' Param XML of department values as XmlParameter builds it, root tags included.
        ''' </summary>
        Private DnXml As String
        Private Type As VacationLimitCheckType
        ''' <summary>
        ''' Only the field that matches Type is meaningful; SetValue fills that one and leaves the
        ''' other at zero.
        ''' </summary>
        Private Number As Integer = 0
        Private Percent As Double = 0
        Private Admin As Integer
        Private ModifyTime As DateTime
        Private RoleClasses As VaclimitRoleClasses
        Private Vacations As VaclimitVacations
        Private Ranges As VaclimitRange
        Private Posts As VaclimitPosts
        Private Empcodes As VacationLimitEmpcode
        Private Memo As String = ""

        ''' <summary>
        ''' 產生假單上限物件
        ''' </summary>
        ''' <param name="dnXml">部門母節點</param>
        ''' <param name="type">檢查類型</param>
        ''' <param name="value">上限值</param>
        ''' <param name="memo">管理者備註</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal dnXml As String, ByVal type As VacationLimitCheckType, ByVal value As Double, ByVal admin As Integer, ByVal memo As String)
            ' The child sets start empty, and Ranges is not created here, so VRanges returns
            ' Nothing for a rule built this way.
            Vlid = -1
            Me.DnXml = dnXml
            Me.Type = type
            Me.Admin = admin
            ' SetValue reads Type, so Type has to be assigned first.
            SetValue(value)

            Vacations = New VaclimitVacations
            Posts = New VaclimitPosts
            RoleClasses = New VaclimitRoleClasses
            Empcodes = New VacationLimitEmpcode
            Me.Memo = memo
        End Sub

        Public Sub New(ByVal id As Integer)
            ' GetDataRow throws when no master row exists for the id.
            Me.New(GetDataRow(id))
        End Sub

        Public Sub New(ByVal dr As DataRow)
            ' Vlid is set first because RenderDnXml and every child-set constructor below query by
            ' it.
            Vlid = Integer.Parse(dr.Item("humvl_id").ToString)
            DnXml = RenderDnXml()
            Type = CType(Integer.Parse(dr.Item("humvl_checkType").ToString), VacationLimitCheckType)
            ' The column is parsed as Double, and CInt then rounds to the nearest integer, with .5
            ' going to the even neighbour.
            Number = CInt(Double.Parse(dr.Item("humvl_number").ToString))
            Percent = Double.Parse(dr.Item("humvl_percent").ToString)
            Admin = Integer.Parse(dr.Item("humvl_admin").ToString)
            ModifyTime = DateTime.Parse(dr.Item("humvl_ts").ToString)
            Vacations = New VaclimitVacations(Vlid)
            Posts = New VaclimitPosts(Vlid)
            RoleClasses = New VaclimitRoleClasses(Vlid)
            Ranges = New VaclimitRange(Vlid)
            Empcodes = New VacationLimitEmpcode(Vlid)
            Me.Memo = dr.Item("humvl_memo").ToString
        End Sub

        ''' <summary>
        ''' Adds one param per department row, with the value in a value attribute. The result
        ''' includes the root tags, and with no rows it is the bare root element.
        ''' </summary>
        Private Function RenderDnXml() As String
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.VacationLimit.VacationLimitObject_5]"
            db.ParametersAdd("@__humvl_id", Vlid)
            Dim dt As DataTable = db.GetDataTable("")
            Dim xprocache As New XmlParameter
            For Each dr As DataRow In dt.Rows
                xprocache.AddParam()
                xprocache.AddParamValue("value", dr.Item("humvld_dn"), XmlParameterElementMode.Attribute)
            Next
            Return xprocache.InnerXml
        End Function

        ''' <summary>
        ''' Stores value into the field for the current Type; for any other Type nothing is stored.
        ''' </summary>
        Private Sub SetValue(ByVal value As Double)
            If Type = VacationLimitCheckType.Number Then
                Number = Integer.Parse(value)
            End If
            If Type = VacationLimitCheckType.Percentage Then
                Percent = value
            End If
        End Sub

        Public ReadOnly Property GetID() As Integer
            Get
                Return Vlid
            End Get
        End Property

        Public ReadOnly Property GetMemo() As String
            Get
                Return Memo
            End Get
        End Property

        Public ReadOnly Property GetCheckType() As Integer
            Get
                Return Type
            End Get
        End Property

        Public ReadOnly Property GetDNXml() As String
            Get
                Return DnXml
            End Get
        End Property

        ''' <summary>
        ''' Number and Percent are returned as text through implicit conversion, and Save passes
        ''' them on in that form.
        ''' </summary>
        Public ReadOnly Property GetNumber() As String
            Get
                Return Number
            End Get
        End Property

        Public ReadOnly Property GetPercent() As String
            Get
                Return Percent
            End Get
        End Property

        Public ReadOnly Property GetAdmin() As String
            Get
                Return Admin
            End Get
        End Property

        ''' <summary>
        ''' Only an unsaved rule (negative id) is inserted, and any other rule makes this throw. The
        ''' procedure's scalar result is taken as the new id, and the rule is reloaded from the
        ''' database, so the returned object carries the id and child sets while vlo itself is
        ''' unchanged. Child sets are not written here; they go through VaclimitPosts.Save and
        ''' VacationLimitEmpcode.Save with the returned id.
        ''' </summary>
        Public Overloads Shared Function Save(ByVal vlo As VacationLimitObject) As VacationLimitObject
            If vlo.GetID < 0 Then
                Dim db As GenericDb = GenericDb.GetDbInstance
                db.NewCommand("humanly")
                db.CommandType = CommandType.StoredProcedure
                db.CommandText = "[WELVALIA.CommonClass.VacationLimit.VacationLimitObject_2]"
                db.ParametersAdd("@__dn", vlo.GetDNXml)
                db.ParametersAdd("@__checktype", vlo.GetCheckType)
                db.ParametersAdd("@__number", vlo.GetNumber)
                db.ParametersAdd("@__percent", vlo.GetPercent)
                db.ParametersAdd("@__memo", vlo.GetMemo)
                db.ParametersAdd("@__admin", vlo.GetAdmin)
                ' The scalar result is converted to text and parsed, so an empty or non-numeric
                ' result throws.
                Dim id As Integer = Integer.Parse(db.ExecuteScalar)
                Return New VacationLimitObject(id)
            End If
            Throw New Exception("非初生物件: VacationLimitObject  不能執行Save")
        End Function

        Public Function HaveContain(ByVal vaid As Integer, ByVal postid As Integer, ByVal roleclassid As Integer) As Boolean

            Return False
        End Function

        ''' <summary>
        ''' Appends 人 for a headcount or % for a percentage; for example, Number 3 gives 3人 and
        ''' Percent 12.5 gives 12.5%.
        ''' </summary>
        Public Function ValueString() As String
            Dim Str As String
            If Type = VacationLimitCheckType.Number Then
                Str = Number.ToString & "人"
            ElseIf Type = VacationLimitCheckType.Percentage Then
                Str = Percent.ToString & "%"
            Else
            End If
            Return Str
        End Function

        ''' <summary>
        ''' Only the first returned row is used, and an empty result throws
        ''' IndexOutOfRangeException.
        ''' </summary>
        Private Overloads Shared Function GetDataRow(ByVal vlid As Integer) As DataRow
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.VacationLimit.VacationLimitObject_1]"
            db.ParametersAdd("@__vlid", vlid)
            Dim dt As DataTable = db.GetDataTable("")
            Return dt.Rows(0)
        End Function

        Public ReadOnly Property VRoleClasses() As VaclimitRoleClasses
            Get
                Return RoleClasses
            End Get
        End Property

        Public ReadOnly Property VPosts() As VaclimitPosts
            Get
                Return Posts
            End Get
        End Property

        Public ReadOnly Property VRanges() As VaclimitRange
            Get
                Return Ranges
            End Get
        End Property

        Public ReadOnly Property VVacations() As VaclimitVacations
            Get
                Return Vacations
            End Get
        End Property

        Public ReadOnly Property VEmpcode() As VacationLimitEmpcode
            Get
                Return Empcodes
            End Get
        End Property

        ''' <summary>
        ''' Removes the stored rows by Vlid, child sets before the master row, while the in-memory
        ''' object keeps its data. The date-range set is not among the sets deleted here.
        ''' </summary>
        Public Sub Delete()
            '刪除職務級別
            Me.RoleClasses.Delete()
            '刪除職務類別
            Me.Posts.Delete()
            '刪除假別
            Me.Vacations.Delete()
            '刪除員工工號
            Me.VEmpcode.Delete()
            '刪除本體
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.VacationLimit.VacationLimitObject_3]"
            db.ParametersAdd("@__vlid", Vlid)
            db.ExecuteScalar()
        End Sub

        ''' <summary>
        ''' A filter set restricts only when it is non-empty, and an empty set accepts any id. Ids
        ''' are compared as strings against the set keys. For example, with vacations {3,5}, no
        ''' posts and role classes {2}, vaid 5 passes and posts pass, but roleclassid 7 fails, so
        ''' the result is False. Employee codes and date ranges are not checked here.
        ''' </summary>
        Public Function Contains(ByVal vaid As Integer, ByVal postid As Integer, ByVal roleclassid As Integer) As Boolean
            Dim IsPass As Boolean = True
            '檢查假別
            If Me.Vacations.Count > 0 Then
                If Not Me.Vacations.HasVacationId(vaid.ToString) Then
                    ' IsPass only moves from True to False, so a single failed filter decides the
                    ' result, though the later checks still run.
                    If IsPass Then
                        IsPass = False
                    End If
                End If
            End If
            '檢查職務類別
            If Me.Posts.Count > 0 Then
                If Not Me.Posts.HasPostId(postid.ToString) Then
                    If IsPass Then
                        IsPass = False
                    End If
                End If
            End If
            '檢查職務級別
            If Me.RoleClasses.Count > 0 Then
                If Not Me.RoleClasses.HasRoleClassId(roleclassid.ToString) Then
                    If IsPass Then
                        IsPass = False
                    End If
                End If
            End If
            Return IsPass
        End Function

        ''' <summary>
        ''' 取得回傳部門總人數
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetTotalPeople() As Integer
            ' Sends the department XML together with the post and role-class param XML, where an
            ' empty set becomes the bare root element. The total is read from the totalppl column
            ' of the first row, so an empty result throws.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.VacationLimit.VacationLimitObject_4]"
            db.ParametersAdd("@__dn", DnXml)
            db.ParametersAdd("@__poststr", Posts.GetValueXml)
            db.ParametersAdd("@__roleclassstr", RoleClasses.GetValueXml)
            Dim dt As DataTable = db.GetDataTable("")
            Return Integer.Parse(dt.Rows(0)("totalppl").ToString)
        End Function

        ''' <summary>
        ''' 取回設定的人數上限.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetPeopleLimitNumber() As Integer
            ' For a Type other than these two, the result stays 0.
            Dim totalPpl As Integer
            If Type = VacationLimitCheckType.Number Then
                totalPpl = Me.Number
            ElseIf Type = VacationLimitCheckType.Percentage Then
                ' Percent is in percent units, and Fix truncates: 30% of 17 people is 5.1, which
                ' gives 5. Each call queries the total again.
                totalPpl = Fix(Me.Percent / 100 * GetTotalPeople)
            Else
                '此狀況不可能發生
            End If
            Return totalPpl
        End Function
    End Class


    ''' <summary>
    ''' 假單上限物件 職務類別資料集合
    ''' </summary>
    ''' <remarks></remarks>
    Public Class VaclimitPosts
        ''' <summary>
        ''' Maps each post id, as text, to its post name.
        ''' </summary>
        Private Posts As Hashtable = New Hashtable
        Private MasterId As Integer = 0
        ''' <summary>
        ''' Loads one rule's post set; a post id returned twice makes Hashtable.Add throw.
        ''' </summary>
        Sub New(ByVal masterid As Integer)
            Me.MasterId = masterid
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.VacationLimit.VaclimitPosts_1]"
            db.ParametersAdd("@__masterid", masterid)
            Dim dt As DataTable = db.GetDataTable("")
            For Each dr As DataRow In dt.Rows
                Me.Posts.Add(dr.Item("humvlp_postid").ToString, dr.Item("eippc_name").ToString)
            Next
        End Sub

        ''' <summary>
        ''' Creates an empty set for an unsaved rule, with MasterId left at 0, which Delete would
        ''' then send.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Inserts one row per id, with one procedure call each. Elements must convert to Integer,
        ''' and duplicates are sent as given.
        ''' </summary>
        Public Shared Sub Save(ByVal masterid As Integer, ByVal postsList As ArrayList)
            For Each postid As Integer In postsList
                Dim db As GenericDb = GenericDb.GetDbInstance
                db.NewCommand("humanly")
                db.CommandType = CommandType.StoredProcedure
                db.CommandText = "[WELVALIA.CommonClass.VacationLimit.VaclimitPosts_2]"
                db.ParametersAdd("@__masterid", masterid)
                db.ParametersAdd("@__postid", postid)
                db.ExecuteScalar()
            Next
        End Sub

        ''' <summary>
        ''' Turns the text keys back into integers, in Hashtable order.
        ''' </summary>
        Public Function GetSelectedList() As ArrayList
            Dim result As New ArrayList
            For Each val As String In Me.Posts.Keys
                result.Add(Integer.Parse(val))
            Next
            Return result
        End Function

        Public Sub Delete()
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.VacationLimit.VaclimitPosts_3]"
            db.ParametersAdd("@__masterid", MasterId)
            db.ExecuteScalar()
        End Sub

        ''' <summary>
        ''' 取得顯示清單
        ''' </summary>
        ''' <param name="separate">分隔字元 預設&lt;br /&gt;</param>
        ''' <returns>處理後的字串</returns>
        ''' <remarks></remarks>
        Public Function GetListString(Optional ByVal separate As String = "<br />") As String
            ' Joins post names in Hashtable order, not load order. Because an empty result marks
            ' the first item, an empty name adds nothing and no separator.
            Dim result As String = ""
            For Each val As String In Me.Posts.Values
                If result = "" Then
                    result = val
                Else
                    result = result & separate & val
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' 取得值清單,以逗號隔開
        ''' </summary>
        ''' <returns>處理後的字串</returns>
        ''' <remarks></remarks>
        Public Function GetValueString() As String
            ' For example, keys 3 and 8 give "3,8" or "8,3", depending on Hashtable order.
            Dim result As String = ""
            For Each val As String In Me.Posts.Keys
                If result = "" Then
                    result = val
                Else
                    result = result & "," & val
                End If
            Next
            Return result
        End Function
        ''' <summary>
        ''' Gives param XML with root tags, one value attribute per post id; this is the form
        ''' GetTotalPeople sends.
        ''' </summary>
        Public Function GetValueXml() As String
            Dim xmlPM As New XmlParameter
            For Each val As String In Me.Posts.Keys
                xmlPM.AddParam()
                xmlPM.AddParamValue("value", val)
            Next
            Return xmlPM.InnerXml
        End Function
        ''' <summary>
        ''' Keys are strings, so callers pass id.ToString, as Contains does.
        ''' </summary>
        Public Function HasPostId(ByVal postid As String) As Boolean
            Return Me.Posts.ContainsKey(postid)
        End Function
        ''' <summary>
        ''' 個數
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Count() As Integer
            Get
                Return Posts.Count
            End Get
        End Property
    End Class
    ''' <summary>
    ''' 取回類別資料結構
    ''' </summary>
    ''' <remarks></remarks>
    Public Class VaclimitRangeStruct
        ''' <summary>
        ''' Both ends default to NullDateTime from TimeCalculate until they are set.
        ''' </summary>
        Private SdateValue As DateTime = NullDateTime
        Private EdateValue As DateTime = NullDateTime

        Sub New()

        End Sub

        Sub New(ByVal sdate As DateTime, ByVal edate As DateTime)
            SdateValue = sdate
            EdateValue = edate
        End Sub

        Public Property Sdate() As DateTime
            Get
                Return SdateValue
            End Get
            Set(ByVal value As DateTime)
                SdateValue = value
            End Set
        End Property

        Public Property Edate() As DateTime
            Get
                Return EdateValue
            End Get
            Set(ByVal value As DateTime)
                EdateValue = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' 設置生效期間 容器
    ''' </summary>
    ''' <remarks></remarks>
    Public Class VaclimitRange
        Private RangeValue As List(Of VaclimitRangeStruct) = New List(Of VaclimitRangeStruct)
        Private MasterId As Integer = 0
        ''' <summary>
        ''' Loads the rule's date ranges. CDate is applied to both columns, so a null date in any
        ''' row throws.
        ''' </summary>
        Sub New(ByVal masterid As Integer)
            Me.MasterId = masterid
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.VacationLimit.VaclimitRange_1]"
            db.ParametersAdd("@__masterid", masterid)
            Dim dt As DataTable = db.GetDataTable("")
            For Each dr As DataRow In dt.Rows
                Dim rs As VaclimitRangeStruct = New VaclimitRangeStruct(CDate(dr.Item("humvlr_sdate")), CDate(dr.Item("humvlr_edate")))
                Me.RangeValue.Add(rs)
            Next
        End Sub
        Public ReadOnly Property Range() As List(Of VaclimitRangeStruct)
            Get
                Return Me.RangeValue
            End Get
        End Property

        ''' <summary>
        ''' 判斷某日期是否在生效日區間內
        ''' </summary>
        ''' <param name="currentDay">要判斷的日期</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function IsRangeInclude(ByVal currentDay As DateTime) As Boolean
            ' An empty list means the rule is in effect on any date. Both ends are inclusive and
            ' include the time of day: with Edate at midnight on the 5th, midnight on the 5th is
            ' inside but 9:00 that day is not.
            If Range.Count = 0 Then Return True
            For Each vr As VaclimitRangeStruct In Range
                If currentDay >= vr.Sdate And currentDay <= vr.Edate Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Class


    ''' <summary>
    ''' 假單上限物件 員工工號資料集合(為僅有顯示用 特例用法， 為應付將工號變員工名)
    ''' </summary>
    ''' <remarks></remarks>
    Public Class VacationLimitEmpcode
        ''' <summary>
        ''' Maps each employee code, as text, to the employee name.
        ''' </summary>
        Private Empcodes As Hashtable = New Hashtable
        Private MasterId As Integer = 0
        Sub New(ByVal masterid As Integer)
            Me.MasterId = masterid
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.VacationLimit.VacationLimitEmpcode_1]"
            db.ParametersAdd("@__masterid", masterid)
            Dim dt As DataTable = db.GetDataTable("")
            For Each dr As DataRow In dt.Rows
                Me.Empcodes.Add(dr.Item("humvle_empcode").ToString, dr.Item("eipec_name").ToString)
            Next
        End Sub

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Packs the codes into one pipe-terminated string and sends it in a single call; {12, 7}
        ''' gives "12|7|". Elements must convert to Integer, so text codes with leading zeros lose
        ''' them.
        ''' </summary>
        Public Shared Sub Save(ByVal masterid As Integer, ByVal empcodeList As ArrayList)
            Dim temp As String = ""
            For Each empcode As Integer In empcodeList
                temp = temp & empcode & "|"
            Next
            Save(masterid, temp)
        End Sub

        ''' <summary>
        ''' 批次寫入
        ''' </summary>
        ''' <param name="masterid">主體關聯ID</param>
        ''' <param name="empcodeList">字串 以|號隔開</param>
        ''' <remarks></remarks>
        Public Shared Sub Save(ByVal masterid As Integer, ByVal empcodeList As String)
            ' Writes every code in one procedure call, and the string must separate codes with |,
            ' as the ArrayList overload builds it.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.VacationLimit.VacationLimitEmpcode_2]"
            db.ParametersAdd("@__masterid", masterid)
            db.ParametersAdd("@__empcode", empcodeList)
            db.ExecuteScalar()
        End Sub

        ''' <summary>
        ''' Parses each key as an integer, so a non-numeric code throws.
        ''' </summary>
        Public Function GetSelectedList() As ArrayList
            Dim result As New ArrayList
            For Each val As String In Me.Empcodes.Keys
                result.Add(Integer.Parse(val))
            Next
            Return result
        End Function

        Public Sub Delete()
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.VacationLimit.VacationLimitEmpcode_3]"
            db.ParametersAdd("@__masterid", MasterId)
            db.ExecuteScalar()
        End Sub

        ''' <summary>
        ''' 取得顯示清單
        ''' </summary>
        ''' <param name="separate">分隔字元 預設&lt;br /&gt;</param>
        ''' <returns>處理後的字串</returns>
        ''' <remarks></remarks>
        Public Function GetListString(Optional ByVal separate As String = "<br />") As String
            ' Joins employee names in Hashtable order, and an empty name adds nothing and no
            ' separator.
            Dim result As String = ""
            For Each val As String In Me.Empcodes.Values
                If result = "" Then
                    result = val
                Else
                    result = result & separate & val
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' 取得值清單,以逗號隔開
        ''' </summary>
        ''' <returns>處理後的字串</returns>
        ''' <remarks></remarks>
        Public Function GetValueString() As String
            Dim result As String = ""
            For Each val As String In Me.Empcodes.Keys
                If result = "" Then
                    result = val
                Else
                    result = result & "," & val
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Gives param XML with root tags, one value attribute per employee code.
        ''' </summary>
        Public Function GetValueXml() As String
            Dim xmlPM As New XmlParameter
            For Each val As String In Me.Empcodes.Keys
                xmlPM.AddParam()
                xmlPM.AddParamValue("value", val)
            Next
            Return xmlPM.InnerXml
        End Function

        ''' <summary>
        ''' Keys are strings, so a numeric code must be passed as its text form.
        ''' </summary>
        Public Function HasEmpCode(ByVal empcode As String) As Boolean
            Return Me.Empcodes.ContainsKey(empcode)
        End Function
        ''' <summary>
        ''' 個數
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Count() As Integer
            Get
                Return Empcodes.Count
            End Get
        End Property
    End Class
End Namespace
