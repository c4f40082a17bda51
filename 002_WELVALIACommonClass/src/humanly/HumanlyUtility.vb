' Looks up employee, department, shift, leave, agent and configuration data by uid, dn, depid,
' workid or card number, and formats dates, times and minute totals for display. Each lookup runs
' one stored procedure through GenericDb and does one of three things with the result: returns the
' scalar converted to the declared type, returns the DataTable, or picks a column from the first
' row. The formatting helpers read "datetype", "dateformat" and "timeformat" from
' Param.Current.Application and convert dates through DateChange.Change. The uid overloads of
' IncludePeople, IncludeDirector, IncludeUnit and IncludeDuty first call IncludeDepartment, then
' pass its dn rows to the DataTable overloads, which join them with "|" into one procedure
' parameter. IsNight is the other chained call: it asks IsSchedule first and passes that answer
' on.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClassLocale
Imports System.Text
Imports System.Web

Namespace humanly
    ''' <summary>
    ''' This is a stateless static helper. Each method builds its own GenericDb command against a
    ''' named connection ("humanly", "WELVALIA" or "dcard"), runs one stored procedure and converts the
    ''' result. Nothing is cached between calls.
    ''' </summary>
    Public Class HumanlyUtility
        ''' <summary>
        ''' Reads one value through ExecuteScalar on the "humanly" connection. Visual Basic converts
        ''' it implicitly to Integer on return, so the procedure must yield something numeric for
        ''' the given uid.
        ''' </summary>
        Public Shared Function GetDayMins(ByVal uid As Integer, Optional ByVal Kind As Integer = 0) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_29]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' Unlike GetDayMins, this lookup runs on the "WELVALIA" connection. The scalar is again
        ''' converted to Integer on return, so a non-numeric result fails at that conversion.
        ''' </summary>
        Public Shared Function GetAvdaytypeSmonth(ByVal uid As Integer) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_17]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' Returns a two-element array from the first row only: index 0 holds the name and index 1
        ''' the department name. Any further rows are ignored. When no row matches the result is
        ''' Nothing, so callers must test for Nothing before indexing.
        ''' </summary>
        Public Shared Function GetNameAndDepnameByWorkid(ByVal workid As String) As String()
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_13]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__workid", workid)
            Dim dt As DataTable = db.GetDataTable("")
            If dt.Rows.Count > 0 Then
                ' Dim tmp(1) declares an upper bound of 1, which makes two slots.
                Dim tmp(1) As String
                tmp(0) = dt.Rows(0)("name")
                tmp(1) = dt.Rows(0)("depname")
                Return tmp
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' The depid is bound as text, and the returned name is whatever scalar the procedure
        ''' selects, converted to String.
        ''' </summary>
        Public Shared Function GetDepnameByDepid(ByVal depid As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_11]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__depid", depid)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' Runs the name-to-depid direction through its own procedure. If a name matches several
        ''' departments, only the single value ExecuteScalar yields comes back.
        ''' </summary>
        Public Shared Function GetDepidByDepname(ByVal depName As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_32]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__depName", depName)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' Maps a dn to a depid. GetDnByDepid runs the opposite direction through a separate
        ''' procedure, so the two lookups are kept in step only by the data.
        ''' </summary>
        Public Shared Function GetDepidByDn(ByVal dn As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_89]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__dn", dn)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' Same input as GetDepidByDn, but this procedure returns the department name for the dn.
        ''' </summary>
        Public Shared Function GetDepnameByDn(ByVal dn As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_26]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__dn", dn)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' Looks up by workid text and returns only the name. GetNameAndDepnameByWorkid uses
        ''' another procedure to return a name and a department name together.
        ''' </summary>
        Public Shared Function GetNameByWorkid(ByVal workid As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_12]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__workid", workid)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' dn_str is passed unchanged as one string. The whole result table is returned with no row
        ''' check, so an empty table is a normal outcome for callers.
        ''' </summary>
        Public Shared Function GetUserAndDeptDn(ByVal dn_str As String) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_21]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__dn_str", dn_str)
            Return db.GetDataTable("")
        End Function

        ''' <summary>
        ''' The day goes through DbAutoDatetime before binding, so the procedure receives text
        ''' shaped by the application settings, not a Date. For example, with "datetype" 0, a
        ''' "dateformat" of yyyy-MM-dd and a "timeformat" of HH:mm, nine in the morning prints as
        ''' the date followed by " 09:00". showExtraVaidList is passed through as given.
        ''' </summary>
        Public Shared Function DayVacationInfo(ByVal uid As Integer, ByVal day As Date, ByVal showExtraVaidList As String) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonControl.humanly.SearchResut_datagrid_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__day", DbAutoDatetime(day))
            db.ParametersAdd("@__showExtraVaidList", showExtraVaidList)
            Return db.GetDataTable("")
        End Function

        ''' <summary>
        ''' Unlike DayVacationInfo, both ends of the range are bound as Date values, so any time of
        ''' day in sdate or edate reaches the procedure unchanged.
        ''' </summary>
        Public Shared Function VacationInfo(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_22]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdate", sdate)
            db.ParametersAdd("@__edate", edate)
            Return db.GetDataTable("")
        End Function

        ''' <summary>
        ''' Reads from the "dcard" connection, the same one GetUidByCardid uses. The day is bound as
        ''' a Date together with its time part.
        ''' </summary>
        Public Shared Function FormLeakInfo(ByVal uid As Integer, ByVal day As Date) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("dcard")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_43]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__day", day)
            Return db.GetDataTable("")
        End Function

        ''' <summary>
        ''' Reads the first row and picks the column named "humsr_month" plus today's two-digit
        ''' month, so a call made in March reads humsr_month03. The column therefore follows the
        ''' system clock, while arrMonth and arrDay only reach the procedure as parameters. With no
        ''' rows the method returns 0; otherwise the cell is converted to Double on return.
        ''' </summary>
        Public Shared Function GetSpecialDays(ByVal postid As Integer, ByVal vaid As Integer, ByVal arrMonth As Integer, ByVal arrDay As Integer) As Double
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_8]"
            db.ParametersAdd("@__postid", postid)
            db.ParametersAdd("@__vaid", vaid)
            db.ParametersAdd("@__arrMonth", arrMonth)
            db.ParametersAdd("@__arrDay", arrDay)
            Dim dt As DataTable = db.GetDataTable("")
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("humsr_month" & Date.Today.ToString("MM"))
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' This overload filters by sdate and reads the customizeDays column of the first row. When
        ''' no row matches it returns 0 rather than failing on a missing row.
        ''' </summary>
        Public Shared Function GetCustomizelDays(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As Date) As Double
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_37]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__vaid", vaid)
            db.ParametersAdd("@__sdate", sdate)
            Dim dt As DataTable = db.GetDataTable("")
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("customizeDays")
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Without sdate, the overload runs a different procedure and returns its scalar as Double,
        ''' with no branch for an empty result.
        ''' </summary>
        Public Shared Function GetCustomizelDays(ByVal uid As Integer, ByVal vaid As Integer) As Double
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_74]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__vaid", vaid)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' Splits a minute total into whole units of ntinps minutes plus leftover hours. For 1000
        ''' minutes and ntinps 480: Fix(1000 / 480) is 2, 1000 Mod 480 is 40, and GetRoundHours(40,
        ''' 2) is 0.66, so the result is "2", then splitString, then "0.66". The default separator
        ''' is a slash with full-width spaces on each side. An ntinps of 0 raises a division error
        ''' at the Mod step.
        ''' </summary>
        Public Shared Function GetRoundDayString(ByVal minutes As Integer, ByVal ntinps As Integer, Optional ByVal splitString As String = "　/　") As String
            Return CStr(Fix(minutes / ntinps)) & splitString & CStr(GetRoundHours(minutes Mod ntinps, 2))
        End Function

        Public Shared Function GetRoundHourString(ByVal minutes As Integer) As String
            Dim hours As Double
            Dim mins As Integer
            ' Zero is handled separately so it prints as "0" and not as "0&nbsp;/&nbsp;0".
            If minutes = 0 Then
                Return "0"
            Else
                ' A whole number of hours prints without the minute part, so 120 gives "2". Any
                ' other total prints hours and minutes joined by HTML non-breaking spaces, so 135
                ' gives "2&nbsp;/&nbsp;15". That means the result is only meant for HTML output.
                If minutes Mod 60 = 0 Then
                    Return CStr(minutes / 60)
                Else
                    Dim fmt As String = "{0}&nbsp;/&nbsp;{1}"
                    ' Fix and Mod both keep the sign of a negative input, so -75 gives
                    ' "-1&nbsp;/&nbsp;-15".
                    hours = Fix(minutes / 60)
                    Dim hourStr As String = hours.ToString()
                    mins = Fix(minutes Mod 60)
                    Return String.Format(fmt, hourStr, mins.ToString())
                End If
            End If
        End Function

        ''' <summary>
        ''' Converts minutes to hours and truncates, rather than rounds, to position decimals.
        ''' factor is 10 ^ position, so for 100 minutes at position 2: 100 / 60 * 100 is 166.67, Fix
        ''' makes it 166, and dividing by 100 gives 1.66. Fix cuts toward zero, so -100 gives -1.66.
        ''' Position 0 gives whole hours, so 100 minutes gives 1.
        ''' </summary>
        Public Shared Function GetRoundHours(ByVal minutes As Integer, Optional ByVal position As Integer = 2) As Double
            Dim factor As Integer = CInt(10 ^ position)
            Return Fix(minutes / 60 * factor) / factor
        End Function

        ''' <summary>
        ''' The address comes from the "WELVALIA" connection as a scalar converted to String.
        ''' GetEmailByUid reads from a different procedure.
        ''' </summary>
        Public Shared Function GetPeopleLdapEmail(ByVal uid As Integer) As String
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_6]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' 該uid是否在假日兼職的崗位
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks>0912、0303</remarks>
        Public Shared Function IsHolAtPostid(ByVal uid As Integer) As Boolean
            ' First takes a value for the uid from the database, then compares it with the
            ' configured list, so the answer depends on both the data and the application setting.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_45]"
            db.ParametersAdd("@__uid", uid)
            ' The scalar is converted to Integer here so that the loop below can compare it
            ' numerically with each configured entry.
            Dim postid As Integer = db.ExecuteScalar
            ' The application setting "LaborLaw.HolAtPostCode" holds codes separated by "|". A
            ' value of "12|34" yields two entries, and the method returns True on the first entry
            ' equal to the scalar. It returns False when none matches or the setting is empty.
            Dim str() As String = Split(CStr(WELVALIA.CommonClass.Param.Current.Application("LaborLaw.HolAtPostCode")), "|")
            For i As Integer = 0 To str.Length - 1
                ' The entry is a String and postid is an Integer, so Visual Basic compares them as
                ' numbers. That means " 12" matches 12. An empty entry is skipped, and any other
                ' entry that isn't numeric raises a cast error.
                If str(i) <> "" AndAlso str(i) = postid Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' 獲取員工工號
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetEmpcode(ByVal uid As Integer) As Integer
            ' The scalar is converted to Integer, so the procedure's value must be numeric.
            ' GetWorkIdByUid and GetWorkIdById return their values as text instead.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_10]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' Turns a depid into a dn. The result is the scalar converted to String.
        ''' </summary>
        Public Shared Function GetDnByDepid(ByVal depid As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_4]"
            db.ParametersAdd("@__depid", depid)
            Return db.ExecuteScalar

        End Function
        ''' <summary>
        ''' 得到該員工的所屬部門dn
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDepDnByUid(ByVal uid As Integer) As String
            ' Returns the dn of the employee's department, as opposed to GetDnByUid, which reads a
            ' different procedure for the uid.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_27]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar
        End Function
        ''' <summary>
        ''' 获取員工所属部門的depid(cs)
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDepidByUid(ByVal uid As Integer) As String
            ' Like GetDepDnByUid, but returns the depid instead of the dn, as text.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_30]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar
        End Function
        ''' <summary>
        ''' 獲取員工tbroleclass的dn
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDnByUid(ByVal uid As Integer) As String
            ' Returns a dn for the uid from its own procedure. Compare GetDepDnByUid before
            ' swapping one for the other, because they are separate procedures.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_9]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar
        End Function
        Public Shared Function GetDnById(ByVal id As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_20]"
            db.ParametersAdd("@__id", id)
            Return db.ExecuteScalar
        End Function
        ''' <summary>
        ''' 獲取員工tbroleclass的name
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetNameByUid(ByVal uid As Integer) As String
            ' The name comes back as the procedure's scalar, converted to String.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_18]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' Returns the scalar as String. The result is not checked for emptiness.
        ''' </summary>
        Public Shared Function GetEmailByUid(ByVal uid As Integer) As String
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_36]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar
        End Function


        ''' <summary>
        ''' Maps a dn to a uid. The scalar is converted to Integer on return.
        ''' </summary>
        Public Shared Function GetUidByPlDn(ByVal plDn As String) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_31]"
            db.ParametersAdd("@__plDn", plDn)
            Return db.ExecuteScalar
        End Function
        ''' <summary>
        ''' Maps a name to a uid as Integer. If several rows match, only the value ExecuteScalar
        ''' yields is kept.
        ''' </summary>
        Public Shared Function GetUidByPlName(ByVal plName As String) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_33]"
            db.ParametersAdd("@__plName", plName)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' Returns the whole table, so every row matching the name reaches the caller, unlike the
        ''' scalar uid lookups above.
        ''' </summary>
        Public Shared Function GetUidByName(ByVal name As String) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_94]"
            db.ParametersAdd("@__name", name)
            Dim dt As DataTable = db.GetDataTable("")
            Return dt
        End Function

        ''' <summary>
        ''' Reads the name for a dn as a scalar converted to String.
        ''' </summary>
        Public Shared Function GetNameByDn(ByVal dn As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_24]"
            db.ParametersAdd("@__dn", dn)
            Return db.ExecuteScalar
        End Function
        ''' <summary>
        ''' 获取总员工数
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetPeopleTotal() As Integer
            ' Binds no parameters. The total is the procedure's scalar converted to Integer.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_19]"
            Return db.ExecuteScalar
        End Function
        ''' <summary>
        ''' 獲取公司名字的查詢結果
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetAllOrganization() As DataTable
            ' Binds no parameters and returns every row the procedure yields.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_23]"
            Return db.GetDataTable
        End Function
        ''' <summary>
        ''' Converts the scalar to Double on return, so the procedure must yield a number.
        ''' </summary>
        Public Shared Function GetSalaryByUid(ByVal uid As Integer) As Double
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_25]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' Converts through GenericDb.CastType with CastType.Int, where most scalar lookups here
        ''' rely on implicit conversion. The dated value is bound with its time part.
        ''' </summary>
        Public Shared Function GetCardnum(ByVal uid As Integer, ByVal dated As Date) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_3]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__dated", dated)
            Return GenericDb.CastType(db.ExecuteScalar(), CastType.Int)
        End Function
        ''' <summary>
        ''' dated.Date drops the time of day, so an evening timestamp and midnight of the same day
        ''' send the same value. Only the scalar is kept. GetHumWkrecordClasssetids runs the same
        ''' procedure and keeps every row.
        ''' </summary>
        Public Shared Function GetClasssetid(ByVal uid As Integer, ByVal dated As Date) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_2]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__dated", dated.Date)
            Return db.ExecuteScalar()
        End Function
        ''' <summary>
        ''' Copies the classsetid column of each row into an array, in row order. Dim tmp(Rows.Count
        ''' - 1) gives a zero-length array when there are no rows, so the loop does not run and an
        ''' empty array comes back.
        ''' </summary>
        Public Shared Function GetHumWkrecordClasssetids(ByVal uid As Integer, ByVal dated As Date) As Integer()
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_2]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__dated", dated.Date)
            Dim SearchTable As DataTable = db.GetDataTable()
            Dim tmp(SearchTable.Rows.Count - 1) As Integer
            For i = 0 To tmp.Length - 1
                tmp(i) = SearchTable.Rows(i)("classsetid")
            Next
            Return tmp
        End Function

        ''' <summary>
        ''' 2016-8-18   獲取帶排班的班次ID
        ''' </summary>
        ''' <param name="mode"></param>
        Public Shared Function GetClasssetidisSchedule(ByVal uid As Integer, ByVal dated As Date, Optional ByVal mode As Integer = 1) As Integer
            ' mode defaults to 1 and is bound unchanged. The date is cut to midnight, as in
            ' GetClasssetid, but a different procedure supplies the value.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_67]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__dated", dated.Date)
            db.ParametersAdd("@__mode", mode)
            Return db.ExecuteScalar()
        End Function
        ''' <summary>
        ''' 拿排班的意外班次（用於新增加班與外勤顯示排班）
        ''' </summary>  
        ''' <summary>
        ''' GetHumWkrecordClasssetid
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetHumWkrecordClasssetid(ByVal uid As Integer, ByVal dated As Date) As Integer
            ' Takes the same inputs as GetClasssetid, also cut to midnight, but reads a separate
            ' procedure. The two results need not agree.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_81]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__dated", dated.Date)
            Return db.ExecuteScalar()
        End Function

        ''' <summary>
        ''' Maps a vaid to an id on the "humanly" connection. The scalar is converted to Integer on
        ''' return.
        ''' </summary>
        Public Shared Function GetPatternid(ByVal vaid As Integer) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_1]"
            db.ParametersAdd("@__vaid", vaid)
            Return db.ExecuteScalar()
        End Function

        ''' <summary>
        ''' 獲取今天日期
        ''' </summary>
        ''' <param name="mode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function TodayDate(Optional ByVal mode As String = "") As String
            ' When no mode is given, the application setting "datetype" decides. A value of 1
            ' converts today's yyyy-MM-dd text with DateChange.Change and Datetype.AnnoDomini; any
            ' other value keeps yyyy-MM-dd. A mode of "1" forces the conversion, and any other
            ' non-empty mode forces yyyy-MM-dd, whatever the setting. CInt raises an error if the
            ' setting cannot be read as a number.
            If mode = "" Then
                If CInt(WELVALIA.CommonClass.Param.Current.Application("datetype")) = 1 Then
                    Return DateChange.Change(Date.Today.ToString("yyyy-MM-dd"), Datetype.AnnoDomini).DateStr
                Else
                    Return Date.Today.ToString("yyyy-MM-dd")
                End If
            Else
                If mode = "1" Then
                    Return DateChange.Change(Date.Today.ToString("yyyy-MM-dd"), Datetype.AnnoDomini).DateStr
                Else
                    Return Date.Today.ToString("yyyy-MM-dd")
                End If
            End If
        End Function


        ''' <summary>
        ''' 根據考勤參數配置獲取每天需工作時間對應的總次數
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetNtinps(ByVal uid As Integer) As Integer
            ' The scalar is converted to Integer. GetRoundDayString takes a divisor parameter with
            ' the same name.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.HumanlyUtilitySpace.HumanlyUtility_6]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar()
        End Function
        ''' <summary>
        ''' 獲取員工的人員狀態
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetRoleClassName(ByVal uid As Integer) As String
            ' NewCommand is called with no connection name here, in GetRoleClassNameById and in
            ' GetRoleClassId. These three therefore run on whatever connection GenericDb uses by
            ' default, not a named one.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand()
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_7]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar()
        End Function
        ''' <summary>
        ''' 通過id拿員工身份
        ''' </summary>
        ''' <param name="id"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetRoleClassNameById(ByVal id As Integer) As String
            ' Reads eiprc_name from the first row. When no row matches it returns an empty string,
            ' so callers need not handle Nothing.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand()
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_83]"
            db.ParametersAdd("@__id", id)
            Dim dt As DataTable = db.GetDataTable()
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("eiprc_name")
            Else
                Return ""
            End If

        End Function
        ''' <summary>
        ''' 獲取員工的人員狀態id
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetRoleClassId(ByVal uid As Integer) As Integer
            ' Runs on the default connection, like GetRoleClassName. The scalar is converted to
            ' Integer on return.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand()
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_28]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar()
        End Function
        
      
        ''' <summary>
        ''' Joins the eippv_grantid values of all rows with "|", placing the separator only between
        ''' rows. Rows 5, 7 and 9 give "5|7|9", one row gives "5", and no rows give an empty string.
        ''' Row order is the order the procedure returns.
        ''' </summary>
        Public Shared Function GetGrantidByDn(ByVal session_dn As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonControl.FunctionList.ModuleHolder_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__eippv_dn", session_dn)
            Dim dt As DataTable = db.GetDataTable("")
            Dim str As New StringBuilder
            For i As Integer = 0 To dt.Rows.Count - 1
                str.Append(dt.Rows(i)("eippv_grantid"))
                If i < dt.Rows.Count - 1 Then str.Append("|")
            Next
            Return str.ToString
        End Function
        ''' <summary>
        ''' Builds the same "|"-joined string as GetGrantidByDn, but from the grantid column of a
        ''' procedure that also receives the uid.
        ''' </summary>
        Public Shared Function GetGrantidAllByDn(ByVal session_dn As String, ByVal uid As Integer) As String
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonControl.FunctionList.ModuleHolder_3]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__eippv_dn", session_dn)
            db.ParametersAdd("@__uid", uid)
            Dim dt As DataTable = db.GetDataTable("")
            Dim str As New StringBuilder
            For i As Integer = 0 To dt.Rows.Count - 1
                str.Append(dt.Rows(i)("grantid"))
                If i < dt.Rows.Count - 1 Then str.Append("|")
            Next
            Return str.ToString
        End Function
        ''' <summary>
        ''' 獲取UID所在的組織數據
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IncludeDepartment(ByVal uid As Integer) As DataTable
            ' Its dn column feeds the DataTable overloads of IncludePeople, IncludeDirector,
            ' IncludeUnit and IncludeDuty when those are called with a uid.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.HumanlyUtilitySpace.HumanlyUtility_3]"
            db.ParametersAdd("@__uid", uid)
            Return db.GetDataTable
        End Function
        ''' <summary>
        ''' 獲取UID所在的兼職組織數據
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IncludeCrossDepartment(ByVal uid As Integer) As DataTable
            ' Returns the part-time organisation rows for the uid from a separate procedure. No
            ' Include* overload chains through this method.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.HumanlyUtilitySpace.HumanlyUtility_11]"
            db.ParametersAdd("@__uid", uid)
            Return db.GetDataTable
        End Function
        ''' <summary>
        ''' 獲取UID所在的組織數據及其下級所有組織
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IncludeDepartmentWithChild(ByVal uid As Integer) As DataTable
            ' Returns the uid's organisations together with their lower organisations in one
            ' table. Nothing here joins it into a dn list.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.HumanlyUtilitySpace.HumanlyUtility_7]"
            db.ParametersAdd("@__uid", uid)
            Return db.GetDataTable
        End Function
        ''' <summary>
        ''' 直接得到該組織所包含的人員的UID結果集
        ''' </summary>
        ''' <param name="dt_dept"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IncludePeople(ByVal dt_dept As DataTable) As DataTable
            ' An empty department table returns Nothing before any database call. Callers of the
            ' DataTable overload must therefore handle Nothing as well as an empty table.
            If dt_dept.Rows.Count = 0 Then Return Nothing
            Dim db As GenericDb
            Dim tmp As New StringBuilder
            ' Joins the dn column with "|" and no trailing separator, so departments a and b
            ' become "a|b". Every table passed in must have a dn column.
            For i As Integer = 0 To dt_dept.Rows.Count - 1
                tmp.Append(dt_dept.Rows(i)("dn").ToString())
                If i <> dt_dept.Rows.Count - 1 Then tmp.Append("|")
            Next
            db = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.HumanlyUtilitySpace.HumanlyUtility_4]"
            db.ParametersAdd("@__dn_str", tmp.ToString())
            Return db.GetDataTable
        End Function
        ''' <summary>
        ''' 直接得到該組織所包含的人員的UID結果集
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IncludePeople(ByVal uid As Integer) As DataTable
            ' Overload choice matters here. An Integer argument lands in this overload and
            ' resolves departments through IncludeDepartment. A String argument goes to the depid
            ' overload below, so a uid held in a String variable is treated as a depid.
            Return IncludePeople(IncludeDepartment(uid))
        End Function
        ''' <summary>
        ''' 根據部門id獲取人員
        ''' </summary>  
        ''' <param name="depid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IncludePeople(ByVal depid As String) As DataTable
            ' Takes the depid directly and skips the dn-joining step of the DataTable overload, so
            ' an empty depid still reaches the procedure.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.HumanlyUtilitySpace.HumanlyUtility_8]"
            db.ParametersAdd("@__depid", depid)
            Return db.GetDataTable
        End Function
        ''' <summary>
        ''' 獲取該組織所有的主管登記人員
        ''' </summary>
        ''' <param name="dt_dept"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IncludeDirector(ByVal dt_dept As DataTable) As DataTable
            ' Follows the same empty-table rule and builds the same "|"-joined dn parameter as
            ' IncludePeople, but sends it to a different procedure.
            If dt_dept.Rows.Count = 0 Then Return Nothing
            Dim db As GenericDb
            Dim tmp As New StringBuilder
            For i As Integer = 0 To dt_dept.Rows.Count - 1
                tmp.Append(dt_dept.Rows(i)("dn").ToString())
                If i <> dt_dept.Rows.Count - 1 Then tmp.Append("|")
            Next
            db = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.HumanlyUtilitySpace.HumanlyUtility_5]"
            db.ParametersAdd("@__dn_str", tmp.ToString())
            Return db.GetDataTable
        End Function
        ''' <summary>
        ''' 根據員工的uid查找該員工的所屬的主管登記人員
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IncludeDirector(ByVal uid As Integer) As DataTable
            ' Composes the department lookup with the DataTable overload, so a uid whose
            ' department table is empty yields Nothing.
            Return IncludeDirector(IncludeDepartment(uid))
        End Function
        ''' <summary>
        ''' Uid所在的組織之上的單位公司的數據
        ''' </summary>
        ''' <param name="dt_dept"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IncludeUnit(ByVal dt_dept As DataTable) As DataTable
            ' Same pattern as the other dn joins. Here the joined string is also passed through
            ' Trim, which removes spaces only at its two ends, not around each "|".
            If dt_dept.Rows.Count = 0 Then Return Nothing
            Dim db As GenericDb
            Dim tmp As New StringBuilder
            For i As Integer = 0 To dt_dept.Rows.Count - 1
                tmp.Append(dt_dept.Rows(i)("dn").ToString())
                If i <> dt_dept.Rows.Count - 1 Then tmp.Append("|")
            Next
            db = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.HumanlyUtilitySpace.HumanlyUtility_9]"
            db.ParametersAdd("@__dn_str", Trim(tmp.ToString()))
            Return db.GetDataTable
        End Function
        ''' <summary>
        ''' Uid所在的組織之上的單位公司的數據
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IncludeUnit(ByVal uid As Integer) As DataTable
            ' Runs IncludeDepartment, then the DataTable overload above. That makes two database
            ' calls, or one when the department table is empty.
            Return IncludeUnit(IncludeDepartment(uid))
        End Function
        ''' <summary>
        ''' 獲取該組織上的主管人員
        ''' </summary>
        ''' <param name="dt_dept"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IncludeDuty(ByVal dt_dept As DataTable) As DataTable
            ' Same empty-table rule and "|"-joined dn parameter as the other Include* methods, for
            ' a fourth procedure.
            If dt_dept.Rows.Count = 0 Then Return Nothing
            Dim db As GenericDb
            Dim tmp As New StringBuilder
            For i As Integer = 0 To dt_dept.Rows.Count - 1
                tmp.Append(dt_dept.Rows(i)("dn").ToString())
                If i <> dt_dept.Rows.Count - 1 Then tmp.Append("|")
            Next
            db = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.HumanlyUtilitySpace.HumanlyUtility_10]"
            db.ParametersAdd("@__dn_str", tmp.ToString())
            Return db.GetDataTable
        End Function
        ''' <summary>
        ''' 獲取該uid所在的組織上的主管人員
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IncludeDuty(ByVal uid As Integer) As DataTable
            ' Composes IncludeDepartment with the DataTable overload, so a uid with no departments
            ' yields Nothing.
            Return IncludeDuty(IncludeDepartment(uid))
        End Function
        ''' <summary>
        ''' 在外假期判斷 1.vaid匹配“86，87” 開頭 2.日期匹配humarrvadetail的這一天，只要後面有這一天的記錄就是
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="QueryDate"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Isvacation(ByVal uid As Integer, ByVal QueryDate As Date) As Boolean
            ' The Isvacation overloads differ only by signature. A third Integer argument selects
            ' the hoursCalMode form, and a third Date selects the date-range form. This form
            ' strips the time from QueryDate and returns True only when the scalar equals 1; any
            ' other value gives False.
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_5]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__date", QueryDate.Date)
            If db.ExecuteScalar = 1 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' 在外假期判斷 1.vaid匹配“86，87” 開頭 2.日期匹配humarrvadetail的這一天，只要後面有這一天的記錄就是
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="QueryDate"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Isvacation(ByVal uid As Integer, ByVal QueryDate As Date, ByVal hoursCalMode As Integer) As Boolean
            ' Same as the two-argument form, but it binds hoursCalMode and reads its own
            ' procedure, so the two can disagree for the same day.
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_72]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__date", QueryDate.Date)
            db.ParametersAdd("@__hoursCalMode", hoursCalMode)
            If db.ExecuteScalar = 1 Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' edt-sdt 距離其中有一天有200401 就返回True
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="sdt"></param>
        ''' <param name="edt"></param>
        ''' <returns></returns>
        ''' <remarks>1301OK</remarks>
        Public Shared Function Isvacation(ByVal uid As Integer, ByVal sdt As Date, ByVal edt As Date) As Boolean
            ' sdt and edt keep their time parts here, unlike the single-day forms, which bind
            ' .Date.
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_49]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdt", sdt)
            db.ParametersAdd("@__edt", edt)
            If db.ExecuteScalar = 1 Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' 2016-10-21 判斷改員工sdt是否是上班
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="sdt"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IsNight(ByVal uid As Integer, ByVal sdt As Date) As Boolean
            ' Makes two database calls in order: IsSchedule on the "WELVALIA" connection first,
            ' then this check on "humanly". sdt is bound with its time, while IsSchedule receives
            ' only the date text.
            Dim db As GenericDb
            db = GenericDb.GetDbInstance

            Dim tmp As Integer = 0
            ' The schedule flag comes from IsSchedule called with mode 0 and the date of sdt as
            ' yyyy-MM-dd text. It is passed to the procedure as 1 or 0.
            If IsSchedule(uid, 0, sdt.ToString("yyyy-MM-dd")) = True Then
                tmp = 1
            End If

            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_73]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdt", sdt)
            db.ParametersAdd("@__isschedule", tmp)
            If db.ExecuteScalar = 1 Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' edt-sdt 距離其中有一天有200402 就返回True
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="sdt"></param>
        ''' <param name="edt"></param>
        ''' <returns></returns>
        ''' <remarks>1301OK</remarks>
        Public Shared Function Isvacation(ByVal uid As Integer, ByVal sdt As Date, ByVal edt As Date, ByVal hoursCalMode As Integer) As Boolean
            ' Adds hoursCalMode to the range form. A call with a uid, two Dates and an Integer
            ' resolves here.
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_70]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdt", sdt)
            db.ParametersAdd("@__edt", edt)
            db.ParametersAdd("@__hoursCalMode", hoursCalMode)
            If db.ExecuteScalar = 1 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' 是否為公休日
        ''' </summary>
        ''' <param name="Tempdate">公休日</param>
        ''' <returns>公休日</returns>
        ''' <remarks></remarks>
        Public Shared Function Isvacation(ByVal Tempdate As Date) As Boolean
            ' Takes only a date, with no uid, and returns True when the procedure returns any row
            ' at all. The row's columns are not read.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_58]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__date", Tempdate)
            Dim dt As DataTable = db.GetDataTable()
            If dt.Rows.Count = 0 Then
                Return False
            Else
                Return True
            End If
        End Function
        ''' <summary>
        ''' 20165.25 
        ''' 時間區間休息時間 除去公休日 分鐘單位
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="sdt"></param>
        ''' <param name="edt"></param>
        ''' <returns>sdt-edt 是否有休息 單位 mins</returns>
        ''' <remarks></remarks>
        Public Shared Function GetHolidayMins(ByVal uid As Integer, ByVal sdt As Date, ByVal edt As Date) As Integer
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_50]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdt", sdt)
            db.ParametersAdd("@__edt", edt)
            Dim SearchNotHoliDayTable As DataTable = db.GetDataTable()
            Dim HolidayMins As Integer
            Return HolidayMins
        End Function
        ''' <summary>
        ''' 在外假期判斷 1.vaid匹配“86，87” 開頭 2.日期匹配humarrvadetail的這一天，只要後面有這一天的記錄就是
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="QueryDate"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IsVacationString(ByVal uid As Integer, ByVal QueryDate As Date) As String
            ' Returns the description text instead of a flag. When several rows match, the
            ' description comes from the first one.
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_39]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__date", QueryDate.Date)
            Dim dt As DataTable = db.GetDataTable()
            ' A day with no matching row gives an empty description.
            If dt.Rows.Count = 0 Then Return ""
            Return dt.Rows(0).Item("humho_desc")
        End Function

        ''' <summary>
        ''' A date that TimeCalculate.IsDateTimeNull accepts prints as an empty string. Otherwise a
        ''' "datetype" of 0 formats with the "dateformat" setting, and every other value converts
        ''' through DateChange.Change. TodayDate, by contrast, converts only when the setting is
        ''' exactly 1.
        ''' </summary>
        Public Shared Function DbAutoDate(ByVal obj As Date) As String
            If TimeCalculate.IsDateTimeNull(obj) Then
                Return ""
            Else
                If CInt(WELVALIA.CommonClass.Param.Current.Application("datetype")) = 0 Then
                    Return obj.ToString(WELVALIA.CommonClass.Param.Current.Application("dateformat").ToString())
                Else
                    Return DateChange.Change(obj.ToString("yyyyMMdd"), Datetype.AnnoDomini).DateStr
                End If
            End If
        End Function

        ''' <summary>
        ''' Always converts through DateChange.Change and ignores "datetype". When the converted
        ''' text starts with the digit 0, that one character is dropped, so "012" becomes "12". The
        ''' first character must be numeric, because CDbl raises an error on anything else.
        ''' </summary>
        Public Shared Function DbAutoDateMingo(ByVal obj As Date) As String
            Dim dateStr As String
            If TimeCalculate.IsDateTimeNull(obj) Then
                Return ""
            Else
                dateStr = DateChange.Change(obj.ToString("yyyyMMdd"), Datetype.AnnoDomini).DateStr
                If CDbl(Mid(dateStr, 1, 1)) = 0 Then
                    Return Mid(dateStr, 2, dateStr.Length)
                Else
                    Return dateStr
                End If
            End If
        End Function

        ''' <summary>
        ''' With "datetype" 0, one format string combines "dateformat", a space and "timeformat".
        ''' Any other value gives the converted date text, a space, and the time formatted with
        ''' "timeformat".
        ''' </summary>
        Public Shared Function DbAutoDatetime(ByVal obj As Date) As String
            If TimeCalculate.IsDateTimeNull(obj) Then
                Return ""
            Else
                If CInt(WELVALIA.CommonClass.Param.Current.Application("datetype")) = 0 Then
                    Return obj.ToString(WELVALIA.CommonClass.Param.Current.Application("dateformat").ToString() & " " & WELVALIA.CommonClass.Param.Current.Application("timeformat").ToString())
                Else
                    Return DateChange.Change(obj.ToString("yyyyMMdd"), Datetype.AnnoDomini).DateStr & " " & obj.ToString(WELVALIA.CommonClass.Param.Current.Application("timeformat").ToString())
                End If
            End If
        End Function

        ''' <summary>
        ''' Parses with Date.TryParse under the current culture. Text it cannot read returns an
        ''' empty string, so bad input never raises an error at this level.
        ''' </summary>
        Public Shared Function DbAutoDatetime(ByVal str As String) As String
            Dim tmpDate As Date
            If Date.TryParse(str, tmpDate) Then
                Return DbAutoDatetime(tmpDate)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Gives DBNull arguments their own overload, so a database null passed in prints as an
        ''' empty string instead of failing a Date conversion.
        ''' </summary>
        Public Shared Function DbAutoDatetime(ByVal dbn As DBNull) As String
            Return ""
        End Function

        ''' <summary>
        ''' A Date value is formatted directly with "timeformat". Anything else goes through CStr
        ''' and Date.TryParse, and text that does not parse prints as "--". That differs from the
        ''' empty string the DbAutoDatetime overloads return.
        ''' </summary>
        Public Shared Function DbAutotime(ByVal obj As Object) As String
            Dim tmpDate As Date
            If TypeOf obj Is Date Then
                Return CDate(obj).ToString(WELVALIA.CommonClass.Param.Current.Application("timeformat").ToString())
            Else
                If Not Date.TryParse(CStr(obj), tmpDate) Then
                    Return "--"
                Else
                    Return tmpDate.ToString(WELVALIA.CommonClass.Param.Current.Application("timeformat").ToString())
                End If
            End If
        End Function
        ''' <summary>
        ''' 2016.5.24 
        ''' 分配時間還是補休時間
        ''' </summary>
        ''' <param name="humnt_id"></param>
        ''' <param name="mode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IsAexpenUsed(ByVal humnt_id As Integer, ByVal mode As String) As Boolean
            ' mode is bound as text. The result is True only when the scalar equals 1.
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_34]"
            db.ParametersAdd("@__humnt_id", humnt_id)
            db.ParametersAdd("@__mode", mode)
            If db.ExecuteScalar = 1 Then '分配時間類型的狀態
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' 2016.5.24
        ''' 是否存在生理期
        ''' </summary>
        ''' <param name="humnt_id"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IsLifeFeeUsed(ByVal humnt_id As Integer) As Boolean
            ' Takes only the record id. As in IsAexpenUsed, True requires a scalar equal to 1.
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_35]"
            db.ParametersAdd("@__humnt_id", humnt_id)
            If db.ExecuteScalar = 1 Then '分配時間類型的狀態
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' 得到代理人們的uid
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function AgentArrayList(ByVal uid As Integer) As ArrayList
            ' Collects the humag_agent value of each row, in row order. With no rows the list is
            ' empty, never Nothing. The items keep whatever type the column holds.
            Dim tmp As New ArrayList
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_38]"
            db.ParametersAdd("@__uid", uid)
            Dim dt As DataTable = db.GetDataTable()
            For Each dr As DataRow In dt.Rows
                tmp.Add(dr.Item("humag_agent"))
            Next
            Return tmp
        End Function
        ''' <summary>
        ''' 根據uid 獲取代理人們
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetAgentByUid(ByVal uid As Integer) As DataTable
            ' Returns the whole agent table from a different procedure than AgentArrayList, so its
            ' columns are not limited to humag_agent.
            Dim tmp As New ArrayList
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_88]"
            db.ParametersAdd("@__uid", uid)
            Dim dt As DataTable = db.GetDataTable()
            Return dt
        End Function
        ''' <summary>
        ''' 獲取當天在外時間量
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="vaid"></param>
        ''' <param name="thedate"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetCountOfVacationByDay(ByVal uid As Integer, ByVal vaid As Integer, ByVal thedate As Date) As Integer
            ' The date goes to the procedure as yyyy-MM-dd text. The result is the number of rows
            ' returned, not a sum of any column, so two matching rows give 2.
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_40]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__vaid", vaid)
            db.ParametersAdd("@__date", thedate.ToString("yyyy-MM-dd"))
            Dim dt As DataTable = db.GetDataTable()
            Return dt.Rows.Count
        End Function
        ''' <summary>
        ''' 0909  判斷員工當天的wrtype是否是休息  
        ''' 0(表示員工當天沒有電腦記錄， 取對應的wrdate日期)
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="wrdate">日期</param>
        ''' <param name="mode">0,表示默認當天日期</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IsSchedule(ByVal uid As Integer, Optional ByVal mode As Integer = 0, Optional ByVal wrdate As String = "1999-01-01") As Boolean
            ' When called with no date, mode 0 is paired with the fixed text "1999-01-01". The
            ' result is True only when the scalar's text is exactly "1", so a numeric 1 matches
            ' but a value that prints as "1.0" does not.
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_41]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__mode", mode)
            db.ParametersAdd("@__date", wrdate)
            If db.ExecuteScalar.ToString = "1" Then  '根據班次類型，非休息
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' 根據uid  獲取員工人員狀態對應的類型（tbroleclass）
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetCrkCodeByUid(ByVal uid As Integer) As String
            ' The scalar goes through ToString, so a DBNull result comes back as an empty string
            ' rather than Nothing.
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_42]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar.ToString
        End Function
        ''' <summary>
        ''' 獲取员工超時加班時間
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="sdate"></param>
        ''' <param name="edate"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetSpovertimeByUid(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
            ' Both range ends are bound as Date values with their time parts. The whole table is
            ' returned.
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_44]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdate", sdate)
            db.ParametersAdd("@__edate", edate)
            Return db.GetDataTable()
        End Function
        ''' <summary>
        ''' 1018 減代理人存儲過程名
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="agentUid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function PostIdAgentCheck(ByVal uid As Integer, ByVal agentUid As Integer) As String
            ' When the procedure returns a row, the result is an error message: the localized
            ' CannotAddTheAgentWithTheSpcecifiedPostCode text, then the first row's eippc_name, a
            ' hyphen and agentName. An empty string means no row came back, so callers can test
            ' the result for emptiness.
            Dim db As GenericDb
            db = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.humanly.hum_agent_edit_6]"
            db.ParametersAdd("@__agentUid", agentUid)
            db.ParametersAdd("@__uid", uid)
            Dim tmpdata As DataTable = db.GetDataTable()
            If tmpdata.Rows.Count > 0 Then
                Return LocaleManager.GetMidResource("Utility").GetString("CannotAddTheAgentWithTheSpcecifiedPostCode") & tmpdata.Rows(0)("eippc_name") & "-" & tmpdata.Rows(0)("agentName")
            Else
                Return String.Empty
            End If
        End Function
        ''' <summary>
        ''' 如何在HumanlyUtility_V4下加一个功能函数
        ''' 要求根据uid获员工的身份编码
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetIdByUid(ByVal uid As Integer) As String
            ' Returns the scalar through ToString, so the value is text whatever its column type.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_47]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar.ToString
        End Function
        ''' <summary>
        ''' 獲取任意上級公司或部diner
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="level">DATALEVEL其他傳9，ROOTLEVEL傳0，UNITLEVEL傳1，DIRECTORLEVEL傳2</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetRootDnByUid(ByVal uid As Integer, ByVal level As Integer) As String
            ' level is bound unchanged, and the dn comes back as text through ToString.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_48]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__level", level)
            Return db.ExecuteScalar.ToString
        End Function
        ''' <summary>
        '''根據humnt表的主id，獲取humnt表的humnt_id
        ''' </summary>
        ''' <param name="did">humnt表的主id</param>
        ''' <returns>humnt_id</returns>
        ''' <remarks></remarks>
        Public Shared Function GetHumntIdByDid(ByVal did As Integer) As Integer
            ' Binds did on the "humanly" connection. The scalar is converted to Integer on return.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_50]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__did", did)
            Return db.ExecuteScalar()
        End Function
        ''' <summary>
        ''' 根據證件號獲取員工工號
        ''' </summary>
        ''' <param name="idno"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetWorkIdById(ByVal idno As String) As String
            ' Any exception raised by ExecuteScalar or ToString is swallowed and yields an empty
            ' string. An empty result can therefore mean either no value or a failed call.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_57]"
            db.CommandType = CommandType.StoredProcedure

            db.ParametersAdd("@__idno", idno)
            Try
                Return db.ExecuteScalar.ToString()
            Catch ex As Exception
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' 根據uid獲取員工工號
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetWorkIdByUid(ByVal uid As String) As String
            ' uid is a String here, unlike most uid parameters in this class. Errors are swallowed
            ' and give an empty string, as in GetWorkIdById.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_59]"
            db.CommandType = CommandType.StoredProcedure

            db.ParametersAdd("@__uid", uid)
            Try
                Return db.ExecuteScalar.ToString()
            Catch ex As Exception
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' 根據班次信息
        ''' 
        ''' </summary>
        ''' <param name="classetid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetNeedWorkTimeByClassset(ByVal classetid As Integer) As Integer
            ' On any exception the Return Nothing path runs, and Nothing converted to Integer is
            ' 0. A failure and a zero value look the same to callers.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_52]"
            db.ParametersAdd("@__csid", classetid)
            Try
                Return GenericDb.CastType(db.ExecuteScalar(), CastType.Int)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' 獲取建議上下班時間
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="dated"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetOverTimeByUid(ByVal uid As Integer, ByVal dated As Date) As Integer
            ' The date is bound with its time part. The value goes through GenericDb.CastType with
            ' CastType.Int, like GetCardnum.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_53]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__date", dated)
            Return GenericDb.CastType(db.ExecuteScalar(), CastType.Int)
        End Function
        ''' <summary>
        ''' 根據Code獲取 
        ''' </summary>
        ''' <param name="code"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetRangeStatusMessage(ByVal code As Integer) As String
            ' Maps a status code to its text through ToString on the scalar.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_55]"
            db.ParametersAdd("@__humrs_code", code)
            Return db.ExecuteScalar.ToString()
        End Function
        ''' <summary>
        ''' 獲取系統參數
        ''' </summary>
        ''' <param name="keyname"></param>
        ''' <param name="varname"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetSysConfig(ByVal keyname As String, ByVal varname As String)
            ' Declares no return type, so it returns Object and the scalar reaches callers
            ' unconverted. GetOverTimeApplLimit and GetAttendshowCodeType do their own conversion.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_56]"
            db.ParametersAdd("@__keyname", keyname)
            db.ParametersAdd("@__varname", varname)
            Return db.ExecuteScalar()
        End Function
        ''' <summary>
        ''' 獲取加班時數上限
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetOverTimeApplLimit() As Integer
            ' Throws when GetSysConfig yields Nothing. Otherwise the value's text goes through
            ' Convert.ToInt32, so "40" gives 40, and text that is not an integer raises a
            ' FormatException.
            Dim tmpValue As New Object()
            tmpValue = GetSysConfig("OverAppl", "totalLimit")
            If tmpValue Is Nothing Then
                Throw New Exception("資料庫無此參數")
            End If
            Return Convert.ToInt32(tmpValue.ToString())
        End Function
        ''' <summary>
        ''' 獲取考勤年表中卡鐘1類型
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetAttendshowCodeType() As Integer
            ' Reads the AttendYear and showCodeType key pair and applies the same Nothing check
            ' and Convert.ToInt32 as GetOverTimeApplLimit.
            Dim tmpValue As New Object()
            tmpValue = GetSysConfig("AttendYear", "showCodeType")
            If tmpValue Is Nothing Then
                Throw New Exception("資料庫無此參數")
            End If
            Return Convert.ToInt32(tmpValue.ToString())
        End Function
        ''' <summary>
        ''' 獲取所有異常查詢狀態
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetAbnormalStatus() As DataTable
            ' With no argument, this overload returns the whole status table. The Integer overload
            ' below returns one status text.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_60]"
            Return db.GetDataTable()
        End Function
        ''' <summary>
        '''改方法傳入的code獲取名字
        ''' </summary>
        ''' <param name="code"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetAbnormalStatus(ByVal code As Integer) As String
            ' Reads a single status text for the code through ToString on the scalar.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_61]"
            db.ParametersAdd("@__code", code)
            Return db.ExecuteScalar.ToString
        End Function
        ''' <summary>
        ''' 獲取UID性別
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetGenderByUid(ByVal uid As Integer) As String
            ' Returns the value as text through ToString. Callers compare against whatever codes
            ' the procedure stores.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_62]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar.ToString()
        End Function
        ''' <summary>
        '''獲取審查
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetExamine(ByVal uid As Integer, ByVal dated As Date) As String
            ' The date goes to the procedure as yyyy-MM-dd text, so its time part is dropped
            ' before binding.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_63]"
            db.ParametersAdd("@__uid", uid)


            db.ParametersAdd("@__dated", dated.ToString("yyyy-MM-dd"))
            Return db.ExecuteScalar.ToString
        End Function
        ''' <summary>
        ''' 獲取wkrecord的wrtype
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetWkrecordTypeByUid(ByVal uid As Integer, ByVal dated As Date, Optional ByVal query As String = "") As Object
            ' Returns an Object in one of three shapes: the whole DataTable when query is empty,
            ' the named column of the first row when query is given, and an empty string when no
            ' row matches. Callers must check the type before use. A query that names a missing
            ' column raises an error.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_64]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__dated", dated.ToString("yyyy-MM-dd"))
            Dim tmpdata As DataTable = db.GetDataTable
            If tmpdata.Rows.Count > 0 Then
                If query = "" Then
                    Return tmpdata
                Else
                    Return tmpdata.Rows(0).Item(query)
                End If

            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' 獲取uid
        ''' </summary>
        ''' <param name="id">工號</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetUidByID(ByVal id As String) As String
            ' Any failure during the call is swallowed and gives an empty string, the same value
            ' as a missing match.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_65]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__id", id)
            Try
                Return db.ExecuteScalar.ToString()
            Catch
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' 獲取所有班次id和classname
        ''' </summary>
        ''' <param name="id"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetClasssByID(ByVal id As String) As DataTable
            ' Returns Nothing when the call raises an exception. When nothing matches, the result
            ' is an empty table instead.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_66]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__id", id)
            Try
                Return db.GetDataTable()
            Catch
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' 根據humwr表的主id，獲取員工uid
        ''' </summary>
        ''' <param name="humwrid">humwr表的主id</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetUidByHumwrID(ByVal humwrid As String) As Integer
            ' The scalar's text goes through Convert.ToInt32. Any failure, including a non-numeric
            ' result, gives 0.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_68]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__humwrid", humwrid)
            Try
                Return Convert.ToInt32(db.ExecuteScalar.ToString())
            Catch
            End Try
            Return 0
        End Function
        Public Shared Function GetADTimebyVaid85_86(ByVal uid As Integer, ByVal Tdate As Date) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_69]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__Tdate", Tdate.ToString("yyyyMMdd"))
            Try
                Return Convert.ToInt32(db.ExecuteScalar.ToString())
            Catch
                EZFn.DeBugWrite("set @__uid=" & uid)
                EZFn.DeBugWrite("set @__Tdate=" & Tdate.ToString("yyyyMMdd"))

            End Try
            Return 0
        End Function

        ''' <summary>
        ''' 根據 dn 獲取 任意级 單位部门 名字
        ''' </summary>
        ''' <param name="dn"></param>
        ''' <param name="lv">3 爲廠級</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetLvDnNameByDn(ByVal dn As String, ByVal lv As Integer) As String
            ' lv is bound unchanged. Any error gives an empty string instead of raising.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_71]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__dn", dn)
            db.ParametersAdd("@__lv", lv)
            Try
                Return db.ExecuteScalar.ToString()
            Catch
            End Try
            Return ""
        End Function
        '小於6個月-true
        '大於-false
        Public Shared Function EmpPeriodValid(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As Boolean
            ' True only when the scalar prints as exactly "1". Every other value, DBNull included,
            ' gives False.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_75]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdate", sdate)
            db.ParametersAdd("@__edate", edate)
            If db.ExecuteScalar.ToString = "1" Then
                Return True
            Else
                Return False
            End If

        End Function
        ''' <summary>
        ''' 最後的計算的天
        ''' </summary>
        ''' <param name="uid"></param>
        ''' ''' <param name="beforeDate">beforeDate</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetLastCaculateDate(ByVal uid As Integer, ByVal beforeDate As DateTime, Optional ByVal CheckCanRest As Integer = 1) As DateTime
            ' Reads column 0 of the first row and converts it with CDate. GetLastCaculateHour runs
            ' the same procedure with the same parameters and reads column 1, so a caller needing
            ' both makes two calls. An empty result raises an error, because row 0 is read without
            ' a check.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.humanly.ClasssetArrange.ClasssetArrange_Caculate_5]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__beforeDate", beforeDate)
            db.ParametersAdd("@__CheckCanRest", CheckCanRest)
            Return CDate(db.GetDataTable.Rows(0)(0))
        End Function
        ''' <summary>
        ''' 從最後的天算到開始算的總反差時間
        ''' </summary>
        ''' <param name="uid"></param>
        ''' ''' <param name="beforeDate">beforeDate</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetLastCaculateHour(ByVal uid As Integer, ByVal beforeDate As DateTime, Optional ByVal CheckCanRest As Integer = 1) As Integer
            ' Takes column 1 of the same first row that GetLastCaculateDate reads and converts it
            ' to Integer on return.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.humanly.ClasssetArrange.ClasssetArrange_Caculate_5]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__beforeDate", beforeDate)
            db.ParametersAdd("@__CheckCanRest", CheckCanRest)
            Return db.GetDataTable.Rows(0)(1)
        End Function
        ''' <summary>
        ''' 2016-6-14
        ''' 獲取中文星期
        ''' </summary>
        ''' <param name="tmpdate"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetMingoWeekDay(ByVal tmpdate As Date) As String
            ' DatePart with FirstDayOfWeek.Sunday numbers Sunday as 1 through Saturday as 7. The
            ' number is kept as text for the Select, so a Wednesday gives "4", which maps to 三.
            ' FirstWeekOfYear has no effect on a weekday number.
            Dim weekDay As String = DatePart(DateInterval.Weekday, tmpdate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            Select Case weekDay
                Case "1"
                    weekDay = "日"
                Case "2"
                    weekDay = "一"
                Case "3"
                    weekDay = "二"
                Case "4"
                    weekDay = "三"
                Case "5"
                    weekDay = "四"
                Case "6"
                    weekDay = "五"
                Case "7"
                    weekDay = "六"
            End Select
            Return weekDay
        End Function
        ''' <summary>
        ''' 12-12 获取到arrdate時間
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetArrdateByUid(ByVal uid As Integer) As String
            ' Parses the first row's arrdate and reformats it as yyyy-MM-dd. No row, a null or an
            ' unparsable value all end in the Catch and return an empty string.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_76]"
            db.ParametersAdd("@__uid", uid)
            Try
                Dim tmp As DataTable = db.GetDataTable()
                Dim ArrDate As String = DateTime.Parse(tmp.Rows(0)("arrdate").ToString()).ToString("yyyy-MM-dd")
                Return ArrDate
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' The scalar is converted to Double on return, so the procedure must yield a number.
        ''' </summary>
        Public Shared Function GetMonthSalaryByUid(ByVal uid As Integer) As Double
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_77]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' Same shape as GetMonthSalaryByUid, reading another procedure's scalar as Double.
        ''' </summary>
        Public Shared Function GetAddManageByUid(ByVal uid As Integer) As Double
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_78]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' Returns the scalar as Double, like the two lookups above.
        ''' </summary>
        Public Shared Function GetAddProfessionByUid(ByVal uid As Integer) As Double
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_79]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar
        End Function

        ''' <summary>
        ''' Returns the scalar converted to String through implicit conversion rather than ToString.
        ''' </summary>
        Public Shared Function GetBankDepidByUid(ByVal uid As Integer) As String
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_80]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar
        End Function
        ''' <summary>
        ''' The value comes back through ToString, so the result is always text.
        ''' </summary>
        Public Shared Function GetTelByUid(ByVal uid As Integer) As String
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_82]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar.ToString
        End Function

        ''' <summary>
        ''' Returns the scalar as text through ToString.
        ''' </summary>
        Public Shared Function GetRestmodeByUid(ByVal uid As Integer) As String
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_84]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar.ToString
        End Function

        ''' <summary>
        ''' Returns the code as text through ToString. GetPostIdByCode maps a code back to an id
        ''' through its own procedure.
        ''' </summary>
        Public Shared Function GetPostCodeByUid(ByVal uid As Integer) As String
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_85]"
            db.ParametersAdd("@__uid", uid)
            Return db.ExecuteScalar.ToString
        End Function
        ''' <summary>
        ''' Maps a code to an id and returns it as text.
        ''' </summary>
        Public Shared Function GetPostIdByCode(ByVal code As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_90]"
            db.ParametersAdd("@__code", code)
            Return db.ExecuteScalar.ToString
        End Function

        ''' <summary>
        ''' Takes a code and returns the matching id as text through ToString.
        ''' </summary>
        Public Shared Function GetRoleClassIdBytCode(ByVal code As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_91]"
            db.ParametersAdd("@__code", code)
            Return db.ExecuteScalar.ToString
        End Function
        ''' <summary>
        ''' Same pattern as GetRoleClassIdBytCode, but reads another procedure.
        ''' </summary>
        Public Shared Function GetCrkidBytCode(ByVal code As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_92]"
            db.ParametersAdd("@__code", code)
            Return db.ExecuteScalar.ToString
        End Function
        ''' <summary>
        ''' 根據員工卡號返回員工uid
        ''' </summary>
        ''' <param name="cardid">員工卡號</param>
        ''' <returns>員工的uid</returns>
        ''' <remarks></remarks>
        Public Shared Function GetUidByCardid(ByVal cardid As String) As String
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("dcard")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_86]"
            db.ParametersAdd("@__cardid", cardid)
            ' The lookup uses the "dcard" connection, not "WELVALIA", and the result is returned as
            ' text.
            Return db.ExecuteScalar.ToString
        End Function

        ''' <summary>
        ''' Maps a workid to a uid. The scalar is converted to Integer on return.
        ''' </summary>
        Public Shared Function GetUidByWorkid(ByVal workid As String) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_87]"
            db.ParametersAdd("@__workid", workid)
            Return db.ExecuteScalar
        End Function
        ''' <summary>
        ''' GetChangeFromHumntidData and GetChangeToHumntidData bind their arguments to the same
        ''' procedure and the same parameter names. Given equal uid and date against the same data,
        ''' they return equal results; only the argument names differ.
        ''' </summary>
        Public Shared Function GetChangeFromHumntidData(ByVal Uid As Integer, ByVal ChangeFrom As Date) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_93]"
            db.ParametersAdd("@__Uid", Uid)
            db.ParametersAdd("@__ChangeDate", ChangeFrom)
            Return db.ExecuteScalar
        End Function

        Public Shared Function GetChangeToHumntidData(ByVal NewUid As Integer, ByVal ChangeTo As Date) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_93]"
            db.ParametersAdd("@__Uid", NewUid)
            db.ParametersAdd("@__ChangeDate", ChangeTo)
            Return db.ExecuteScalar
        End Function

    End Class
End Namespace
