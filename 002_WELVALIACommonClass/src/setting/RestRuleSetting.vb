' Computes the annual rest-day entitlement for two military-service cases by overriding hooks of
' MilitaryJudge and MilitaryJudge_4. CalRestdays turns rest_months into whole years and picks the
' matching rest rule. If IsRatio finds the relevant stretch of work is under a year, the rule's
' days are prorated by MinWorkMonthValue over 12 and rounded; otherwise they are granted in full.
' IsRatio is what sets MinWorkMonthValue, so it must run before the prorating. MilitaryJudge_9
' also sums service months across interrupt periods and bases the prorating on unpaid leave in the
' year before AvdayYear.
Imports System.Web
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.humanly
Imports System.Data
Imports WELVALIA.CommonClass.RestDayUtility
Imports System.Text
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility.ProcessUtility
Imports WELVALIA.CommonClassLocale
Namespace setting
    '----MilitaryJudge_8----國防役
    Public Class MilitaryJudge_8
        Inherits MilitaryJudge

        ''' <summary>
        ''' Written only by IsRatio; it stays 0 until IsRatio has run.
        ''' </summary>
        Protected MinWorkMonthValue As Integer = 0
        Protected Overrides Function GetMilitaryValue() As Integer
            Return people.Militarytime
        End Function

        ''' <summary>
        ''' Returns 0 when there are no rules. year is the number of whole years in rest_months; for
        ''' example, 30 months gives 2. If no rule matches in the full-days case, or rest_months is
        ''' 0 or less in the prorating case, control reaches End Function and the Double result is
        ''' 0.
        ''' </summary>
        Protected Overrides Function CalRestdays() As Double
            If (IsNothing(m_RestRules)) Then
                Return 0
            End If
            Dim rdays As Double
            Dim year As Integer = Math.Floor(rest_months / 12)
            EZFn.DeBugWrite("總休假年資=" & year)
            ' This trace call already runs IsRatio, so MinWorkMonthValue is set before the test
            ' below runs it again.
            EZFn.DeBugWrite("IsRatio=" & IsRatio())
            If Not IsRatio() Then
                ' Scanning backward, the first hit is the last-listed rule whose Type is at most
                ' year. With rules in ascending Type order, that is the highest threshold reached.
                For i = m_RestRules.Count - 1 To 0 Step -1
                    If year >= m_RestRules(i).Type Then
                        Return m_RestRules(i).Days
                    End If
                Next
            Else
                If rest_months > 0 Then
                    For i = m_RestRules.Count - 1 To 0 Step -1
                        If year >= m_RestRules(i).Type Then
                            EZFn.DeBugWrite("year=" & year)
                            EZFn.DeBugWrite("rest_months:" & rest_months)
                            EZFn.DeBugWrite("m_RestRules(i).Type=" & m_RestRules(i).Type)
                            EZFn.DeBugWrite("MinWorkMonthValue=" & MinWorkMonthValue.ToString())
                            ' For example, MinWorkMonthValue 8 and Days 10 give 8/12*10, about
                            ' 6.67, before rounding.
                            Dim rdays0 As Double = (MinWorkMonthValue / 12) * m_RestRules(i).Days
                            EZFn.DeBugWrite("rdays=" & rdays0)
                            Return RoundPolicy_midCeil.GetRoundValueMid(rdays0)
                        End If
                    Next
                    EZFn.DeBugWrite("rest_months:" & rest_months)
                    EZFn.DeBugWrite("m_RestRules(0).Type:" & m_RestRules(0).Type)
                    EZFn.DeBugWrite("m_RestRules(0).Days:" & m_RestRules(0).Days)
                    ' Reached when year is below every Type, for example year 0 with the first
                    ' rule at 1. In that case the first rule's Days is prorated.
                    rdays = MinWorkMonthValue / 12 * m_RestRules(0).Days
                    Write("未滿一年給假")
                    Write("rdays(Double)=" & rdays)
                    Return RoundPolicy_midCeil.GetRoundValueMid(rdays)
                Else

                End If

            End If

        End Function

        ''' <summary>
        ''' Keeps the smaller of two counts: the months since first employment and, if there is an
        ''' interrupt-back date, the months since that date. For example, 30 and 8 give 8, so
        ''' MinWorkYear is 0, the result is True and the grant is prorated.
        ''' </summary>
        Protected Overridable Function IsRatio() As Boolean
            Dim array As ArrayList
            array = New ArrayList()
            array.Add(InitialempMonth)
            If IsHaveInterruptBackTime Then
                array.Add(InterruptBackTimeMonth)
            End If
            array.Sort()
            MinWorkMonthValue = array(0)
            If MinWorkYear < 1 Then
                Return True
            End If
            Return False
        End Function

        Protected ReadOnly Property MinWorkYear() As Integer
            Get
                Return Math.Floor(MinWorkMonthValue / 12)
            End Get
        End Property

        ''' <summary>
        ''' Returns the interrupt-back date only when there is an interrupt and the Minutes
        ''' component of its span from the hire date is positive; otherwise it returns the hire
        ''' date.
        ''' </summary>
        Private Function GetLastDate() As DateTime
            If people.HaveInterrupt Then
                Dim ts As TimeSpan
                ts = people.InterruptBack - people.Initialempdate
                If ts.Minutes > 0 Then
                    Return people.InterruptBack
                End If
            End If
            Return people.Initialempdate
        End Function
    End Class
    '----國防役 END---

    '----MilitaryJudge_9----服替代役
    Public Class MilitaryJudge_9
        Inherits MilitaryJudge_4

        Protected MinWorkMonthValue As Integer = 0
        Protected Overrides Function GetMilitaryValue() As Integer
            Return people.Militarytime
        End Function

        ''' <summary>
        ''' Uses the same rule selection as MilitaryJudge_8; only this class's IsRatio differs. The
        ''' under-one-year trace is written only when Param.Current.IsDebug is set.
        ''' </summary>
        Protected Overrides Function CalRestdays() As Double
            If (IsNothing(m_RestRules)) Then
                Return 0
            End If
            Dim rdays As Double
            Dim year As Integer = Math.Floor(rest_months / 12)
            EZFn.DeBugWrite("總休假年資=" & year)
            EZFn.DeBugWrite("IsRatio=" & IsRatio())
            If Not IsRatio() Then
                For i = m_RestRules.Count - 1 To 0 Step -1
                    If year >= m_RestRules(i).Type Then
                        EZFn.DeBugWrite("m_RestRules(i).Type=" & m_RestRules(i).Type)
                        EZFn.DeBugWrite("m_RestRules(i).Days=" & m_RestRules(i).Days)
                        Return m_RestRules(i).Days
                    End If
                Next
            Else
                If rest_months > 0 Then
                    For i = m_RestRules.Count - 1 To 0 Step -1

                        If year >= m_RestRules(i).Type Then
                            EZFn.DeBugWrite("year=" & year)
                            EZFn.DeBugWrite("m_RestRules(i).Type=" & m_RestRules(i).Type)
                            EZFn.DeBugWrite("MinWorkMonthValue=" & MinWorkMonthValue.ToString())
                            Dim rdays0 As Double = (MinWorkMonthValue / 12) * m_RestRules(i).Days
                            EZFn.DeBugWrite("rdays=" & rdays0)

                            Return RoundPolicy_midCeil.GetRoundValueMid(rdays0)
                        End If
                    Next
                    Dim rdayss As Double = (MinWorkMonthValue / 12) * m_RestRules(0).Days
                    If Param.Current.IsDebug Then
                        EZFn.Write("m_RestRules(0).Type=" & m_RestRules(0).Type)
                        EZFn.Write("MinWorkMonthValue=" & MinWorkMonthValue.ToString())
                        EZFn.Write("rdayss=" & rdayss)
                    End If

                    Return RoundPolicy_midCeil.GetRoundValueMid(rdayss)
                Else

                End If
            End If

        End Function
        ''' <summary>
        ''' When there is an interrupt-back date and unpaid leave in the year before AvdayYear,
        ''' MinWorkMonthValue comes from the first ReduceRange row of that year instead of from the
        ''' sorted month list.
        ''' </summary>
        Protected Overridable Function IsRatio() As Boolean
            Dim array As ArrayList
            array = New ArrayList()
            array.Add(InitialempMonth)
            If IsHaveInterruptBackTime Then
                array.Add(InterruptBackTimeMonth)
            End If
            array.Sort()
            ' And does not short-circuit, so the prior year's LeaveWithoutPayMonth is evaluated
            ' even when there is no interrupt-back date.
            If IsHaveInterruptBackTime And LeaveWithoutPayMonth(AvdayYear - 1) > 0 Then
                Dim min As Integer = 0
                Dim ad_btime As Date = ReduceRange(AvdayYear - 1).Rows(0).Item("eipit_sdate")
                Dim ad_etime As Date = ReduceRange(AvdayYear - 1).Rows(0).Item("eipit_edate")
                Dim edcount As Integer = ReduceRange(ad_btime.Year).Rows.Count
                ' This is the difference in calendar years between the leave's end and start; a
                ' value above 0 means the leave crosses a year boundary.
                Dim poorMonth As Integer = ad_etime.Year - ad_btime.Year
                If poorMonth > 0 Then
                    If people.InterruptBack.Year = AvdayYear Then
                        ' With several leave ranges in the start year, CheckStime gives the count.
                        ' With one range, the count is the months from 1 January of that year to
                        ' the day before the leave began.
                        If edcount > 1 Then
                            Dim M = CheckStime(ad_btime.Year)
                            min = M
                        Else
                            Dim start_date As New Date(ad_btime.Year, 1, 1)
                            Dim end_date As Date = ad_btime.AddDays(-1)
                            Dim M = DateCalculate.CountMonths(start_date, end_date)
                            min = M
                        End If
                    Else
                        ' When the return was not in AvdayYear, the count is the months from the
                        ' day after the leave ended up to PtrDate.
                        Dim M = DateCalculate.CountMonths(ad_etime.AddDays(1), PtrDate)
                        min = M
                    End If

                Else
                    ' Leave within one calendar year: for example, 4 unpaid months leave 12 - 4 =
                    ' 8, so MinWorkYear is 0 and IsRatio returns True.
                    min = 12 - LeaveWithoutPayMonth(AvdayYear - 1)
                End If

                MinWorkMonthValue = min
            Else '中間沒有留職復薪,離職
                ' Returning False leaves MinWorkMonthValue as it was; the full-days branch of
                ' CalRestdays does not read it.
                If people.InterruptBack.Year = AvdayYear And LeaveWithoutPayMonth(AvdayYear) > 0 Then
                    Return False
                End If
                MinWorkMonthValue = array(0)
            End If

            If MinWorkYear < 1 Then
                Return True
            End If
            Return False
        End Function

        Protected ReadOnly Property MinWorkYear() As Integer
            Get
                Return Math.Floor(MinWorkMonthValue / 12)
            End Get
        End Property

        ''' <summary>
        ''' Without an interrupt-back date, or when people.HaveInterrupt is False, the result is
        ''' InitialempMonth. Otherwise it is the months since the interrupt-back date plus the
        ''' months of each InterruptConfigs period; for example, 14 plus periods of 12 and 10 gives
        ''' 36. Each part is also recorded through AppendRestMonthsInfo.
        ''' </summary>
        Protected Overrides Function InitialRestMonths() As Integer
            Dim rmonths As Integer = 0
            EZFn.DeBugWrite("InterruptBackTimeMonth=" & InterruptBackTimeMonth)
            If Not IsHaveInterruptBackTime Then
                rmonths = rmonths + InitialempMonth

                AppendRestMonthsInfo(LocaleManager.GetMidResource("dayoff").GetString("YearsOfServiceStartCountingDay") & " ~ " & LocaleManager.GetMidResource("setting").GetString("SettleAccount") & " = " & Math.Floor(rmonths / 12) & LocaleManager.GetMidResource("setting").GetString("Year") & rmonths Mod 12 & LocaleManager.GetMidResource("setting").GetString("Month") & " = " & HumanlyUtility.DbAutoDate(people.Initialempdate) & " ~ " & HumanlyUtility.DbAutoDate(PtrDate))

            Else
                If people.HaveInterrupt Then
                    rmonths = rmonths + InterruptBackTimeMonth
                    AppendRestMonthsInfo(LocaleManager.GetMidResource("dayoff").GetString("InterruptBackDate") & " ~ " & LocaleManager.GetMidResource("setting").GetString("SettleAccount") & " =  = " & Math.Floor(rmonths / 12) & LocaleManager.GetMidResource("setting").GetString("Year") & rmonths Mod 12 & LocaleManager.GetMidResource("setting").GetString("Month") & " = " & HumanlyUtility.DbAutoDate(people.InterruptBack) & " ~ " & HumanlyUtility.DbAutoDate(PtrDate))
                    Dim configs As InterruptConfigs
                    Dim Edate As DateTime
                    configs = New InterruptConfigs(people.Uid)
                    Dim i As Integer
                    For i = 0 To configs.Count - 1
                        ' Each period is capped at the interrupt-back date and at PtrDate, so it
                        ' does not overlap the span from the return to PtrDate already counted
                        ' above.
                        Edate = DateCalculate.Min(configs.Item(i).Edate, DateCalculate.Min(PtrDate, people.InterruptBack))
                        AppendRestMonthsInfo(LocaleManager.GetMidResource("setting").GetString("YearsOfService") & i + 1 & " = " & DateCalculate.CountMonths(configs.Item(i).Sdate, Edate) & " = " & HumanlyUtility.DbAutoDate(configs.Item(i).Sdate) & " ~ " & HumanlyUtility.DbAutoDate(Edate))
                        '避免雇員在留停期間,復薪日是留停日的一個月
                        rmonths = rmonths + DateCalculate.CountMonths(configs.Item(i).Sdate, Edate)
                    Next
                Else
                    rmonths = rmonths + InitialempMonth
                    AppendRestMonthsInfo(LocaleManager.GetMidResource("dayoff").GetString("YearsOfServiceStartCountingDay") & " ~ " & LocaleManager.GetMidResource("setting").GetString("SettleAccount") & " = " & Math.Floor(rmonths / 12) & LocaleManager.GetMidResource("setting").GetString("Year") & rmonths Mod 12 & LocaleManager.GetMidResource("setting").GetString("Month") & " = " & HumanlyUtility.DbAutoDate(people.Initialempdate) & " ~ " & HumanlyUtility.DbAutoDate(PtrDate))
                End If
            End If
            Return rmonths
        End Function

    End Class
    '----服替代役 END----
End Namespace
