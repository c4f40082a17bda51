' Shared helpers for the leave and approval flow. Most methods open a GenericDb command on a named
' connection ("WELVALIA", "humanly" or "dcard"), call one stored procedure with values from their
' arguments or from Param.Current.Application settings, and return its scalar or DataTable. The
' used-time queries first derive a counting period: GetUsedMins and GetUsedDays go through
' GetStartEnd, which calls GetRange, while GetSeasonUsedMins calls GetRange directly. The usage
' queries return a two-element array of total and count, zero-filled when no row comes back. Each
' call builds its own command, so the methods share no state beyond the application settings.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.Flow

Namespace Utility
Partial Public Class ProcessUtility

    ''' <summary>
    ''' Returns how many "ou=" matches EZFn.Matches finds in the user's dn, so a dn such as
    ''' "cn=x,ou=a,ou=b" gives 2.
    ''' </summary>
    Public Shared Function GetDnLevel(uid As Int32) As Int32

        Dim dn As String = humanly.HumanlyUtility.GetDnByUid(uid)
        Dim result = EZFn.Matches(dn, "ou=")
        Return result.Count

    End Function

    ''' <summary>
    ''' Adds three named parameters to the edoc: the employee code, oddMonth as today's month Mod 2
    ''' (month 7 gives 1, month 8 gives 0), and the dn depth from GetDnLevel.
    ''' </summary>
    Public Shared Sub SetEdocVars(edoc As EdocUtility.Edoc, uid As Int32)
        edoc.AddParam("empcode", humanly.HumanlyUtility.GetEmpcode(uid))
        edoc.AddParam("oddMonth", DateTime.Today.Month Mod 2)
        edoc.AddParam("dnLevel", GetDnLevel(uid))
    End Sub
    ''' <summary>
    ''' Multi-role overload: sets the same empcode and oddMonth values with -1 as the extra AddParam
    ''' argument, and adds no dnLevel.
    ''' </summary>
    Public Shared Sub SetEdocVars(edoc As EdocUtility.EdocMultiRole, uid As Int32)
        edoc.AddParam("empcode", humanly.HumanlyUtility.GetEmpcode(uid), -1)
        edoc.AddParam("oddMonth", DateTime.Today.Month Mod 2, -1)
    End Sub

    ''' <summary>
    ''' Resolves the user's dn and delegates to the dn overload, so both return the same value for
    ''' the same person.
    ''' </summary>
    Public Shared Function GetPLevel(uid As Int32) As Int32
        Return GetPLevel(humanly.HumanlyUtility.GetDnByUid(uid))
    End Function

    ''' <summary>
    ''' 取得第一層主管的dn
    ''' </summary>
    Public Shared Function GetFirstLevelDn(dn As String) As String
        Dim dbc As GenericDb = GenericDb.GetDbInstance()
        dbc.NewCommand("WELVALIA")

        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.Utility.ProcessUtility_3]"
        dbc.ParametersAdd("@__dn", dn)
        ' The level comes from the "FirstLevel" application setting, which must hold an integer
        ' string, or Integer.Parse throws before the procedure runs.
        dbc.ParametersAdd("@__level", Integer.Parse(CStr(Param.Current.Application("FirstLevel"))))

        ' The Object scalar is converted implicitly to String on return.
        Return dbc.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Returns the procedure's scalar for the dn, converted implicitly to Int32.
    ''' </summary>
    Public Shared Function GetPLevel(dn As String) As Int32
        Dim dbc As GenericDb = GenericDb.GetDbInstance()
        dbc.NewCommand("WELVALIA")

        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_7]"
        dbc.ParametersAdd("@__dn", dn)

        Return dbc.ExecuteScalar()
    End Function

    ''' <summary>
    ''' The three GetNLevel overloads each call a different procedure and all pass the "sysdepid"
    ''' application setting; this one adds the role id.
    ''' </summary>
    Public Shared Function GetNLevel(uid As Int32, roleid As Int32) As Int32
        Dim dbc As GenericDb = GenericDb.GetDbInstance()
        dbc.NewCommand("WELVALIA")

        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_8]"
        dbc.ParametersAdd("@__uid", uid)
        dbc.ParametersAdd("@__roleid", roleid)
        dbc.ParametersAdd("@__sysdepid", Param.Current.Application("sysdepid"))

        Return dbc.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Same as the role overload but also passes an explicit dn.
    ''' </summary>
    Public Shared Function GetNLevel(uid As Int32, roleid As Int32, dn As String) As Int32
        Dim dbc As GenericDb = GenericDb.GetDbInstance()
        dbc.NewCommand("WELVALIA")

        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_9]"
        dbc.ParametersAdd("@__uid", uid)
        dbc.ParametersAdd("@__roleid", roleid)
        dbc.ParametersAdd("@__dn", dn)
        dbc.ParametersAdd("@__sysdepid", Param.Current.Application("sysdepid"))

        Return dbc.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Uid-only variant that passes no role.
    ''' </summary>
    Public Shared Function GetNLevel(uid As Int32) As Int32
        Dim dbc As GenericDb = GenericDb.GetDbInstance()
        dbc.NewCommand("WELVALIA")

        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_10]"
        dbc.ParametersAdd("@__uid", uid)
        dbc.ParametersAdd("@__sysdepid", Param.Current.Application("sysdepid"))

        Return dbc.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Caps only from above: 500 with bound 480 gives 480, and 300 gives 300; values below the
    ''' bound, negatives included, pass through unchanged.
    ''' </summary>
    Public Shared Function ConstrainValue(org_val As Int32, upper_bound As Int32) As Int32
        If (org_val > upper_bound) Then
            Return upper_bound
        End If
        Return org_val
    End Function

    ''' <summary>
    ''' Maps a date to the year in which its leave year began, where the leave year starts in month
    ''' smonth: with smonth 4, month 3 of year Y gives Y-1 and month 4 gives Y. The &lt;= 12 test
    ''' always holds, so only the smonth comparison decides; smonth 1 always gives the date's own
    ''' year.
    ''' </summary>
    Public Shared Function GetAvdayYear(check_date As DateTime, smonth As Int32) As Int32
        If check_date.Month >= smonth And check_date.Month <= 12 Then
            Return check_date.Year
        Else
            Return check_date.Year - 1
        End If
    End Function

    Public Shared Function GetSeason(appdate As DateTime) As Int32 'season of the year
        Dim Season As Int32
        ' Ceiling of month / 3 with floating division gives quarter 1 to 4: month 5 gives 1.67,
        ' rounded up to 2, and month 12 gives 4.
        Season = Math.Ceiling(appdate.Month / 3)
        Return Season
    End Function

    ''' <summary>
    ''' Forwards the DateRange's start and end to the other GetRange overload; smonth and emonth
    ''' default to a calendar year, 1 to 12.
    ''' </summary>
    Public Shared Function GetRange(ByRef dateRange As DateRange, appdate As DateTime, type As Dayoff.range.RangeType, Optional smonth As Int32 = 1, Optional emonth As Int32 = 12) As Boolean
        Return GetRange(dateRange.StartDate, dateRange.EndDate, appdate, type, smonth, emonth)
    End Function

    ''' <summary>
    ''' Minutes for one leave id within the given dates from humanly; a DBNull scalar becomes 0, and
    ''' any other value is converted with CInt.
    ''' </summary>
    Public Shared Function GetUsedMins(uid As Int32, vaid As Int32, sdate As DateTime, edate As DateTime) As Int32
        Dim dbc As GenericDb = GenericDb.GetDbInstance()
        dbc.NewCommand("humanly")
        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_2]"
        dbc.ParametersAdd("@__uid", uid)
        dbc.ParametersAdd("@__vaid", vaid)
        dbc.ParametersAdd("@__sdate", sdate)
        dbc.ParametersAdd("@__edate", edate)

        Dim result As Object = dbc.ExecuteScalar()
        If result Is DBNull.Value Then
            Return 0
        End If
        Return CInt(result)
    End Function

    ''' <summary>
    ''' Looks up used minutes by a limit date passed as a string rather than by a date range; origin
    ''' and from are passed through unchanged. The debug lines log each parameter value so the call
    ''' can be checked against the procedure.
    ''' </summary>
    Public Shared Function GetUsedMins(vacation_info As ClassVacationData, user_info As ClassUserData, origin As Int32, limitDate As String, from As Int32) As Int32
        Dim dbc As GenericDb = GenericDb.GetDbInstance()

        dbc.NewCommand("humanly")
        dbc.CommandText = "[WELVALIA.CommonClass.dayoff.RangeCheck_16_1]"
        dbc.CommandType = CommandType.StoredProcedure
        dbc.ParametersAdd("@__uid", user_info.Uid)
        dbc.ParametersAdd("@__vaid", vacation_info.Vacation.Vaid)
        dbc.ParametersAdd("@__limitdate", limitDate)
        dbc.ParametersAdd("@__origin", origin)
        dbc.ParametersAdd("@__from", from)

        EZFn.DeBugWrite("@__uid=" & user_info.Uid.ToString)
        EZFn.DeBugWrite("@__vaid=" & vacation_info.Vacation.Vaid.ToString)
        EZFn.DeBugWrite("@__limitdate=" & limitDate)
        EZFn.DeBugWrite("@__origin=" & origin.ToString)
        EZFn.DeBugWrite("@__from=" & from.ToString)

        ' DBNull counts as 0 minutes used. Any exception from the query is passed on to the
        ' caller, so a failing lookup is not mistaken for no leave used.
        Dim result As Object = dbc.ExecuteScalar()
        If result Is DBNull.Value Then
            Return 0
        End If
        ' The Object result is converted implicitly to Int32 on return.
        Return result
    End Function

    ''' <summary>
    ''' Counts usage of every leave id in the vacation's XML list over the period that GetStartEnd
    ''' derives from the rule type and appdate. Index 0 of the result is the row's total and index 1
    ''' its count, both 0 when the procedure returns no row.
    ''' </summary>
    Public Shared Function GetUsedMins(vacation_info As ClassVacationData, user_info As ClassUserData, appdate As DateTime) As Int32()
        Dim sdate As DateTime
        Dim edate As DateTime
        GetStartEnd(sdate, edate, vacation_info.Rule.Type, appdate, user_info.Smonth, user_info.Emonth)

        Dim dbc As GenericDb = GenericDb.GetDbInstance()

        dbc.NewCommand("humanly")
        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_2]"
        dbc.ParametersAdd("@__uid", user_info.Uid)
        dbc.ParametersAddNtext("@__vaid_list", vacation_info.Vacation.VaidListXML)
        dbc.ParametersAdd("@__sdate", sdate)
        dbc.ParametersAdd("@__edate", edate)

        Dim dt As DataTable = dbc.GetDataTable("")
        ' Dim used(1) declares upper bound 1, so the array has two elements.
        Dim used(1) As Int32
        If dt.Rows.Count > 0 Then
            used(0) = GenericDb.CastType(dt.Rows(0)("total"), CastType.Int)
            used(1) = GenericDb.CastType(dt.Rows(0)("count"), CastType.Int)
        Else
            used(0) = 0
            used(1) = 0
        End If

        Return used
    End Function

    ''' <summary>
    ''' Uses the same period as the array overload of GetUsedMins but returns days from
    ''' UsageUtility; the two stay in step only while both keep calling GetStartEnd.
    ''' </summary>
    Public Shared Function GetUsedDays(vacation_info As ClassVacationData, user_info As ClassUserData, appdate As DateTime) As Double
        Dim sdate As DateTime
        Dim edate As DateTime
        GetStartEnd(sdate, edate, vacation_info.Rule.Type, appdate, user_info.Smonth, user_info.Emonth)
        Return UsageUtility.GetUsedDays(user_info.Uid, vacation_info.Vacation.VaidListXML, sdate, edate)
    End Function

    ''' <summary>
    ''' Unlike GetUsedMins, the period comes straight from GetRange with the struct's own rule type
    ''' and months, so the rule type itself picks the range instead of being mapped to YearLimit as
    ''' GetStartEnd does. The procedure and the total/count array shape are the same.
    ''' </summary>
    Public Shared Function GetSeasonUsedMins(vacationStruct As range.SeasonCheck.VacationSeasonStruct, appdate As DateTime) As Int32()
        Dim sDate As DateTime
        Dim eDate As DateTime
        GetRange(sDate, eDate, appdate, vacationStruct.RuleType, vacationStruct.Smonth, vacationStruct.Emonth)

        Dim dbc As GenericDb = GenericDb.GetDbInstance()

        dbc.NewCommand("humanly")
        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_2]"
        dbc.ParametersAdd("@__uid", vacationStruct.Uid)
        dbc.ParametersAdd("@__vaid_list", vacationStruct.VaidXml)
        dbc.ParametersAdd("@__sdate", sDate)
        dbc.ParametersAdd("@__edate", eDate)

        Dim dt As DataTable = dbc.GetDataTable("")
        Dim used(1) As Int32
        If dt.Rows.Count > 0 Then
            used(0) = GenericDb.CastType(dt.Rows(0)("total"), CastType.Int)
            used(1) = GenericDb.CastType(dt.Rows(0)("count"), CastType.Int)
        Else
            used(0) = 0
            used(1) = 0
        End If

        Return used
    End Function

    ''' <summary>
    ''' Returns the rest-day rows for a user and year from the WELVALIA database.
    ''' </summary>
    Public Shared Function GetRestDay(uid As Int32, year As Int32) As DataTable
        Dim dbc As GenericDb = GenericDb.GetDbInstance()
        dbc.NewCommand("WELVALIA")

        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_1]"
        dbc.ParametersAdd("@__uid", uid)
        dbc.ParametersAdd("@__year", year)

        Return dbc.GetDataTable("")
    End Function

    ''' <summary>
    ''' Returns the rows for a single note id from humanly.
    ''' </summary>
    Public Shared Function GetHumNote(noteid As Int32) As DataTable
        Dim dbc As GenericDb = GenericDb.GetDbInstance()

        dbc.NewCommand("humanly")
        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_3]"
        dbc.ParametersAdd("@__noteid", noteid)

        Return dbc.GetDataTable("")
    End Function

    ''' <summary>
    ''' Returns the user's rows that the procedure matches against the datetime span; isvac, 1 by
    ''' default, is forwarded unchanged.
    ''' </summary>
    Public Shared Function OverlapVacation(uid As Int32,
                                    from_datetime As DateTime,
                                    to_datetime As DateTime,
                                    Optional isvac As Int32 = 1) As DataTable

        Dim dbc As GenericDb = GenericDb.GetDbInstance()

        dbc.NewCommand("humanly")

        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_1]"
        dbc.ParametersAdd("@__uid", uid)
        dbc.ParametersAdd("@__sdatetime", from_datetime)
        dbc.ParametersAdd("@__edatetime", to_datetime)
        dbc.ParametersAdd("@__isvac", isvac)

        Return dbc.GetDataTable("")

    End Function

    ''' <summary>
    ''' Same parameter set as OverlapVacation, sent to a separate procedure.
    ''' </summary>
    Public Shared Function OverlapNoteVacation(uid As Int32,
                                    from_datetime As DateTime,
                                    to_datetime As DateTime,
                                    Optional isvac As Int32 = 1) As DataTable

        Dim dbc As GenericDb = GenericDb.GetDbInstance()

        dbc.NewCommand("humanly")

        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_7]"
        dbc.ParametersAdd("@__uid", uid)
        dbc.ParametersAdd("@__sdatetime", from_datetime)
        dbc.ParametersAdd("@__edatetime", to_datetime)
        dbc.ParametersAdd("@__isvac", isvac)

        Return dbc.GetDataTable("")

    End Function

    ''' <summary>
    ''' Looks up by note date and note id rather than by user and span.
    ''' </summary>
    Public Shared Function OverlapDatailVacation(notedate As DateTime, noteid As Integer) As DataTable

        Dim dbc As GenericDb = GenericDb.GetDbInstance

        dbc.NewCommand("humanly")
        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_8]"

        dbc.ParametersAdd("@__notedate", notedate)
        dbc.ParametersAdd("@__noteid", noteid)

        Return dbc.GetDataTable("")

    End Function

    ''' <summary>
    ''' Adds the Agent.NoAgentVaid and Agent.NoAgentVaidUid application settings to the overlap
    ''' query, so changing those settings changes what this check returns without a code change.
    ''' </summary>
    Public Shared Function OverlapVacationAgency(uid As Int32,
                        from_datetime As DateTime,
                        to_datetime As DateTime,
                        Optional isvac As Int32 = 1) As DataTable

        Dim dbc As GenericDb = GenericDb.GetDbInstance()

        dbc.NewCommand("humanly")
        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_6]"
        dbc.ParametersAdd("@__uid", uid)
        dbc.ParametersAdd("@__sdatetime", from_datetime)
        dbc.ParametersAdd("@__edatetime", to_datetime)
        dbc.ParametersAdd("@__isvac", isvac)

        dbc.ParametersAdd("@__noAgentVaid", Param.Current.Application("Agent.NoAgentVaid"))
        dbc.ParametersAdd("@__noAgentVaidUid", Param.Current.Application("Agent.NoAgentVaidUid"))

        Return dbc.GetDataTable("")

    End Function


    ''' <summary>
    ''' Overload that filters by a vaidStrs string instead of isvac; the string reaches the
    ''' procedure as given, with no parsing here.
    ''' </summary>
    Public Shared Function OverlapVacation(uid As Int32,
                            from_datetime As DateTime,
                            to_datetime As DateTime, ByVal vaidStrs As String) As DataTable
        Dim dbc As GenericDb = GenericDb.GetDbInstance()

        dbc.NewCommand("humanly")
        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_5]"

        dbc.ParametersAdd("@__uid", uid)
        dbc.ParametersAdd("@__sdatetime", from_datetime)
        dbc.ParametersAdd("@__edatetime", to_datetime)
        dbc.ParametersAdd("@__vaidStrs", vaidStrs)

        ' Logs the parameters as SQL set statements so the call can be replayed by hand; the
        ' datetimes are formatted by string concatenation in the current culture.
        EZFn.DeBugWrite("set @__uid='" & uid.ToString & "'")
        EZFn.DeBugWrite("set @__sdatetime='" & from_datetime & "'")
        EZFn.DeBugWrite("set @__edatetime='" & to_datetime & "'")
        EZFn.DeBugWrite("set @__vaidStrs='" & vaidStrs & "'")

        Return dbc.GetDataTable("")

    End Function

    ''' <summary>
    ''' Returns a key for the period that appdate falls in under the rule type, so dates that share
    ''' a period get equal keys.
    ''' </summary>
    Public Shared Function GetGlobalSeason(appdate As DateTime, rule_type As Dayoff.range.RangeType, Optional smonth As Int32 = 1) As String
        EZFn.DeBugWrite("rule_type=" & rule_type.ToString)
        Select Case rule_type
            Case Dayoff.range.RangeType.YEAR             '依年期間
                Return GetAvdayYear(appdate, smonth).ToString
            Case Dayoff.range.RangeType.MONTH            '依月期間
                Return appdate.ToString("yyyy-MM")
            Case Dayoff.range.RangeType.SEASON           '依季期間
                ' The quarter digit is built into the format string, where a digit is not a format
                ' specifier and is copied as is: a month-5 date in year Y gives "Y-2".
                Return appdate.ToString("yyyy-" + GetSeason(appdate).ToString)
            Case Dayoff.range.RangeType.YearWeek         '依每周
                ' DayOfWeek counts from Sunday as 0, so subtracting it goes back to that week's
                ' Sunday: a Wednesday (3) moves back three days, and a Sunday stays put.
                Dim weekBegin As DateTime = appdate.AddDays(-appdate.DayOfWeek)
                Return (weekBegin.ToString("yyyy-MM-dd"))
            Case Else
                ' Every other rule type shares the single key "0".
                Return "0"
        End Select
    End Function

    ''' <summary>
    ''' Queries the dcard database, not humanly, by user and sign time.
    ''' </summary>
    Public Shared Function OverlapCardlog(uid As Int32, signtime As DateTime) As DataTable
        Dim dbc As GenericDb = GenericDb.GetDbInstance()

        dbc.NewCommand("dcard")
        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.DayoffUtilitySpace.DayoffUtility_3]"

        dbc.ParametersAdd("@__uid", uid)
        dbc.ParametersAdd("@__signtime", signtime)

        Return dbc.GetDataTable("")
    End Function

    ''' <summary>
    ''' True when the procedure's scalar is greater than zero; the comparison is late-bound on the
    ''' returned Object.
    ''' </summary>
    Public Shared Function IsSickUsed(humnt_id As Int32) As Boolean
        Dim dbc As GenericDb = GenericDb.GetDbInstance()
        dbc.NewCommand("humanly")
        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_4]"
        dbc.ParametersAdd("@__humnt_id", humnt_id)

        If dbc.ExecuteScalar() > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same greater-than-zero test through a different procedure, keyed by did.
    ''' </summary>
    Public Shared Function IsSickUsed_did(did As Int32) As Boolean
        Dim dbc As GenericDb = GenericDb.GetDbInstance()
        dbc.NewCommand("humanly")
        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_5]"
        dbc.ParametersAdd("@__humnt_id", did)

        If dbc.ExecuteScalar() > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the scalar the procedure selects for the role name, converted implicitly to Int32.
    ''' </summary>
    Public Shared Function InsertRoleName(roleName As String) As Int32
        Dim dbc As GenericDb = GenericDb.GetDbInstance()

        dbc.NewCommand("WELVALIA")
        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.Utility.ProcessUtility_1]"
        dbc.ParametersAdd("@__roleName", roleName)

        Return dbc.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Returns the procedure's scalar for the dn, converted implicitly to Int32.
    ''' </summary>
    Public Shared Function GetDepidByDn(dn As String) As Int32
        Dim dbc As GenericDb = GenericDb.GetDbInstance()

        dbc.NewCommand("WELVALIA")
        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.Utility.ProcessUtility_2]"

        dbc.ParametersAdd("@__dn", dn)

        Return dbc.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Every rule type reaches GetRange as YearLimit. Only YEAR keeps the user's smonth and emonth;
    ''' MONTH, SEASON, YearWeek and any other type use months 1 to 12, so the counting span for
    ''' those rules is a YearLimit range over the calendar year, not one month, season or week.
    ''' </summary>
    Protected Shared Sub GetStartEnd(ByRef start As DateTime, ByRef edate As DateTime, type As Dayoff.range.RangeType, appDate As DateTime, smonth As Int32, emonth As Int32)
        Select Case type
            Case Dayoff.range.RangeType.YEAR             '依年期間
                GetRange(start, edate, appDate, Dayoff.range.RangeType.YearLimit, smonth, emonth)
            Case Dayoff.range.RangeType.MONTH            '依月期間
                GetRange(start, edate, appDate, Dayoff.range.RangeType.YearLimit, 1, 12)
            Case Dayoff.range.RangeType.SEASON           '依季期間
                GetRange(start, edate, appDate, Dayoff.range.RangeType.YearLimit, 1, 12)
            Case Dayoff.range.RangeType.YearWeek         '依每周
                GetRange(start, edate, appDate, Dayoff.range.RangeType.YearLimit, 1, 12)
            Case Else
                GetRange(start, edate, appDate, Dayoff.range.RangeType.YearLimit, 1, 12)
        End Select
    End Sub

    ''' <summary>
    ''' Totals usage for the listed leave ids with no date range, passing from unchanged; it returns
    ''' the same total/count array as GetUsedMins.
    ''' </summary>
    Public Shared Function GetReservUsedMins(vacation_info As ClassVacationData, uid As Int32, from As Int32) As Int32()

        Dim dbc As GenericDb = GenericDb.GetDbInstance()
        dbc.NewCommand("humanly")
        dbc.CommandType = CommandType.StoredProcedure
        dbc.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_11]"

        dbc.ParametersAdd("@__uid", uid)
        dbc.ParametersAddNtext("@__vaid_list", vacation_info.Vacation.VaidListXML)
        dbc.ParametersAdd("@__from", from)

        Dim dt As DataTable = dbc.GetDataTable("")
        Dim used(1) As Int32
        If dt.Rows.Count > 0 Then
            used(0) = GenericDb.CastType(dt.Rows(0)("total"), CastType.Int)
            used(1) = GenericDb.CastType(dt.Rows(0)("count"), CastType.Int)
        Else
            used(0) = 0
            used(1) = 0
        End If

        Return used

    End Function

End Class
End Namespace
