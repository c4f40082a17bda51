' Annual leave calculators that share one flow from the MilitaryJudge base. Each class overrides
' GetMilitaryValue for combined service months, InitialRestMonths for counted service, or
' CalRestdays to turn service into leave days. Where RestdaysTemplateMethod is overridden, it
' stores months in rest_months, adds combined months, calls Check, and only then sets rest_days
' from CalRestdays. Most CalRestdays versions find their tier in m_RestRules by scanning from the
' last rule down and taking the first whose Type is at or below the year count, so the rules must
' be in ascending Type order. Shared state is people, rest_months, rest_days, m_RestRules, the
' PtrDate values and the AppendRestMonthsInfo log.
Imports WELVALIA.CommonClassLocale
Imports WELVALIA.CommonClass.humanly

Namespace setting
    '依實歲年數
    Public Class MilitaryJudge_12
        Inherits MilitaryJudge_4

        ''' <summary>
        ''' Blends the leave tier for the current year count with the tier one year later, weighted
        ''' by the months already served in the current service year, then rounds up to half days.
        ''' </summary>
        Protected Overrides Function CalRestdays() As Double
            If m_RestRules Is Nothing Then Return 0
            ' Months from Arrdate up to the day before PtrDate2, with combined months added and
            ' reduced months subtracted; the next line floors this to whole years.
            Dim thisAvdayYear As Integer = DateCalculate.CountMonths(people.Arrdate, PtrDate2.AddDays(-1)) + GetMilitaryValue() - GetReduceTimeValue()
            thisAvdayYear = Math.Floor(thisAvdayYear / 12)
            ' The same span one year further on, giving the year count the person will reach at
            ' the next point.
            Dim nextMonthAvdayYear As Integer = DateCalculate.CountMonths(people.Arrdate, PtrDate2.AddYears(1).AddDays(-1)) + GetMilitaryValue() - GetReduceTimeValue()
            nextMonthAvdayYear = Math.Floor(nextMonthAvdayYear / 12)
            Dim rdays As Double = 0
            Dim nextMonthRestDays As Integer = 0
            ' diffMonth counts raw months without the combined or reduced months, so only actual
            ' elapsed months set the weight.
            Dim diffMonth As Integer = DateCalculate.CountMonths(people.Arrdate, PtrDate2.AddDays(-1))
            ' Counts of 12 and above are reduced, so exactly 12 becomes 0, as 24 does, and 27
            ' becomes 3.
            If diffMonth >= 12 Then diffMonth = diffMonth Mod 12
            Dim nextMonthRestMonths As Integer = 0
            Dim n As Integer = 0
            ' If no rule's Type is reached, the tier stays 0.
            For n = m_RestRules.Count - 1 To 0 Step -1
                If nextMonthAvdayYear >= m_RestRules(n).Type Then
                    nextMonthRestMonths = m_RestRules(n).Days
                    Exit For
                End If
            Next

            ' Despite its name, nextMonthRestDays receives the tier for the current year count,
            ' and nextMonthRestMonths holds the tier for the following year.
            Dim m As Integer = 0
            For m = m_RestRules.Count - 1 To 0 Step -1
                If thisAvdayYear >= m_RestRules(m).Type Then
                    nextMonthRestDays = m_RestRules(m).Days
                    Exit For
                End If
            Next
            ' With rules (Type 1, 7 days) and (Type 2, 10 days), 17 months now and 29 a year on,
            ' the tiers are 7 and 10 and diffMonth is 5, so the result is 7 + 3 * 5 / 12 = 8.25.
            rdays = nextMonthRestDays + (nextMonthRestMonths - nextMonthRestDays) * diffMonth / 12
            ' Rounds up to a multiple of 0.5: 8.25 becomes 8.5, and 8.5 stays 8.5.
            rdays = Math.Ceiling(rdays / 0.5) * 0.5

            Return rdays
        End Function

        ''' <summary>
        ''' Returns raw months from Arrdate to the day before PtrDate2. The logged end date, 31
        ''' December of the year before PtrDate2, is only a label and does not enter the count.
        ''' </summary>
        Protected Overrides Function InitialRestMonths() As Integer
            Dim months As Integer = 0
            Dim m As Integer = DateCalculate.CountMonths(people.Arrdate, PtrDate2.AddDays(-1))
            months += m
            AppendRestMonthsInfo("到職日 ~ 結算點 = " & Math.Floor(m / 12).ToString & "年" & (m Mod 12).ToString & "月 = " & HumanlyUtility.DbAutoDate(people.Arrdate) & " ~ " & HumanlyUtility.DbAutoDate(New DateTime(PtrDate2.AddYears(-1).Year, 12, 31)))
            Return months
        End Function

        ''' <summary>
        ''' The order matters. Combined months are added and reduced months subtracted before the
        ''' clamp, the log shows the final total, and rest_days is written only after Check passes.
        ''' </summary>
        Public Overrides Sub RestdaysTemplateMethod()
            rest_months = InitialRestMonths()
            rest_months += GetMilitaryValue()
            rest_months -= GetReduceTimeValue()
            ' For example, 5 served months, no combined months and 8 reduced months give -3, which
            ' is clamped to 0.
            If rest_months < 0 Then rest_months = 0

            AppendRestMonthsInfo(LocaleManager.GetMidResource("setting").GetString("CombineYearsOfService") & ": " & Math.Floor(GetMilitaryValue() / 12) & LocaleManager.GetMidResource("setting").GetString("Year") & GetMilitaryValue() Mod 12 & LocaleManager.GetMidResource("setting").GetString("Month"))
            AppendRestMonthsInfo(LocaleManager.GetMidResource("setting").GetString("ReduceTime") & ": " & Math.Floor(GetReduceTimeValue() / 12) & LocaleManager.GetMidResource("setting").GetString("Year") & GetReduceTimeValue() Mod 12 & LocaleManager.GetMidResource("setting").GetString("Month"))
            AppendRestMonthsInfo(LocaleManager.GetMidResource("setting").GetString("TotalAnnualLeaveYearsOfService") & ": " & Math.Floor(rest_months / 12) & LocaleManager.GetMidResource("setting").GetString("Year") & rest_months Mod 12 & LocaleManager.GetMidResource("setting").GetString("Month"))
            Write("class:" & Me.GetType().FullName)
            ' When Check fails, rest_days keeps whatever value it already had.
            If Not Check() Then Return
            rest_days = CalRestdays()
        End Sub

    End Class

    '依實歲年數 (參照MilitaryJudge_8)
    '公式 ==> int(年資) ==> 2年7月 = 2年
    '假期計給 以1年為單位 作比對
    '若工作未滿1年  不給假
    Public Class MilitaryJudge_13
        Inherits MilitaryJudge

        Private m_IsAppend As Boolean

        Public Sub New()
            m_IsAppend = False
        End Sub

        ''' <summary>
        ''' Combined months count only once the people(AvdayYear) month count reaches 12.
        ''' </summary>
        Protected Overrides Function GetMilitaryValue() As Integer
            Return If(people(AvdayYear) < 12, 0, people.Militarytime)
        End Function

        ''' <summary>
        ''' Under one year of own service the result is 0. Otherwise it uses the year count with
        ''' combined months added: above 10 years it gives 15 days plus one per extra year, capped
        ''' at 30, and at 10 or below it takes the tier from m_RestRules.
        ''' </summary>
        Protected Overrides Function CalRestdays() As Double
            If m_RestRules Is Nothing Then Return 0
            Dim RDays As Double
            ' The one-year threshold uses only the person's own months, so combined months cannot
            ' lift someone below it.
            Dim workYears As Integer = Math.Floor(people(AvdayYear) / 12)
            If workYears > 0 Then
                workYears = Math.Floor((people(AvdayYear) + GetMilitaryValue()) / 12)
                If workYears > 10 Then
                    ' v is an Object, so v + 1 is late-bound addition. With 13 years the loop runs
                    ' 3 times, giving 18; with 26 years it gives 31, which the cap turns into 30.
                    Dim v As Object = 15
                    For n As Integer = workYears - 10 To 1 Step -1
                        v = v + 1
                    Next
                    If v > 30 Then
                        RDays = 30
                    Else
                        RDays = v
                    End If
                Else
                    ' With no matching rule, RDays keeps its default of 0.
                    For m As Integer = m_RestRules.Count - 1 To 0 Step -1
                        If workYears >= m_RestRules(m).Type Then
                            RDays = m_RestRules(m).Days
                            Exit For
                        End If
                    Next
                End If
            Else
                RDays = 0
            End If
            Return RDays
        End Function

        ''' <summary>
        ''' Builds three lines joined by "&lt;br /&gt;": own service from Initialempdate to today,
        ''' combined months, and the total. For example, 30 own months plus 14 combined months gives
        ''' 44, shown as 3 years 8 months.
        ''' </summary>
        Public Overrides ReadOnly Property WorktimeInfo() As String
            Get
                Dim sb As New Text.StringBuilder
                Dim d As String = "<br />"
                Dim totalYears As Integer = Math.Floor((people(AvdayYear) + GetMilitaryValue()) / 12)
                Dim totalMonths As Integer = (people(AvdayYear) + GetMilitaryValue()) Mod 12
                sb.Append("起算日 ~ 本日 = " & Math.Floor(people(AvdayYear) / 12).ToString & "年" & (people(AvdayYear) Mod 12).ToString & "月 = " & HumanlyUtility.DbAutoDate(people.Initialempdate) & " ~ " & HumanlyUtility.DbAutoDate(DateTime.Now.Date))
                sb.Append(d)
                sb.Append("併計年資 = " & Math.Floor(GetMilitaryValue() / 12).ToString & "年" & (GetMilitaryValue() Mod 12).ToString & "月")
                sb.Append(d)
                sb.Append("總工作年資 = " & totalYears & LocaleManager.GetMidResource("setting").GetString("Year") & totalMonths & LocaleManager.GetMidResource("setting").GetString("Month"))
                Return sb.ToString
            End Get
        End Property
    End Class


    '依實歲年數 (參照MilitaryJudge_8)
    '公式 ==> int(年資) ==> 2年7月 = 2年
    '假期計給 以1年為單位 作比對
    '若工作未滿1年  不給假
    Public Class MilitaryJudge_14
        Inherits MilitaryJudge

        Private m_IsAppend As Boolean

        Public Sub New()
            m_IsAppend = False
        End Sub

        Protected Overrides Function GetMilitaryValue() As Integer
            Return If(people(AvdayYear) < 12, 0, people.Militarytime)
        End Function

        Protected Overrides Function CalRestdays() As Double
            If m_RestRules Is Nothing Then Return 0
            Dim RDays As Double
            ' As in MilitaryJudge_13, the one-year threshold ignores combined months. Above one
            ' year the calculation is the same.
            Dim workYears As Integer = Math.Floor(people(AvdayYear) / 12)
            If workYears > 0 Then
                workYears = Math.Floor((people(AvdayYear) + GetMilitaryValue()) / 12)
                If workYears > 10 Then
                    Dim v As Object = 15
                    For n As Integer = workYears - 10 To 1 Step -1
                        v = v + 1
                    Next
                    If v > 30 Then
                        RDays = 30
                    Else
                        RDays = v
                    End If
                Else
                    For m As Integer = m_RestRules.Count - 1 To 0 Step -1
                        If workYears >= m_RestRules(m).Type Then
                            RDays = m_RestRules(m).Days
                            Exit For
                        End If
                    Next
                End If
            Else
                ' Under one year a proportional value is computed and written to the log only, and
                ' the result stays 0. With rest_months 6 and a first rule of Type 1 and 7 days,
                ' 3.5 is logged. This indexes the first rule, so m_RestRules must not be empty
                ' here.
                If rest_months > 0 Then
                    Dim days As Double = rest_months / (m_RestRules(0).Type * 12) * m_RestRules(0).Days
                    Write("年資未滿一年,不給假")
                    Write("rdays(Double)=" & days)
                    RDays = 0
                End If
            End If
            Return RDays
        End Function

        Public Overrides ReadOnly Property WorktimeInfo() As String
            Get
                Dim sb As New Text.StringBuilder
                Dim d As String = "<br />"
                Dim totalYears As Integer = Math.Floor((people(AvdayYear) + GetMilitaryValue()) / 12)
                Dim totalMonths As Integer = (people(AvdayYear) + GetMilitaryValue()) Mod 12
                sb.Append("起算日 ~ 本日 = " & Math.Floor(people(AvdayYear) / 12).ToString & "年" & (people(AvdayYear) Mod 12).ToString & "月 = " & HumanlyUtility.DbAutoDate(people.Initialempdate) & " ~ " & HumanlyUtility.DbAutoDate(DateTime.Now.Date))
                sb.Append(d)
                sb.Append("併計年資 = " & Math.Floor(GetMilitaryValue() / 12).ToString & "年" & (GetMilitaryValue() Mod 12).ToString & "月")
                sb.Append(d)
                sb.Append("總工作年資 = " & totalYears & LocaleManager.GetMidResource("setting").GetString("Year") & totalMonths & LocaleManager.GetMidResource("setting").GetString("Month"))
                Return sb.ToString
            End Get
        End Property
    End Class

    Public Class MilitaryJudge_15
        Inherits MilitaryJudge_8

        ''' <summary>
        ''' When IsRatio is False, it uses the same over-10-year formula and tier lookup as
        ''' MilitaryJudge_13, and it falls back to a proportional amount when the lookup yields 0.
        ''' When IsRatio is True, the result is 0.
        ''' </summary>
        Protected Overrides Function CalRestdays() As Double
            If m_RestRules Is Nothing Then Return 0
            If Not IsRatio() Then
                Dim resultDays As Double = 0
                ' There is no one-year threshold here. Combined months count from the start.
                Dim workYears As Integer = Math.Floor((people(AvdayYear) + GetMilitaryValue()) / 12)
                If workYears > 10 Then
                    Dim v As Object = 15
                    For n As Integer = workYears - 10 To 1 Step -1
                        v = v + 1
                    Next
                    If v > 30 Then
                        Return 30
                    Else
                        Return v
                    End If
                Else
                    For m As Integer = m_RestRules.Count - 1 To 0 Step -1
                        If workYears >= m_RestRules(m).Type Then
                            resultDays = m_RestRules(m).Days
                            Exit For
                        End If
                    Next
                End If
                ' Reached when no tier matched or the matched tier has 0 days. For example,
                ' rest_months 8 with 7 days in the first rule gives about 4.67, which is then
                ' rounded with a 0.5 step.
                If resultDays = 0 Then
                    resultDays = rest_months / 12 * m_RestRules(0).Days
                    resultDays = RoundPolicy.RoundToCeil(resultDays, 0.5)
                End If
                Return resultDays
            Else
                '佈告欄 '7_公告 '二.員工年假計算方式 ver3.pdf 章節 六、其他說明 的第二點
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Takes the smaller of the months since Arrdate and, when an interruption return exists,
        ''' the months since InterruptBack. That minimum goes into MinWorkMonthValue before
        ''' MinWorkYear is read.
        ''' </summary>
        Protected Overrides Function IsRatio() As Boolean
            Dim list As New ArrayList
            list.Add(DateCalculate.CountMonths(people.Arrdate, DateAndTime.Now))

            If IsHaveInterruptBackTime Then
                list.Add(InterruptBackTimeMonth)
            End If

            ' Sorting the integers ascending puts the minimum at index 0. For example, 40 months
            ' since arrival and 8 since return give 8.
            list.Sort()
            MinWorkMonthValue = list(0)

            If MinWorkYear < 1 Then Return True Else Return False
        End Function

        Public Overrides ReadOnly Property InterruptBackTimeMonth() As Integer
            Get
                ' A date of 1 January 1900 is treated as "no return date" and yields 0 months.
                If people.InterruptBack = New DateTime(1900, 1, 1) Then
                    Return 0
                Else
                    Return DateCalculate.CountMonths(people.InterruptBack, DateAndTime.Now)
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property WorktimeInfo() As String
            Get
                Dim sb As New Text.StringBuilder
                Dim d As String = "<br />"
                Dim totalYears As Integer = Math.Floor((people(AvdayYear) + GetMilitaryValue()) / 12)
                Dim totalMonths As Integer = (people(AvdayYear) + GetMilitaryValue()) Mod 12
                Dim yr As Integer
                ' yr is the signed offset in years from the current year to AvdayYear, negative
                ' for earlier years.
                If Now.Year >= AvdayYear Then
                    yr = AvdayYear - Now.Year
                Else
                    yr = AvdayYear - Now.Year
                End If
                ' If AvdayYear is two less than the current year, yr is -2 and the shown end date
                ' is today's date two years back.
                sb.Append("起算日 ~ 本日 = " & Math.Floor(people(AvdayYear) / 12).ToString & "年" & (people(AvdayYear) Mod 12).ToString & "月 = " & HumanlyUtility.DbAutoDate(people.Initialempdate) & " ~ " & HumanlyUtility.DbAutoDate(DateTime.Now.Date.AddYears(yr)))
                sb.Append(d)
                sb.Append("併計年資 = " & Math.Floor(GetMilitaryValue() / 12).ToString & "年" & (GetMilitaryValue() Mod 12).ToString & "月")
                sb.Append(d)
                sb.Append("總工作年資 = " & totalYears & LocaleManager.GetMidResource("setting").GetString("Year") & totalMonths & LocaleManager.GetMidResource("setting").GetString("Month"))
                Return sb.ToString
            End Get
        End Property
    End Class

    Public Class MilitaryJudge_16
        Inherits MilitaryJudge_5

        ''' <summary>
        ''' Combined months depend on rest_months being at least 12, so the result depends on
        ''' rest_months already holding its counted months when this is called.
        ''' </summary>
        Protected Overrides Function GetMilitaryValue() As Integer
            Return If(rest_months < 12, 0, people.Militarytime)
        End Function

        ''' <summary>
        ''' Leave is given only when InitialempMonth is strictly above 12, so exactly 12 yields 0.
        ''' The years come from rest_months, and the first tier reached from the top is returned.
        ''' m_RestRules must be set before this runs, because it is used here without a Nothing
        ''' check.
        ''' </summary>
        Protected Overrides Function CalRestdays() As Double
            Dim workYears As Integer
            If InitialempMonth > 12 Then
                workYears = Math.Floor(rest_months / 12)
                For n As Integer = m_RestRules.Count - 1 To 0 Step -1
                    If workYears >= m_RestRules(n).Type Then
                        Return m_RestRules(n).Days
                    End If
                Next
            End If
            Return 0
        End Function
    End Class

    '實歲年數 + 併計年數(含學校)
    Public Class MilitaryJudge_2
        Inherits MilitaryJudge
        Protected Overrides Function GetMilitaryValue() As Integer
            ' Combined months are always counted in full, with no minimum service.
            Return people.Militarytime
        End Function

    End Class

    '實歲年數 + 併計年數(含學校) + 未滿一年免給
    Public Class MilitaryJudge_3
        Inherits MilitaryJudge

        Private m_IsAppend As Boolean

        Public Sub New()
            m_IsAppend = False
        End Sub

        Protected Overrides Function GetMilitaryValue() As Integer
            ' Combined months are dropped while people.Worktime is under 12 months.
            Return If(people.Worktime < 12, 0, people.Militarytime)
        End Function

    End Class

    '實歲年數 + 併計年數(含學校) + 未滿一年免給 + 民國六十六年一月起新進人員
    Public Class MilitaryJudge_4
        Inherits MilitaryJudge

        Protected Overrides Function GetMilitaryValue() As Integer
            ' The 12-month threshold is read from RestMonths rather than people.Worktime.
            Return If(RestMonths < 12, 0, people.Militarytime)
        End Function
    End Class

    Public Class MilitaryJudge_5
        Inherits MilitaryJudge
        '實歲年數 + 併計年數(含學校) + 未滿二年不計給 + 民國六十六年一月起新進人員
        Protected Overrides Function GetMilitaryValue() As Integer
            Return If(people.Worktime < 12, 0, people.Militarytime)
        End Function

        ''' <summary>
        ''' Under 12 months of Worktime, leave and rest_months are set to 0. From 12 to 23 months,
        ''' leave is also 0 while the day after PtrDate falls before ArrdateNextPoint. Otherwise the
        ''' tier comes from the whole years in rest_months.
        ''' </summary>
        Protected Overrides Function CalRestdays() As Double
            If people.Worktime < 12 Then
                rest_months = 0
                Return 0
            ElseIf people.Worktime < 24 Then
                If PtrDate.AddDays(1) < people.ArrdateNextPoint Then
                    rest_months = 0
                    AppendRestMonthsInfo(LocaleManager.GetMidResource("setting").GetString("WorkYearsOfServiceNotYet"))
                    Return 0
                End If
            End If
            If m_RestRules Is Nothing Then Return 0
            Dim workYears As Integer = Math.Floor(rest_months / 12)
            Dim n As Integer
            For n = m_RestRules.Count - 1 To 0 Step -1
                If workYears >= m_RestRules(n).Type Then
                    Return m_RestRules(n).Days
                End If
            Next
            ' Reached when no rule's Type is met. rest_months is reset so later readers see no
            ' counted service.
            rest_months = 0
            Return 0
        End Function
    End Class

    '實歲年數 + 併計年數(含學校) + 特殊處理
    Public Class MilitaryJudge_6
        Inherits MilitaryJudge

        ''' <summary>
        ''' Places the arrival month and day in year AvdayYear. If that date does not exist, such as
        ''' 29 February in a non-leap year, it falls back to the previous day, 28 February.
        ''' </summary>
        Protected Overrides ReadOnly Property PtrDate() As Date
            Get
                Try
                    Return New Date(AvdayYear, people.Arrdate.Month, people.Arrdate.Day)
                Catch ex As Exception
                    Return New Date(AvdayYear, people.Arrdate.Month, people.Arrdate.Day - 1)
                End Try
            End Get
        End Property

        Protected Overrides Function GetMilitaryValue() As Integer
            Return people.Militarytime
        End Function
    End Class

    '依年計算
    Public Class MilitaryJudge_7
        Inherits MilitaryJudge

        Protected Overrides Function GetMilitaryValue() As Integer
            Return people.Militarytime
        End Function

        ''' <summary>
        ''' Unlike MilitaryJudge_12, there are no reduced months and no clamp at zero. Combined
        ''' months are added and logged as a raw month count.
        ''' </summary>
        Public Overrides Sub RestdaysTemplateMethod()
            rest_months = InitialRestMonths()
            rest_months += GetMilitaryValue()
            AppendRestMonthsInfo(LocaleManager.GetMidResource("setting").GetString("CombineYearsOfService") & ": " & GetMilitaryValue())
            Write("class:" & Me.GetType().FullName)
            If Not Check() Then Return
            rest_days = CalRestdays()
        End Sub

        Protected Overrides Function InitialRestMonths() As Integer
            Dim months As Integer = 0
            ' Counts from Initialempdate rather than Arrdate, ending at PtrDate itself rather than
            ' the day before.
            months += DateCalculate.CountMonths(people.Initialempdate, PtrDate)
            AppendRestMonthsInfo("休假年資起算日 ~ 結算點 = " & Math.Floor(months / 12) & LocaleManager.GetMidResource("setting").GetString("Year") & months Mod 12 & LocaleManager.GetMidResource("setting").GetString("Month") & " = " & HumanlyUtility.DbAutoDate(people.Initialempdate) & " ~ " & HumanlyUtility.DbAutoDate(PtrDate))
            Return months
        End Function

        Private ReadOnly Property ArrMonth() As Integer
            Get
                Return people.Initialempdate.Month
            End Get
        End Property

        ''' <summary>
        ''' Splits the year at the month of Initialempdate: months before it get beforeDays and the
        ''' rest get nextDays. With no service the split is 0 and a fixed 6. Under one year it is 6
        ''' and the first tier. On an exact year multiple it is the tier below (0 for the first
        ''' tier) and the tier reached. Otherwise it is the tier reached and the one above, or the
        ''' same tier again at the top.
        ''' </summary>
        Protected Overrides Function CalRestdays() As Double
            If m_RestRules Is Nothing Then Return 0
            Dim beforeDays, nextDays As Integer
            beforeDays = 0
            nextDays = 0
            Dim n As Integer

            ' Fix truncates toward zero, so for example 30 months gives 2 years.
            Dim _beforeDays As Integer = Fix(rest_months / 12)
            If rest_months = 0 Then
                beforeDays = 0
                nextDays = 6
            Else
                If _beforeDays > 0 Then
                    For n = m_RestRules.Count - 1 To 0 Step -1
                        If _beforeDays >= m_RestRules(n).Type Then
                            ' On an exact anniversary the new tier has just been reached, so the
                            ' earlier part of the year still belongs to the previous tier.
                            If rest_months Mod 12 = 0 Then
                                If n = 0 Then
                                    beforeDays = 0
                                Else
                                    beforeDays = m_RestRules(n - 1).Days
                                End If
                                nextDays = m_RestRules(n).Days
                            Else
                                beforeDays = m_RestRules(n).Days
                                If n < m_RestRules.Count - 1 Then
                                    nextDays = m_RestRules(n + 1).Days
                                Else
                                    nextDays = m_RestRules(n).Days
                                End If

                            End If
                            ' If _beforeDays is positive but no rule's Type is reached, both
                            ' values stay 0.
                            Exit For
                        End If
                    Next
                Else
                    beforeDays = 6
                    nextDays = m_RestRules(0).Days
                End If
            End If
            AppendRestMonthsInfo("本階段天數*(休假年資起算月-1)/12 + 下階段天數*(12-休假年資起算月+1)/12")
            AppendRestMonthsInfo(beforeDays & " * (" & ArrMonth & " - 1) / 12 + " & nextDays & " * (12 - " & ArrMonth & " + 1) / 12")

            ' With ArrMonth 4, beforeDays 7 and nextDays 10, this is 7 * 3 / 12 + 10 * 9 / 12 =
            ' 9.25, then rounded with a 0.5 step.
            Return RoundPolicy.RoundToCeil(beforeDays * (ArrMonth - 1) / 12 + nextDays * (12 - ArrMonth + 1) / 12, 0.5)
        End Function

    End Class

End Namespace
