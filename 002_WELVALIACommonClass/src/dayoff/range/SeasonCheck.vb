' Checks whether a leave application stays within per-season allowances. Check splits the
' application's detail lines by season and creates one VacationSeasonParent per season; each of
' these loads that season's earlier usage. The application's minutes are added to the matching
' season, and each season then validates against the allowed minutes and times in the
' VacationSeasonStruct given to the constructor. GetSeasonObject picks the season class by
' vacation id, so the vacation type decides whether minutes or occurrences are counted.
Imports WELVALIA.CommonClass.Utility

Namespace dayoff.range

    Public Class SeasonCheck

        ''' <summary>
        ''' Maps each season key to its VacationSeasonParent. The table persists between calls, so
        ''' calling Check twice on one instance adds the same detail minutes again.
        ''' </summary>
        Private m_htSeason As New Hashtable
        Private m_vacationStruct As VacationSeasonStruct

        Public Function GetSeasonObject(ByVal appdate As Date) As VacationSeasonParent
            ' Ids 9 and 19 count occurrences through VacationSeason_19; 12 and every other id
            ' compare minutes through VacationSeason_12.
            Select Case m_vacationStruct.Vaid
                Case 9, 19
                    Return New VacationSeason_19(m_vacationStruct, appdate)
                Case 12
                    Return New VacationSeason_12(m_vacationStruct, appdate)
                Case Else
                    Return New VacationSeason_12(m_vacationStruct, appdate)

            End Select
        End Function

        ''' <summary>
        ''' Read-only bundle of the user, the vacation type or types, the rule type, the month
        ''' bounds and the allowances; every season object reads from it.
        ''' </summary>
        Public Class VacationSeasonStruct

            Private m_uid As Integer
            Private m_vaid As Integer
            Private m_ruleType As RangeType
            Private m_smonth As Integer
            Private m_emonth As Integer
            Private m_allowMins As Integer
            Private m_allowTimes As Integer

            Private m_vaidXml As String

            Public Sub New(ByVal uid As Integer, ByVal vaid As Integer, ByVal vaidXml As String, ByVal ruleType As RangeType, ByVal allowMins As Integer, ByVal allowTimes As Integer, ByVal smonth As Integer, ByVal emonth As Integer)
                m_uid = uid
                m_vaid = vaid
                m_vaidXml = vaidXml
                m_ruleType = ruleType
                m_allowMins = allowMins
                m_allowTimes = allowTimes
                m_smonth = smonth
                m_emonth = emonth
            End Sub

            Public ReadOnly Property Uid() As Integer
                Get
                    Return m_uid
                End Get
            End Property
            ''' <summary>
            ''' vacation id
            ''' </summary>
            Public ReadOnly Property Vaid() As Integer
                Get
                    Return m_vaid
                End Get
            End Property

            Public ReadOnly Property Smonth() As Integer
                Get
                    Return m_smonth
                End Get
            End Property

            Public ReadOnly Property Emonth() As Integer
                Get
                    Return m_emonth
                End Get
            End Property

            Public ReadOnly Property AllowTimes() As Integer
                Get
                    Return m_allowTimes
                End Get
            End Property

            Public ReadOnly Property AllowMins() As Integer
                Get
                    Return m_allowMins
                End Get
            End Property

            Public ReadOnly Property VaidXml() As String
                Get
                    Return m_vaidXml
                End Get
            End Property

            Public ReadOnly Property RuleType() As RangeType
                Get
                    Return m_ruleType
                End Get
            End Property
        End Class

        Public Sub New(ByVal vacationStruct As VacationSeasonStruct)
            m_vacationStruct = vacationStruct
        End Sub

        ''' <summary>
        ''' 返回true 表示合理，false 表示超标
        ''' </summary>
        ''' <param name="detail"></param>
        Public Function Check(ByVal detail As NoteDetail) As Boolean

            For i As Integer = 0 To detail.Count - 1
                ' The season key depends on the date, the rule type and the start month, so the
                ' same date can fall in different seasons under different rules.
                Dim season As String = ProcessUtility.GetGlobalSeason(detail(i).dated, m_vacationStruct.RuleType, m_vacationStruct.Smonth)
                Utility.EZFn.DeBugWrite("season=" & season)
                ' The first detail line in a season creates that season's object, which queries
                ' the season's earlier usage once, using this line's date.
                If Me.Items(season) Is Nothing Then
                    AddSeason(season, detail(i).dated)
                End If
                ' Example: two lines of 240 minutes in the same season leave that season's
                ' AppTotal at 480.
                Me.Items(season).AddTotal(detail(i).total)
            Next

            Dim htKey As Object
            ' Any season over its allowance fails the whole application, and with no detail lines
            ' the loop is empty and Check returns True. Example for a minute rule: earlier use of
            ' 300 plus 480 applied gives 780, which is above an allowMins of 720, so the result is
            ' False.
            For Each htKey In m_htSeason.Keys
                If Not Me.Items(htKey).Check(m_vacationStruct.AllowMins, m_vacationStruct.AllowTimes) Then
                    Return False
                End If

            Next

            Return True
        End Function

        ''' <summary>
        ''' Returns Nothing for an unseen season key instead of throwing; Check uses this to decide
        ''' when to create a season.
        ''' </summary>
        Private ReadOnly Property Items(ByVal index As String) As VacationSeasonParent
            Get
                If m_htSeason.ContainsKey(index) Then
                    Return m_htSeason(index)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Private Function AddSeason(ByVal season As String, ByVal dated As Date) As VacationSeasonParent
            Dim vacationSeasonParent As VacationSeasonParent = GetSeasonObject(dated)
            m_htSeason.Add(season, vacationSeasonParent)
            Return vacationSeasonParent
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return m_htSeason.Count
            End Get
        End Property

        ''' <summary>
        ''' True when the checked detail spans more than one season; it is meaningful only after
        ''' Check has filled the table.
        ''' </summary>
        Public ReadOnly Property IsMultiSeason() As Boolean
            Get
                If Count > 1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
    End Class
End Namespace
