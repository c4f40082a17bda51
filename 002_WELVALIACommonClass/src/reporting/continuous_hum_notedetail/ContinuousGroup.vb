Namespace reporting.continuous_hum_notedetail
    ''' <summary>
    ''' One user's run of leave days. With includeHoliday the run goes on over the holidays between
    ''' two leave days (the next work day continues it) and VacationCount counts those holidays;
    ''' without it only the next calendar day continues the run.
    ''' </summary>
    Public Class ContinuousGroup
        Private days As New ArrayList
        Private m_IncludeHoliday As Boolean
        Private m_VacationCount As Integer

        Public Sub New(ByVal day As ContinuousDay, ByVal includeHoliday As Boolean)
            m_IncludeHoliday = includeHoliday
            days.Add(day)
        End Sub

        Private ReadOnly Property LastDay() As ContinuousDay
            Get
                Return CType(days(days.Count - 1), ContinuousDay)
            End Get
        End Property

        Public Function IsConform(ByVal day As ContinuousDay) As Boolean
            If day.Uid <> Uid Then Return False
            If m_IncludeHoliday Then Return day.Dated = LastDay.NextWorkDate()
            Return day.Dated = LastDay.NextDate()
        End Function

        Public Sub AddDay(ByVal day As ContinuousDay)
            m_VacationCount += CInt((day.Dated - LastDay.Dated).TotalDays) - 1
            days.Add(day)
        End Sub

        Public ReadOnly Property Uid() As Integer
            Get
                Return CType(days(0), ContinuousDay).Uid
            End Get
        End Property

        ''' <summary>Leave days in the run.</summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return days.Count
            End Get
        End Property

        ''' <summary>Holidays inside the run.</summary>
        Public ReadOnly Property VacationCount() As Integer
            Get
                Return m_VacationCount
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ContinuousDay
            Get
                Return CType(days(index), ContinuousDay)
            End Get
        End Property
    End Class
End Namespace
