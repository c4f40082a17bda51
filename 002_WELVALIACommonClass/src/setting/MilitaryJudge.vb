' Works out a person's annual leave days for a given year from months of service, and keeps a
' readable trail of each figure. A caller gets a per-thread instance with GetInstance, calls
' Initialize, then SetPeople, SetRestRules and SetYear, and then RestdaysTemplateMethod. That
' method sums base service months, military months, the reduce time and a database-derived range
' into rest_months, passes Check, and then maps whole years onto the rule table in CalRestdays.
' The derived classes change the military months, the reference date (PtrDate) or how days are
' given for less than one year. Results are read back through RestDays, RestMonthsInfo and Info.
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Db
Imports System.Data
Imports WELVALIA.CommonClass.Utility
Imports System.Text
Imports WELVALIA.CommonClassLocale

Namespace setting
    Public MustInherit Class MilitaryJudge
        ''' <summary>
        ''' ThreadStatic gives each thread its own table, and the field starts as Nothing on every
        ''' new thread, which is why GetInstance creates it lazily.
        ''' </summary>
        <ThreadStatic()> Private Shared ht As Hashtable
        ''' <summary>
        ''' Returns one instance per index for each thread, cached in a Hashtable. The class is found by the
        ''' name "MilitaryJudge_" &amp; index in this namespace. Because instances are reused across
        ''' calls, Initialize must run before each new person or year.
        ''' </summary>
        Public Shared Function GetInstance(ByVal index As Integer) As MilitaryJudge
            If ht Is Nothing Then
                ht = New Hashtable
            End If
            ' An index seen for the first time is resolved by reflection only once per thread;
            ' later calls return the cached object.
            If Not ht.ContainsKey(index) Then '不存在此項目
                Dim namespace_str As String = "WELVALIA.CommonClass.setting."
                Dim ClassName As String = namespace_str & "MilitaryJudge_" & index.ToString()
                Dim tp As Type
                Try
                    ' Passing True makes GetType throw when no class has that name, which sends
                    ' control to the fallback below.
                    tp = Type.GetType(ClassName, True)
                Catch ex As Exception
                    ' Any index with no matching class falls back to MilitaryJudge_1, and that
                    ' instance is cached under the requested index.
                    tp = Type.GetType(namespace_str & "MilitaryJudge_1", True)
                End Try
                ht.Add(index, Activator.CreateInstance(tp))
            End If
            Return ht(index)
        End Function
        Private m_RestMonthsInfo As System.Text.StringBuilder
        ''' <summary>
        ''' Each appended explanation line ends with an HTML line break, so RestMonthsInfo is meant
        ''' to be shown as HTML.
        ''' </summary>
        Private m_Delimiter As String = "<br />"
        Protected p_Year As Integer
        Private m_Info As New StringBuilder
        Protected m_RestRules As setting.SpecificHumRules
        Protected people As setting.PeopleLdapClass
        ''' <summary>
        ''' Total months of leave seniority; RestdaysTemplateMethod builds it and CalRestdays turns
        ''' it into days.
        ''' </summary>
        Protected rest_months As Integer
        Protected rest_days As Double
        ''' <summary>
        ''' 1 while the inputs are usable; Check sets it to 0 and only Initialize sets it back to 1.
        ''' </summary>
        Private m_Active As Integer
        Protected Sub Write(ByVal str As String)
            If CommonClass.Param.Current.IsDebug Then
                CommonClass.Utility.EZFn.Write(str)
            End If
        End Sub
        ''' <summary>
        ''' Each subclass supplies the months of military service to add to seniority.
        ''' </summary>
        Protected MustOverride Function GetMilitaryValue() As Integer
        ''' <summary>
        ''' Without an interruption, service counts from the first public-employment date to
        ''' PtrDate. With one, it counts from the registration date, and the months of each recorded
        ''' interruption span are added. Each span gets its own numbered explanation line.
        ''' </summary>
        Protected Overridable Function InitialRestMonths() As Integer
            Dim t As Integer = 0
            If Not people.HaveInterrupt Then
                t = t + InitialempMonth
                ' Years are Floor(t / 12) and months are t Mod 12; for example, t = 30 shows as 2
                ' years 6 months.
                Me.AppendRestMonthsInfo(WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("BeginningPublicPositionDay") & " ~ " & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("SettleAccount") & " = " & Math.Floor(t / 12) & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("Year") & (t Mod 12) & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("Month") & " = " & HumanlyUtility.DbAutoDate(people.Initialempdate) & " ~ " & HumanlyUtility.DbAutoDate(PtrDate))
            Else
                Dim infos As New setting.InterruptConfigs(people.Uid)
                t = t + ArrTimeMonth
                Me.AppendRestMonthsInfo(WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("RegisterDay") & " ~ " & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("SettleAccount") & " = " & Math.Floor(t / 12) & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("Year") & (t Mod 12) & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("Month") & " = " & HumanlyUtility.DbAutoDate(people.Arrdate) & " ~ " & HumanlyUtility.DbAutoDate(PtrDate))
                ' Each span's months are counted by CountMonths from Sdate to Edate and added to
                ' t, the same figure that goes in the line.
                For i As Integer = 0 To infos.Count - 1
                    Me.AppendRestMonthsInfo(WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("YearsOfService") & i + 1 & " = " & DateCalculate.CountMonths(infos.Item(i).Sdate, infos.Item(i).Edate) & " = " & HumanlyUtility.DbAutoDate(infos.Item(i).Sdate) & " ~ " & HumanlyUtility.DbAutoDate(infos.Item(i).Edate))
                    '年資 = 年資月份 = sdate ~ edate
                    t = t + DateCalculate.CountMonths(infos.Item(i).Sdate, infos.Item(i).Edate)
                Next
            End If
            Return t
        End Function
        Public Sub New()
            Me.m_RestMonthsInfo = New System.Text.StringBuilder
        End Sub
        ''' <summary>
        ''' Cut-off date for counting service: the day before the first of Smonth in AvdayYear. For
        ''' example, Smonth 8 gives the last day of July, and Smonth 1 gives the last day of the
        ''' previous year. Smonth must be 1 to 12, or the Date constructor throws.
        ''' </summary>
        Protected Overridable ReadOnly Property PtrDate() As Date
            Get
                Dim tt As New Date(Me.AvdayYear, people.Smonth, 1)
                Return tt.AddDays(-1)
            End Get
        End Property
        ''' <summary>
        ''' The first day of AvdayYear; ReduceRange uses it to clip spans that began before the
        ''' year.
        ''' </summary>
        Protected Overridable ReadOnly Property PtrDate2() As Date
            Get
                Dim tt As New Date(Me.AvdayYear, 1, 1)
                Return tt
            End Get
        End Property
        ''' <summary>
        ''' Must run before each new person or year because instances are reused. It also clears
        ''' people, so SetPeople has to follow before anything reads it.
        ''' </summary>
        Public Sub Initialize()
            people = Nothing
            m_RestRules = Nothing
            rest_months = 0
            rest_days = 0
            m_Info.Length = 0
            m_RestMonthsInfo.Length = 0
            m_Active = 1

        End Sub
        Public Sub SetRestRules(ByVal rule As setting.SpecificHumRules)
            Me.m_RestRules = rule
        End Sub
        Public Sub SetPeople(ByVal people As setting.PeopleLdapClass)
            Me.people = people
        End Sub

        Public Sub SetYear(ByVal year As Integer)
            Me.p_Year = year
        End Sub
        Public ReadOnly Property AvdayYear() As Integer
            Get
                Return p_Year
            End Get
        End Property

        Public ReadOnly Property RestMonths() As Integer
            Get
                Return Me.rest_months
            End Get
        End Property
        ''' <summary>
        ''' A date of 1900-01-01 marks an unset date and yields 0 months instead of a count from
        ''' that year.
        ''' </summary>
        Public ReadOnly Property ArrTimeMonth() As Integer
            Get
                If people.Arrdate = New Date(1900, 1, 1) Then
                    Return 0
                End If

                Return DateCalculate.CountMonths(people.Arrdate, Me.PtrDate)
            End Get
        End Property
        Public ReadOnly Property InitialempMonth() As Integer
            Get
                If people.Initialempdate = New Date(1900, 1, 1) Then
                    Return 0
                End If
                Return DateCalculate.CountMonths(people.Initialempdate, Me.PtrDate)
            End Get
        End Property
        ''' <summary>
        ''' Months from the return date to PtrDate, or 0 when no return date is set.
        ''' </summary>
        Public Overridable ReadOnly Property InterruptBackTimeMonth() As Integer
            Get
                If people.InterruptBack = New Date(1900, 1, 1) Then
                    Return 0
                ElseIf people.InterruptBack = Me.PtrDate Then
                    Return DateCalculate.CountMonths(people.InterruptBack.AddDays(-1), Me.PtrDate)
                Else
                    Return DateCalculate.CountMonths(people.InterruptBack, Me.PtrDate)
                End If
            End Get
        End Property
        Public ReadOnly Property IsHaveInterruptBackTime() As Boolean
            Get
                If people.InterruptBack <> New Date(1900, 1, 1) Then
                    Return True
                End If
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Sums months from the rows of the MilitaryJudge_1 procedure. A span that ends in the year
        ''' counts in full, and one that runs past the year is counted only up to PtrDate. Any other
        ''' row sets the running total back to 0, so only rows after the last such row add to the
        ''' result.
        ''' </summary>
        Public Function LeaveWithoutPayMonth(ByVal year As Integer) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.setting.MilitaryJudge_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__year", year)
            db.ParametersAdd("@__uid", people.Uid)
            Dim dt As DataTable = db.GetDataTable("")
            Dim iRange As Integer = 0
            For Each row As DataRow In dt.Rows
                If year >= CDate(row("eipit_sdate")).Year And year = CDate(row("eipit_edate")).Year Then
                    iRange = iRange + DateCalculate.CountMonthsReduce(CDate(row("eipit_sdate")), CDate(row("eipit_edate")))
                ElseIf year >= CDate(row("eipit_sdate")).Year And CDate(row("eipit_edate")).Year > year Then
                    iRange = iRange + DateCalculate.CountMonthsReduce(CDate(row("eipit_sdate")), Me.PtrDate)
                Else
                    iRange = 0
                End If
            Next
            Return iRange
        End Function
        ''' <summary>
        ''' Sums months over the rows the MilitaryJudge_2 procedure returns for AvdayYear.
        ''' RestdaysTemplateMethod adds the result to rest_months and also shows it against the
        ''' reduce time.
        ''' </summary>
        Public Function ReduceRange() As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.setting.MilitaryJudge_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__year", Me.AvdayYear)
            db.ParametersAdd("@__uid", people.Uid)
            Dim dt As DataTable = db.GetDataTable("")
            Dim iRange As Integer = 0
            For Each row As DataRow In dt.Rows
                ' A span that starts before 1 January of the year and ends after it is clipped, so
                ' only its part within the year is counted.
                Dim bSdateArrive As Boolean = (row("eipit_edate") > Me.PtrDate2) And (row("eipit_sdate") < Me.PtrDate2)
                If bSdateArrive Then
                    iRange = iRange + DateCalculate.CountMonthsReduce(Me.PtrDate2, row("eipit_edate"))
                Else
                    iRange = iRange + DateCalculate.CountMonthsReduce(row("eipit_sdate"), row("eipit_edate"))
                End If
            Next
            Return iRange
        End Function
        ''' <summary>
        ''' Returns the raw rows of the MilitaryJudge_1 procedure for the caller to read; exceptions
        ''' are rethrown unchanged.
        ''' </summary>
        Public Function ReduceRange(ByVal year As Integer) As DataTable
            Try
                Dim db As GenericDb = GenericDb.GetDbInstance
                db.NewCommand("WELVALIA")
                db.CommandText = "[WELVALIA.CommonClass.setting.MilitaryJudge_1]"
                db.CommandType = CommandType.StoredProcedure
                db.ParametersAdd("@__year", year)
                db.ParametersAdd("@__uid", people.Uid)
                Dim dt As DataTable = db.GetDataTable("")
                Return dt
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Works through the same rows as ReduceRange(year). Spans that end in the year add to
        ''' iRangeMonth, counted from 1 January when they began earlier. A span that starts in the
        ''' year and ends later sets iRange to the months from 1 January to its start. The result is
        ''' iRange minus iRangeMonth.
        ''' </summary>
        Public Function CheckStime(ByVal year As Integer) As Integer
            Try
                Dim db As GenericDb = GenericDb.GetDbInstance
                db.NewCommand("WELVALIA")
                db.CommandText = "[WELVALIA.CommonClass.setting.MilitaryJudge_1]"
                db.CommandType = CommandType.StoredProcedure
                db.ParametersAdd("@__year", year)
                db.ParametersAdd("@__uid", people.Uid)
                Dim dt As DataTable = db.GetDataTable("")
                Dim iRange As Integer = 0
                Dim iRangeMonth As Integer = 0
                For Each row As DataRow In dt.Rows
                    If CDate(row("eipit_sdate")).Year = year And CDate(row("eipit_edate")).Year = year Then
                        iRangeMonth = iRangeMonth + DateCalculate.CountMonthsReduce(CDate(row("eipit_sdate")), CDate(row("eipit_edate")))
                    ElseIf CDate(row("eipit_sdate")).Year <> year And CDate(row("eipit_edate")).Year = year Then
                        iRangeMonth = iRangeMonth + DateCalculate.CountMonthsReduce(New System.DateTime(year, 1, 1), CDate(row("eipit_edate")))
                    ElseIf CDate(row("eipit_sdate")).Year = year And CDate(row("eipit_edate")).Year <> year Then
                        iRange = DateCalculate.CountMonths(New System.DateTime(year, 1, 1), CDate(row("eipit_sdate")))
                    Else

                    End If
                Next
                iRange = iRange - iRangeMonth
                Return iRange
            Catch ex As Exception
                Throw
            End Try
        End Function
        Public ReadOnly Property RestDays() As Double
            Get
                Return Me.rest_days
            End Get
        End Property

        ''' <summary>
        ''' Months subtracted from seniority; the base uses the person's ReduceTime as stored.
        ''' </summary>
        Protected Overridable Function GetReduceTimeValue() As Integer
            Return people.ReduceTime
        End Function

        ''' <summary>
        ''' Fixed order: base months, plus military months, minus reduce time, plus ReduceRange,
        ''' then the explanation lines, then Check, and only then CalRestdays. When Check fails,
        ''' rest_days keeps the 0 set by Initialize.
        ''' </summary>
        Public Overridable Sub RestdaysTemplateMethod()
            rest_months = InitialRestMonths()
            rest_months = rest_months + GetMilitaryValue()
            rest_months = rest_months - GetReduceTimeValue()
            rest_months = rest_months + ReduceRange()

            ' GetMilitaryValue and ReduceRange are called again for the display lines, so
            ' ReduceRange runs its stored procedure again each time.
            Me.AppendRestMonthsInfo(WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("CombineYearsOfService") & ": " & Math.Floor(GetMilitaryValue() / 12) & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("Year") & (GetMilitaryValue() Mod 12) & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("Month"))

            ' The reduce time shown is the net of GetReduceTimeValue minus ReduceRange, which
            ' matches how the two affect rest_months above.
            Me.AppendRestMonthsInfo(WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("ReduceTime") & ": " & Math.Floor((GetReduceTimeValue() - Me.ReduceRange()) / 12) & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("Year") & ((GetReduceTimeValue() - Me.ReduceRange()) Mod 12) & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("Month") & "(" & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("InterruptBack") & ": " & HumanlyUtility.DbAutoDate(people.InterruptBack) & ")")
            ' Adds a notice line when Worktime is under 12 months; the calculation itself is not
            ' changed here.
            If people.Worktime < 12 Then
                Me.AppendRestMonthsInfo(WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("WorkYearsOfServiceNotYet2"))
            End If
            Me.AppendRestMonthsInfo(WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("TotalAnnualLeaveYearsOfService") & ": " & Math.Floor(rest_months / 12) & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("Year") & (rest_months Mod 12) & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("Month"))
            If Me.RestMonths < 12 Then
                Me.AppendRestMonthsInfo("休假年資未滿一年")
            End If
            Write("class:" & Me.GetType().FullName)
            ' The explanation lines are built even when Check fails, so RestMonthsInfo is filled
            ' either way.
            If Me.Check() = False Then
                Return
            End If
            Me.rest_days = Me.CalRestdays()

        End Sub
        ''' <summary>
        ''' Gives 0 days when no rule table is set. From one whole year up, the rule with the
        ''' largest Type not above the years gives the days. Below one year, days are given in
        ''' proportion to the first rule.
        ''' </summary>
        Protected Overridable Function CalRestdays() As Double
            If m_RestRules Is Nothing Then
                Return 0
            End If
            ' Math.Floor returns a Double that is stored in an Integer; for example, 30 months
            ' gives 2 years.
            Dim rest_years As Integer = Math.Floor(rest_months / 12)
            Dim rdays As Double
            If rest_years > 0 Then
                ' Scanning from the last rule down assumes rules are in ascending Type order. If
                ' the years are below every Type, rdays stays 0.
                For j As Integer = m_RestRules.Count - 1 To 0 Step -1
                    If rest_years >= m_RestRules(j).Type Then
                        rdays = m_RestRules(j).Days
                        Exit For
                    End If
                Next
            Else
                If Me.rest_months > 0 Then
                    ' For example, 6 months with a first rule of Type 1 and 7 days gives 6 / 12 *
                    ' 7 = 3.5 before rounding.
                    rdays = CDbl(rest_months) / CDbl(m_RestRules(0).Type * 12) * m_RestRules(0).Days
                    Write("未滿一年按比例給假")
                    Write("rdays(Double)=" & rdays)
                    ' The proportional value is passed through the RoundPolicy rounding; zero or
                    ' negative months skip this branch and give 0.
                    rdays = CommonClass.humanly.RoundPolicy.Round.GetRoundValue(rdays)
                Else

                End If
            End If
            Return rdays
        End Function
        Public ReadOnly Property Active() As Integer
            Get
                Return m_Active
            End Get
        End Property
        ''' <summary>
        ''' Appends one ";"-ended message for each missing input, either the rule table or the first
        ''' public-employment date. It returns False if either is missing, and both messages can
        ''' build up in Info.
        ''' </summary>
        Public Function Check() As Boolean
            If m_RestRules Is Nothing Then
                m_Info.Append(WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("HaveNotEstablishAnnualLeaveRule") & ";")
                m_Active = 0
            End If

            If Not people.HaveInitialempdate Then
                m_Info.Append(WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("HaveNotEstablishPublicPositionDay") & ";")
                m_Active = 0
            End If

            ' m_Active is checked rather than the two tests, so a 0 from earlier in the same cycle
            ' also fails here.
            If m_Active = 0 Then
                Return False
            End If
            Return True
        End Function
        Public ReadOnly Property Info() As String
            Get
                Return m_Info.ToString
            End Get
        End Property
        Public ReadOnly Property RestMonthsInfo() As String
            Get
                Return Me.m_RestMonthsInfo.ToString
            End Get
        End Property
        ''' <summary>
        ''' Every explanation line goes through here, which keeps the delimiter consistent.
        ''' </summary>
        Protected Sub AppendRestMonthsInfo(ByVal str As String)
            Me.m_RestMonthsInfo.Append(str & m_Delimiter)
        End Sub
        ''' <summary>
        ''' Shows Worktime as years and months, with the period from the registration date to
        ''' today's date.
        ''' </summary>
        Public Overridable ReadOnly Property WorktimeInfo() As String
            Get
                Return Math.Floor(people.Worktime / 12) & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("Year") & (people.Worktime Mod 12) & WELVALIA.CommonClassLocale.LocaleManager.GetMidResource("setting").GetString("Month") & " = " & HumanlyUtility.DbAutoDate(people.Arrdate) & " ~ " & HumanlyUtility.DbAutoDate(System.DateTime.Now.Date)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Adds the person's Militarytime in full and counts service up to today instead of the day
    ''' before Smonth.
    ''' </summary>
    Public Class MilitaryJudge_1
        Inherits MilitaryJudge
        Protected Overrides Function GetMilitaryValue() As Integer
            Return people.Militarytime
        End Function
        ''' <summary>
        ''' With Today as the cut-off, the base months depend on the current date rather than on
        ''' AvdayYear; PtrDate2 is still 1 January of AvdayYear.
        ''' </summary>
        Protected Overrides ReadOnly Property PtrDate() As Date
            Get
                Return Date.Today
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Counts military months only once Worktime reaches 12 months, and gives no days for seniority
    ''' under one year.
    ''' </summary>
    Public Class MilitaryJudge_10
        Inherits MilitaryJudge
        Private m_IsAppend As Boolean = False
        Protected Overrides Function GetMilitaryValue() As Integer
            If people.Worktime < 12 Then
                Return 0
            End If
            Return people.Militarytime
        End Function
        ''' <summary>
        ''' Matches the base rule lookup for one year or more; below one year the proportional value
        ''' is worked out and logged for debugging only.
        ''' </summary>
        Protected Overrides Function CalRestdays() As Double
            Dim rdays As Double
            If m_RestRules Is Nothing Then
                Return 0
            End If
            Dim rest_years As Integer = Math.Floor(rest_months / 12)
            If rest_years > 0 Then
                For j As Integer = m_RestRules.Count - 1 To 0 Step -1
                    If rest_years >= m_RestRules(j).Type Then
                        rdays = m_RestRules(j).Days
                        Exit For
                    End If
                Next
            Else
                If Me.rest_months > 0 Then
                    rdays = CDbl(rest_months) / CDbl(m_RestRules(0).Type * 12) * m_RestRules(0).Days
                    Write("年資未滿一年,不給假")
                    Write("rdays(Double)=" & rdays)
                    ' Seniority under one whole year always ends with 0 days here.
                    rdays = 0
                Else

                End If
            End If
            Return rdays
        End Function
    End Class

    ''' <summary>
    ''' Builds on MilitaryJudge_8, and gives days only when IsRatio is False.
    ''' </summary>
    Public Class MilitaryJudge_11
        Inherits MilitaryJudge_8
        Protected Overrides Function CalRestdays() As Double
            If m_RestRules Is Nothing Then
                Return 0
            End If
            Dim year As Integer = Math.Floor(rest_months / 12)
            EZFn.DeBugWrite("總休假年資=" & year)
            EZFn.DeBugWrite("IsRatio=" & IsRatio())
            ' When no rule matches the whole years, the proportional result is used, and it is
            ' also used when the matched rule gives 0 days.
            If IsRatio() = False Then
                Dim result As Double = 0
                For j As Integer = m_RestRules.Count - 1 To 0 Step -1
                    If year >= m_RestRules(j).Type Then
                        result = m_RestRules(j).Days
                        Exit For
                    End If
                Next
                If result = 0 Then
                    ' For example, 18 months with a first rule of 7 days gives 1.5 * 7 = 10.5,
                    ' which then goes through RoundToCeil with step 0.5.
                    result = (Me.rest_months / 12) * m_RestRules(0).Days
                    result = CommonClass.humanly.RoundPolicy.RoundToCeil(result, 0.5)
                End If
                Return result
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Takes the smallest of two month counts: months since the registration date, and, when
        ''' set, months since the return date. It stores that in MinWorkMonthValue and returns True
        ''' when MinWorkYear is below 1.
        ''' </summary>
        Protected Overrides Function IsRatio() As Boolean
            ' DateDiff in months counts month boundaries crossed up to Now and ignores the day of
            ' the month.
            Dim min As Integer = DateDiff(DateInterval.Month, people.Arrdate, Now)
            Dim arr As New ArrayList
            arr.Add(min)
            If IsHaveInterruptBackTime Then
                arr.Add(InterruptBackTimeMonth)
            End If
            ' Sorting ascending puts the smaller count first; for example, 30 and 8 give 8.
            arr.Sort()
            MinWorkMonthValue = arr(0)
            If MinWorkYear < 1 Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Works the months out with DateDiff to Now instead of using Worktime, and uses fixed year
        ''' and month text instead of the locale resources.
        ''' </summary>
        Public Overrides ReadOnly Property WorktimeInfo() As String
            Get
                Dim min As Integer = DateDiff(DateInterval.Month, people.Arrdate, Now)
                Return Math.Floor(min / 12) & "年" & (min Mod 12) & "月 = " & HumanlyUtility.DbAutoDate(people.Arrdate) & " ~ " & HumanlyUtility.DbAutoDate(System.DateTime.Now.Date)
            End Get
        End Property
        Public Overrides ReadOnly Property InterruptBackTimeMonth() As Integer
            Get
                If people.InterruptBack = New Date(1900, 1, 1) Then
                    Return 0
                Else
                    ' Counts up to Now instead of PtrDate, and does not shift the start back one
                    ' day.
                    Return DateCalculate.CountMonths(people.InterruptBack, Now)
                End If
            End Get
        End Property
    End Class
End Namespace
