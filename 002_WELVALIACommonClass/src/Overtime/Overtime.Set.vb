' Loads overtime settings, caches them, and adds up overtime amounts per period. OvertimeSet runs
' one stored procedure for a settings id in its constructor. It serves its properties from the
' first row of the resulting DataTable, so QueryStatus must be checked before reading them.
' OvertimeSetCollection keeps OvertimeSet objects by id, so each id queries the database once per
' collection. OvertimeLimitHolder likewise creates an OvertimeLimitItem the first time a year,
' month and settings id is read, and callers then feed amounts into it through AddMoney. RuleDesc
' turns the limits into display text, using language-specific formats from the Param settings and
' the web session language.
Imports System.Data
Imports System.Text
Imports System.Web

Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Db

Namespace Overtime

    ''' <summary>
    ''' Holds running totals keyed by year, month and settings id. Reading a key that is not there
    ''' creates it, so the indexer never returns Nothing.
    ''' </summary>
    Public Class OvertimeLimitHolder
        Private m_Ht As New System.Collections.Hashtable

        ''' <summary>
        ''' Joins the three numbers with hyphens, so month 3 and id 5 give a key ending "-3-5". The
        ''' separator keeps month 1 with id 12 ("-1-12") apart from month 11 with id 2 ("-11-2").
        ''' </summary>
        Private Shared Function GetKey(ByVal year As Integer, ByVal month As Integer, ByVal overtimeid As Integer) As String
            Return year.ToString() & "-" & month.ToString() & "-" & overtimeid.ToString()
        End Function

        ''' <summary>
        ''' Returns the live backing table, so callers can enumerate the items that have built up or
        ''' change them directly.
        ''' </summary>
        ReadOnly Property HashTable() As System.Collections.Hashtable
            Get
                Return m_Ht
            End Get
        End Property

        Public Sub New()

        End Sub

        Default ReadOnly Property Items(ByVal year As Integer, ByVal month As Integer, ByVal overtimeid As Integer) As OvertimeLimitItem
            Get
                Dim key As String = GetKey(year, month, overtimeid)
                ' Because the item is added before it is read, a lookup has a side effect: every
                ' key that is ever queried stays in HashTable, even if no money is added to it.
                If Not m_Ht.ContainsKey(key) Then
                    m_Ht.Add(key, New OvertimeLimitItem(year, month, overtimeid))
                End If
                Return CType(m_Ht(key), OvertimeLimitItem)
            End Get
        End Property
    End Class

    Public Class OvertimeLimitItem
        Private m_TotalAddmt As Integer = 0
        Private m_OvertimeId As Integer
        Private m_year As Integer
        Private m_month As Integer
        Private m_NeedCheck As Boolean = False
        ReadOnly Property TotalAddmt() As Integer
            Get
                Return m_TotalAddmt
            End Get
        End Property

        ReadOnly Property OvertimeId() As Integer
            Get
                Return m_OvertimeId
            End Get
        End Property

        Public Sub New(ByVal year As Integer, ByVal month As Integer, ByVal overtimeId As Integer)
            m_year = year
            m_month = month
            m_OvertimeId = overtimeId
        End Sub

        ReadOnly Property NeedCheck() As Boolean
            Get
                Return m_NeedCheck
            End Get
        End Property

        ''' <summary>
        ''' Adds amounts with no bound. NeedCheck latches: once any call passes True it stays True,
        ''' and later calls with False do not clear it.
        ''' </summary>
        Public Sub AddMoney(ByVal addmt As Integer, ByVal needCheck As Boolean)
            m_TotalAddmt += addmt
            If Not m_NeedCheck And needCheck Then
                m_NeedCheck = True
            End If
        End Sub

        ''' <summary>
        ''' Shows only the year and month; the settings id is not part of the text.
        ''' </summary>
        ReadOnly Property Text() As String
            Get
                Return m_year.ToString() & "-" & m_month.ToString()
            End Get
        End Property
    End Class

    Public Class OvertimeSet
        ''' <summary>
        ''' Both factories resolve a settings id through OvertimeUtility and then load it with the
        ''' constructor. The applDate overload also passes the application date to that lookup.
        ''' </summary>
        Public Shared Function FromUid(ByVal uid As Integer) As OvertimeSet
            Return New OvertimeSet(OvertimeUtility.GetOvertimesetId(uid))
        End Function

        Public Shared Function FromUidApplDate(ByVal uid As Integer, ByVal applDate As DateTime) As OvertimeSet
            Return New OvertimeSet(OvertimeUtility.GetOvertimesetId(uid, applDate))
        End Function


        ''' <summary>
        ''' Holds the stored procedure result. The properties below read row 0 only, and any further
        ''' rows are ignored.
        ''' </summary>
        Dim dt_user As DataTable
        Private query_status As Boolean = True
        Sub New(ByVal overtimeid As Integer)
            Dim dbConn As GenericDb = GenericDb.GetDbInstance()
            dbConn.NewCommand("humanly")
            dbConn.CommandText = "[WELVALIA.CommonClass.Overtime.OvertimeSet_1]"
            dbConn.CommandType = CommandType.StoredProcedure
            dbConn.ParametersAdd("@__id", overtimeid)
            dt_user = dbConn.GetDataTable("")
            If dt_user.Rows.Count = 0 Then
                query_status = False
            End If
        End Sub

        ReadOnly Property QueryStatus() As Boolean
            Get
                Return query_status
            End Get
        End Property

        '加班設置id
        ReadOnly Property OvertimeId() As Integer
            Get
                Return dt_user.Rows(0)("humos_id")
            End Get
        End Property


        '定義名稱
        ReadOnly Property Name() As String
            Get
                Return dt_user.Rows(0)("humos_name").ToString()
            End Get
        End Property

        ''' <summary>
        ''' True only when Type is 1.
        ''' </summary>
        ReadOnly Property IsProject() As Boolean
            Get
                If Type = 1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property


        '類別
        ReadOnly Property Type() As Integer
            Get
                Return dt_user.Rows(0)("humos_type")
            End Get
        End Property

        ''' <summary>
        ''' Compares the column with 1. IsLabourLawCount, IsCheckWorkHours and
        ''' IsCheckClasssetSignRange use the same test, so any value other than 1 reads as False.
        ''' </summary>
        ReadOnly Property MayWorktime() As Boolean
            Get
                If dt_user.Rows(0)("humos_mayWorktime") = 1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property


        '申請限額上限
        '平日上限額(每日)
        ReadOnly Property Day() As Integer
            Get
                Return dt_user.Rows(0)("humos_day")
            End Get
        End Property

        '假日上限額(每日)
        ReadOnly Property Holiday() As Integer
            Get
                Return dt_user.Rows(0)("humos_holiday")
            End Get
        End Property

        '上限額(每月)
        ReadOnly Property Month() As Integer
            Get
                Return dt_user.Rows(0)("humos_month")
            End Get
        End Property

        '請款上限（互換現金）-----------------start-----------------
        '請款上限平日上限額(每日)
        ReadOnly Property Daymt() As Integer
            Get
                Return dt_user.Rows(0)("humos_daymt")
            End Get
        End Property

        '請款上限假日上限額(每日)
        ReadOnly Property Holmt() As Integer
            Get
                Return dt_user.Rows(0)("humos_holmt")
            End Get
        End Property

        '請款上限上限額(每月)
        ReadOnly Property Monthmt() As Integer
            Get
                Return dt_user.Rows(0)("humos_monthmt")
            End Get
        End Property

        ' -777,加班類型
        ReadOnly Property Attype() As String
            Get
                Return dt_user.Rows(0)("humos_attype").ToString()
            End Get
        End Property

        '-888,狀態,<Available or Close> 
        ReadOnly Property Status() As String
            Get
                Return dt_user.Rows(0)("humos_status").ToString()
            End Get
        End Property

        ReadOnly Property RestDueDate() As String
            Get
                If dt_user.Rows.Count > 0 Then
                    Return dt_user.Rows(0)("humos_restDueDate").ToString()
                Else
                    Return String.Empty
                End If
            End Get
        End Property '補休到期日  : 1年 3月 -2天 (年月日)
        ''' <summary>
        ''' Splits the stored text on "/" into years, months and days and applies them to sdatetime
        ''' in that order, so "1/3/-2" adds one year, then three months, then subtracts two days.
        ''' Months are added before days, and AddMonths clamps to the last day of the month. Fewer
        ''' than three parts throw IndexOutOfRangeException, and a part that is not an integer
        ''' throws FormatException.
        ''' </summary>
        ReadOnly Property RestDueDate(ByVal sdatetime As DateTime) As DateTime
            Get
                Dim dueDateText As String = dt_user.Rows(0)("humos_restDueDate").ToString()  '1年 3月 -20天
                Dim arrDate As String() = dueDateText.Split("/")
                Dim sd_date As DateTime = sdatetime.AddYears(Integer.Parse(arrDate(0))).AddMonths(Integer.Parse(arrDate(1))).AddDays(Integer.Parse(arrDate(2)))
                Return sd_date
            End Get
        End Property
        ReadOnly Property Master() As Integer
            Get
                Return dt_user.Rows(0)("humos_master")
            End Get
        End Property

        ReadOnly Property IsLabourLawCount() As Boolean
            Get
                If dt_user.Rows(0)("humos_labourLawCount") = 1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property   '是否計入勞基法工時

        ReadOnly Property IsCheckWorkHours() As Boolean
            Get
                If dt_user.Rows(0)("humos_isCheckWorkHours") = 1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property   '是否檢查出缺勤時數

        ReadOnly Property IsCheckClasssetSignRange() As Boolean
            Get
                If dt_user.Rows(0)("humos_isCheckClasssetSignRange") = 1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' Compares the value as text with "0"; any other value counts as allowed.
        ''' </summary>
        ReadOnly Property IsCanNoonOvertime() As Boolean
            Get
                If dt_user.Rows(0)("humos_canNoonOvertime") = "0" Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property   '是否可以計入休息時段

        ''' <summary>
        ''' Read from the application Param on every access; Integer.Parse throws if the setting is
        ''' not a number.
        ''' </summary>
        Protected ReadOnly Property OvertimeSetMaxHoursMonth() As Integer
            Get
                Return Integer.Parse(WELVALIA.CommonClass.Param.Current.Application("OverProjectAppl.OvertimeSetMaxHoursMonth"))
            End Get
        End Property

        ''' <summary>
        ''' Builds text with an HTML break. If the monthly cap is above the configured maximum, only
        ''' the "not limited by N hours" format is shown, filled with that maximum. For example, a
        ''' maximum of 46 with Month 60 gives that message, while Month 40 gives the daily, holiday
        ''' and monthly caps. The cash caps follow a &lt;br&gt; only when ShowOvertimeExpenseRule is
        ''' "1".
        ''' </summary>
        ReadOnly Property RuleDesc() As String
            Get
                Dim desc As New StringBuilder

                If Me.Month > OvertimeSetMaxHoursMonth Then
                    desc.Append(String.Format(DescFormatApplMaxHourMonth, OvertimeSetMaxHoursMonth.ToString()))
                Else
                    desc.Append(String.Format(DescFormatAppl, Me.Day.ToString, Me.Holiday.ToString, Me.Month.ToString))
                End If


                If Param.Current.Application("OverProjectAppl.ShowOvertimeExpenseRule") = "1" Then
                    desc.Append("<br>")
                    desc.Append(String.Format(DescFormatAddmt, Me.Daymt.ToString, Me.Holmt.ToString, Me.Monthmt.ToString))
                End If

                Return desc.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Looks up a format for the session language. A stored "0" means there is no custom text,
        ''' and the built-in Chinese format with placeholders {0} to {2} is used instead. IIf
        ''' evaluates both arguments, so the lookup runs twice. DescFormatAddmt and
        ''' DescFormatApplMaxHourMonth follow the same scheme.
        ''' </summary>
        Protected ReadOnly Property DescFormatAppl() As String
            Get
                Return IIf(Param.CurrentShow.Application("ProjectApplPeriod.DescFormatAppl", HttpContext.Current.Session("language")) = "0", "平日申請{0}小時 假日申請{1}小時 每月申請上限{2}小時", Param.CurrentShow.Application("ProjectApplPeriod.DescFormatAppl", HttpContext.Current.Session("language")))
            End Get
        End Property

        Protected ReadOnly Property DescFormatAddmt() As String
            Get
                Return IIf(Param.CurrentShow.Application("ProjectApplPeriod.DescFormatAddmt", HttpContext.Current.Session("language")) = "0", "平日加班費{0}小時 假日加班費{1}小時 每月加班費上限{2}小時", Param.CurrentShow.Application("ProjectApplPeriod.DescFormatAddmt", HttpContext.Current.Session("language")))
            End Get
        End Property

        ''' <summary>
        ''' Takes one placeholder, filled by RuleDesc with OvertimeSetMaxHoursMonth.
        ''' </summary>
        Protected ReadOnly Property DescFormatApplMaxHourMonth() As String
            Get
                '每月申請上限不受{0} hour限制
                Return IIf(Param.CurrentShow.Application("ProjectApplPeriod.DescFormatApplMaxHourMonth", HttpContext.Current.Session("language")) = "0", "每月申請上限不受{0}小時限制", Param.CurrentShow.Application("ProjectApplPeriod.DescFormatApplMaxHourMonth", HttpContext.Current.Session("language")))
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Caches OvertimeSet objects by id for one instance; the table is created on first use. Each
    ''' id runs its query once. Sets whose query found no rows are cached too, so QueryStatus must
    ''' still be checked.
    ''' </summary>
    Public Class OvertimeSetCollection
        Private m_OvertimeHash As Hashtable

        Default ReadOnly Property OvertimeSet(ByVal overtimeid As Integer) As OvertimeSet
            Get
                If m_OvertimeHash Is Nothing Then
                    m_OvertimeHash = New Hashtable
                End If
                If Not m_OvertimeHash.ContainsKey(overtimeid) Then
                    m_OvertimeHash.Add(overtimeid, New OvertimeSet(overtimeid))
                End If
                Return CType(m_OvertimeHash(overtimeid), OvertimeSet)
            End Get
        End Property
    End Class

End Namespace
