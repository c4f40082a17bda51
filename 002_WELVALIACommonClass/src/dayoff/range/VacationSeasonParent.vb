' Per-season usage state for SeasonCheck. The constructor loads the season's earlier minutes and
' occurrence count for the application date, and AddTotal accumulates the current application's
' minutes. Each subclass's Check then applies its own rule: VacationSeason_12 compares minutes and
' VacationSeason_19 counts occurrences.
Imports WELVALIA.CommonClass.Utility
Namespace dayoff.range

    Public MustInherit Class VacationSeasonParent

        Protected season_total As Integer = 0 '季度已使用的时间 包括审批通过 未审批 已经保存为暂时
        Protected season_times As Integer = 0 '同一季度休假次数  比如病假
        ''' <summary>
        ''' Sum of this application's minutes that fall in the season, filled through AddTotal.
        ''' </summary>
        Protected app_total As Integer = 0
        ''' <summary>
        ''' The application under check counts as one occurrence, however many lines or minutes it
        ''' has.
        ''' </summary>
        Protected app_times As Integer = 1

        Public MustOverride Function Check(ByVal allowMins As Integer, ByVal allowTimes As Integer) As Boolean

        Public Sub New(ByVal vacationStruct As SeasonCheck.VacationSeasonStruct, ByVal appdate As Date)
            ' Element 0 holds the minutes already used in the season and element 1 the number of
            ' earlier occurrences.
            Dim vacation_season_total_times() As Integer = ProcessUtility.GetSeasonUsedMins(vacationStruct, appdate)
            season_total = vacation_season_total_times(0)
            season_times = vacation_season_total_times(1)
        End Sub

        Public Sub AddTotal(ByVal total As Integer)
            app_total += total
        End Sub

        Public ReadOnly Property SeasonTotal() As Integer
            Get
                Return season_total
            End Get
        End Property

        Public ReadOnly Property AppTotal() As Integer
            Get
                Return app_total
            End Get
        End Property

        Public ReadOnly Property SeasonTimes() As Integer
            Get
                Return season_times
            End Get
        End Property

    End Class

    Public Class VacationSeason_12
        Inherits VacationSeasonParent


        Public Sub New(ByVal vacationStruct As SeasonCheck.VacationSeasonStruct, ByVal appdate As Date)
            MyBase.New(vacationStruct, appdate)
        End Sub

        Public Overrides Function Check(ByVal allowMins As Integer, ByVal allowTimes As Integer) As Boolean
            EZFn.DeBugWrite("season total:" & Me.SeasonTotal)
            EZFn.DeBugWrite("apptotal:" & Me.AppTotal)
            EZFn.DeBugWrite("allowMins:" & allowMins)
            ' Passes when earlier plus requested minutes exactly equal the allowance; only going
            ' above it fails. allowTimes is ignored here.
            If SeasonTotal + AppTotal > allowMins Then
                Return False
            Else
                Return True
            End If
        End Function
    End Class

    Public Class VacationSeason_19
        Inherits VacationSeasonParent

        Public Sub New(ByVal vacationStruct As SeasonCheck.VacationSeasonStruct, ByVal appdate As Date)
            MyBase.New(vacationStruct, appdate)
        End Sub

        Public Overrides Function Check(ByVal allowMins As Integer, ByVal allowTimes As Integer) As Boolean
            ' Example: two earlier occurrences plus this one, checked against an allowTimes of 3,
            ' gives 3, which passes; a third earlier occurrence would fail. allowMins is ignored
            ' here.
            If SeasonTimes + app_times > allowTimes Then
                Return False
            Else
                Return True
            End If
        End Function
    End Class

End Namespace
