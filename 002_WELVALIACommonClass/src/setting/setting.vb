' Holds settings classes for attendance notifications, attendance rules and rest periods.
' AttendanceNotifier carries one notification setting in its properties. Its Execute method adds,
' updates or deletes that setting through a stored procedure chosen by Mode, and writes an audit
' log only when the procedure returns a positive scalar. GroupHumRules groups rule rows by
' humru_postid into SpecificHumRules buckets, loaded either from the database or from a given
' table; its lookups fall back to postid 0. InterruptPeriod exposes the start and end dates of one
' data row.
Imports System.Web
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Log
Imports System.Data
Imports System.Data.Common
Namespace setting
    ''' <summary>
    ''' 考勤小幫手通知設定
    ''' </summary>
    ''' <remarks></remarks>

    Public Class AttendanceNotifier
        ''' <summary>
        ''' Backing fields. m_abnormalonly is an Integer while its property is a String, so the
        ''' value is converted on every get and set.
        ''' </summary>
        Private m_id As Integer
        Private m_name As String
        Private m_period As Integer
        Private m_holiday As String
        Private m_admin As Integer
        Private m_mode As Integer
        Private m_type As String
        Private m_range As Integer
        Private m_category As String
        Private m_abnormalonly As Integer
        ''' <summary>
        ''' Used by update, delete and SingleNotifierTable, and ignored when adding.
        ''' </summary>
        Public Property ID() As Integer
            Get
                Return m_id
            End Get
            Set(ByVal Value As Integer)
                m_id = Value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return m_name
            End Get
            Set(ByVal Value As String)
                m_name = Value
            End Set
        End Property
        Public Property Period() As Integer
            Get
                Return m_period
            End Get
            Set(ByVal Value As Integer)
                m_period = Value
            End Set
        End Property
        Public Property IncludeHoliday() As String
            Get
                Return m_holiday
            End Get
            Set(ByVal Value As String)
                m_holiday = Value
            End Set
        End Property
        Public Property Admin() As Integer
            Get
                Return m_admin
            End Get
            Set(ByVal Value As Integer)
                m_admin = Value
            End Set
        End Property
        ''' <summary>
        ''' Execute branches on this value twice: once to pick the procedure and once to pick the
        ''' log entry.
        ''' </summary>
        Public Property Mode() As Integer
            Get
                Return m_mode
            End Get
            Set(ByVal Value As Integer)
                m_mode = Value
            End Set
        End Property
        Public Property NotifyType() As String
            Get
                Return m_type
            End Get
            Set(ByVal value As String)
                m_type = value
            End Set
        End Property
        Public Property NotifyRange() As Integer
            Get
                Return m_range
            End Get
            Set(ByVal value As Integer)
                m_range = value
            End Set
        End Property
        Public Property NotifyCategory() As String
            Get
                Return m_category
            End Get
            Set(ByVal value As String)
                m_category = value
            End Set
        End Property
        ''' <summary>
        ''' Setting a non-numeric string raises InvalidCastException when it is stored in the
        ''' Integer field. Get returns the number as text, so 1 comes back as "1".
        ''' </summary>
        Public Property NotifyAbnormalOnly() As String
            Get
                Return m_abnormalonly
            End Get
            Set(ByVal value As String)
                m_abnormalonly = value
            End Set
        End Property
        ''' <summary>
        ''' Builds the command, runs it, and treats a scalar above 0 as success. The log is written
        ''' only on success, so a failed change leaves no audit record.
        ''' </summary>
        Public Function Execute() As Boolean
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            Select Case Mode '1新增 2修改 3刪除
                ' The insert sends every setting except ID.
                Case 1
                    db.CommandText = "[WELVALIA.CommonClass.humanly.AttendanceNotify_2]"
                    db.ParametersAdd("@__human_name", Me.Name)
                    db.ParametersAdd("@__human_period", Me.Period)
                    db.ParametersAdd("@__human_holiday", Me.IncludeHoliday)
                    db.ParametersAdd("@__human_admin", Me.Admin)
                    db.ParametersAdd("@__human_notifytype", Me.NotifyType)
                    db.ParametersAdd("@__human_notifyrange", Me.NotifyRange)
                    db.ParametersAdd("@__human_notifycategory", Me.NotifyCategory)
                    db.ParametersAdd("@__human_abnormalOnly", Me.NotifyAbnormalOnly)


                Case 2
                    db.CommandText = "[WELVALIA.CommonClass.humanly.AttendanceNotify_4]"
                    db.ParametersAdd("@__human_id", Me.ID)
                    db.ParametersAdd("@__human_name", Me.Name)
                    db.ParametersAdd("@__human_period", Me.Period)
                    db.ParametersAdd("@__human_holiday", Me.IncludeHoliday)
                    db.ParametersAdd("@__human_admin", Me.Admin)
                    db.ParametersAdd("@__human_notifytype", Me.NotifyType)
                    db.ParametersAdd("@__human_notifyrange", Me.NotifyRange)
                    db.ParametersAdd("@__human_notifycategory", Me.NotifyCategory)
                    db.ParametersAdd("@__human_abnormalOnly", Me.NotifyAbnormalOnly)

                ' The delete needs only ID and Admin.
                Case 3
                    db.CommandText = "[WELVALIA.CommonClass.humanly.AttendanceNotify_5]"
                    db.ParametersAdd("@__human_id", Me.ID)
                    db.ParametersAdd("@__human_admin", Me.Admin)
            End Select

            ' Only a positive scalar counts as success. A scalar of 0 or below returns False and
            ' writes no log.
            If db.ExecuteScalar > 0 Then
                '新增, 修改, 刪除, 成功產生LOG
                Select Case Mode
                    Case 1
                        Dim log As New LogWriter
                        log.Append("human_name", Me.Name, True)
                        log.Append("human_period", Me.Period, True)
                        log.Append("human_holiday", Me.IncludeHoliday, True)
                        log.Append("human_admin", Me.Admin, True)
                        log.Append("human_notifytype", Me.NotifyType, True)
                        log.Append("human_notifyrange", Me.NotifyRange, True)
                        log.Append("human_notifycategory", Me.NotifyCategory, True)
                        ' Admin is logged twice: once as human_admin and once as uid, with False
                        ' as the third argument.
                        log.Append("uid", Me.Admin, False)
                        ' WriteLog's return value is tested, but nothing happens in either case,
                        ' so the result of Execute does not depend on it.
                        If log.WriteLog(50123, ExecType.Add, log.ToDescription) = 0 Then
                        End If
                    Case 2
                        Dim log As New LogWriter
                        log.Append("human_id", Me.ID, True)
                        log.Append("human_name", Me.Name, True)
                        log.Append("human_period", Me.Period, True)
                        log.Append("human_holiday", Me.IncludeHoliday, True)
                        log.Append("human_admin", Me.Admin, True)
                        log.Append("human_notifytype", Me.NotifyType, True)
                        log.Append("human_notifyrange", Me.NotifyRange, True)
                        log.Append("human_notifycategory", Me.NotifyCategory, True)
                        log.Append("uid", Me.Admin, False)
                        If log.WriteLog(50123, ExecType.Mod, log.ToDescription) = 0 Then
                        End If
                    Case 3
                        Dim log As New LogWriter
                        ' The delete entry lists human_id and then the same ID under four more
                        ' keys. Each key is paired with uid and separated by a line feed, so the
                        ' log records the ID against each of those names.
                        log.Append("human_id", Me.ID, True)
                        log.Append("uid", Me.Admin, False)
                        log.AppendLineFeed()
                        log.Append("humnr_master", Me.ID, True)
                        log.Append("uid", Me.Admin, False)
                        log.AppendLineFeed()
                        log.Append("humnro_master", Me.ID, True)
                        log.Append("uid", Me.Admin, False)
                        log.AppendLineFeed()
                        log.Append("humnta_master", Me.ID, True)
                        log.Append("uid", Me.Admin, False)
                        log.AppendLineFeed()
                        log.Append("humnpc_master", Me.ID, True)
                        log.Append("uid", Me.Admin, False)

                        If log.WriteLog(50123, ExecType.Del, log.ToDescription) = 0 Then

                        End If
                End Select
                ' True means the database change succeeded, whatever happened with logging.
                Return True
            Else
                Return False
            End If
        End Function
        Public Function AllNotifierTable() As DataTable '新增, 修改
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.AttendanceNotify_1]"
            db.CommandType = CommandType.StoredProcedure
            ' Takes no parameters, so the result does not depend on the instance's properties.
            Return db.GetDataTable("")
        End Function
        Public Function SingleNotifierTable() As DataTable '刪除
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.AttendanceNotify_3]"
            db.CommandType = CommandType.StoredProcedure
            ' ID must be set before calling this.
            db.ParametersAdd("@__human_id", Me.ID)
            Return db.GetDataTable("")
        End Function
    End Class
    ''' <summary>
    ''' 考勤規範設定集合類
    ''' </summary>
    ''' <remarks></remarks>
    Public Class GroupHumRules
        ''' <summary>
        ''' Keys are Integer postids boxed as Objects, and values are SpecificHumRules.
        ''' </summary>
        Private ht As New System.Collections.Hashtable                  '所有職等哈希
        Public Sub New()

            ' Loads every rule row for the leave type configured as DayOff.RestVaid. Integer.Parse
            ' throws if that setting is missing or is not a number.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.humanly.CommonClass.setting.GroupHumRules_1]"                 '獲取出所有職稱Id
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__vaid", Integer.Parse(CommonClass.Param.Current.Application("DayOff.RestVaid")))
            Dim dt As DataTable = db.GetDataTable("")
            For i As Integer = 0 To dt.Rows.Count - 1
                AddRule(dt.Rows(i))
            Next
        End Sub
        ''' <summary>
        ''' Builds the same grouping from a table that is already loaded, without touching the
        ''' database.
        ''' </summary>
        Public Sub New(ByVal dt As DataTable)
            For i As Integer = 0 To dt.Rows.Count - 1
                AddRule(dt.Rows(i))
            Next
        End Sub
        ''' <summary>
        ''' Creates the bucket for a postid the first time it appears, then passes the row to it
        ''' through Items. Because the key now exists, Items returns that bucket rather than the
        ''' postid 0 fallback.
        ''' </summary>
        Public Sub AddRule(ByVal row As DataRow)
            Dim postid As Integer
            ' The value is converted to an Integer so that it equals the boxed Integer keys used
            ' by Items and ContainsSpecificRule.
            postid = GenericDb.CastType(row("humru_postid"), CastType.int)

            If ht.ContainsKey(postid) = False Then
                ht.Add(postid, New SpecificHumRules(postid))

            End If
            Me.Items(postid).AddRule(row)
        End Sub
        ''' <summary>
        ''' Counts distinct postids, not rows.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return ht.Count
            End Get
        End Property
        ''' <summary>
        ''' Checks for an exact match only, with no fallback to 0. So this can return False while
        ''' Items still returns the postid 0 rules.
        ''' </summary>
        Public Function ContainsSpecificRule(ByVal postid As Integer) As Boolean
            If ht.ContainsKey(postid) = True Then
                Return True
            Else : Return False
            End If

        End Function
        ''' <summary>
        ''' The index is a postid, not a position. With rows for postids 3 and 0, Items(3) gives the
        ''' rules for 3 and Items(7) gives the rules for 0; if there is no 0 bucket, Items(7) is
        ''' Nothing.
        ''' </summary>
        Default Public ReadOnly Property Items(ByVal index As Integer) As SpecificHumRules
            Get
                If ht.ContainsKey(index) Then
                    Return ht(index)
                ElseIf ht.ContainsKey(0) Then  '如果沒有找到指定職位的考勤規範，返回 "所有職位" 考勤規範
                    Return ht(0)
                Else
                    Return Nothing
                End If

            End Get
        End Property
    End Class
    ''' <summary>
    ''' 作息考勤區間
    ''' </summary>
    ''' <remarks></remarks>
    Public Class InterruptPeriod
        ''' <summary>
        ''' The row is held by reference, so later changes to it show through Sdate and Edate.
        ''' </summary>
        Private row As DataRow
        Public Sub New(ByVal row As DataRow)
            Me.row = row
        End Sub
        Public ReadOnly Property Sdate() As Date
            Get
                ' CDate on a DBNull value raises InvalidCastException; the same applies to Edate.
                Return CDate(row("eipit_sdate"))
            End Get
        End Property
        Public ReadOnly Property Edate() As Date
            Get
                Return CDate(row("eipit_edate"))
            End Get
        End Property


    End Class
End Namespace
