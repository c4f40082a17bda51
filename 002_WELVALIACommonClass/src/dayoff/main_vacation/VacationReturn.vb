' Defines the abstract leave calculator that each leave-type class extends, and the result object
' those calculators fill. A subclass creates a VacationReturn with the user's minutes per working
' day, sets UsedMins and HaveMins, then calls Append with text built from UsedString, RestString
' and OverString. GetPeriodByLimitType gives subclasses the start or end of the quarter, month,
' week or year that holds a date. All display strings split minutes into days and hours, using
' DayMins as the length of one day.
Namespace dayoff.main_vacation

    Public MustInherit Class VacationBase

        ''' <summary>
        ''' Each leave type must work out used and available minutes for the given date and return
        ''' them with their display lines.
        ''' </summary>
        Public MustOverride Overloads Function CountVacation(ByVal user_info As ClassUserData, ByVal vacation_info As ClassVacationData, ByVal sdatetime As Date, ByVal input_from As WELVALIA.CommonClass.appl.dayoff.IInputArea) As VacationReturn
        Public Overridable Function CountVacationYear(ByVal user_info As ClassUserData, ByVal vacation_info As ClassVacationData, ByVal sdatetime As Date, ByVal year As Integer) As VacationReturn
        End Function
        ''' <summary>
        ''' The base answer is False; subclasses override it and, when it is True, take a special
        ''' day count instead of the rule's day count.
        ''' </summary>
        Protected Overridable Function NotEnough(ByVal user_info As ClassUserData, ByVal vacation_info As ClassVacationData, ByVal sdatetime As Date) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The bound is chosen by returnday; a value other than exactly "startDate" or "endDate"
        ''' leaves returnDate unassigned, so the default DateTime is returned.
        ''' </summary>
        Protected Function GetPeriodByLimitType(ByVal vacation_info As ClassVacationData, ByVal sdatetime As Date, ByVal returnday As String) As DateTime
            Dim startDate, endDate, returnDate As DateTime
            ' Only Quarter, Month and Week get their own period; any other rule type falls through
            ' to the calendar year.
            Select Case vacation_info.Rule.Type
                Case WELVALIA.CommonClass.dayoff.range.RangeType.Quarter  '一季
                    Select Case sdatetime.Month
                        Case 1, 2, 3 'first quarter
                            startDate = New DateTime(sdatetime.Year, 1, 1)
                            endDate = New DateTime(sdatetime.Year, 3, 31)
                        Case 4, 5, 6  'second quarter
                            startDate = New DateTime(sdatetime.Year, 4, 1)
                            endDate = New DateTime(sdatetime.Year, 6, 30)
                        Case 7, 8, 9 'third quarter
                            startDate = New DateTime(sdatetime.Year, 7, 1)
                            endDate = New DateTime(sdatetime.Year, 9, 30)
                        Case 10, 11, 12 'fourth quarter
                            startDate = New DateTime(sdatetime.Year, 10, 1)
                            endDate = New DateTime(sdatetime.Year, 12, 31)
                    End Select
                Case WELVALIA.CommonClass.dayoff.range.RangeType.Month    '月份
                    startDate = New DateTime(sdatetime.Year, sdatetime.Month, 1)
                    ' Going to the first of the next month and back one day gives the true last
                    ' day, whether the month has 28, 29, 30 or 31 days.
                    endDate = startDate.AddMonths(1).AddDays(-1)

                Case WELVALIA.CommonClass.dayoff.range.RangeType.Week    '週別
                    ' Weeks run Monday to Sunday; Sunday has DayOfWeek 0, so it ends the week and
                    ' the start is six days back.
                    If sdatetime.DayOfWeek = 0 Then
                        startDate = sdatetime.AddDays(-6)
                        endDate = sdatetime
                    Else
                        ' For a Thursday (DayOfWeek 4) this adds -3 days, giving Monday, and the
                        ' end is the Sunday six days later; unlike the other cases, the time of
                        ' day from sdatetime is kept.
                        startDate = sdatetime.AddDays(-sdatetime.DayOfWeek + 1)
                        endDate = startDate.AddDays(6)
                    End If
                Case Else   '一年
                    startDate = New DateTime(sdatetime.Year, 1, 1)
                    endDate = New DateTime(sdatetime.Year, 12, 31)
            End Select
            If returnday = "startDate" Then
                returnDate = startDate
            Else
                If returnday = "endDate" Then
                    returnDate = endDate
                Else
                End If
            End If
            Return returnDate
        End Function

    End Class

    ''' <summary>
    ''' Carries one leave calculation result: minute totals, the HTML lines built from them, and the
    ''' day length used to format them.
    ''' </summary>
    Public Class VacationReturn
        Public UsedMins As Integer = 0
        Public HaveMins As Integer = 0
        Public OverMins As Integer = 0
        ''' <summary>
        ''' Built up by Append and read back by InfoString.
        ''' </summary>
        Public info_str As New System.Text.StringBuilder
        ''' <summary>
        ''' Minutes in one working day, fixed at construction; every day-and-hour string divides by
        ''' it.
        ''' </summary>
        Private m_DayMins As Integer

        Public Sub New(ByVal dayMins As Integer)
            Me.m_DayMins = dayMins
        End Sub

        ''' <summary>
        ''' Always zero or positive; the minus sign, if any, comes from GetSign.
        ''' </summary>
        Public ReadOnly Property RestMins() As Integer
            Get
                Return Math.Abs(Me.OriginalRestMins)
            End Get
        End Property

        ''' <summary>
        ''' Negative when more minutes were used than are available.
        ''' </summary>
        Public ReadOnly Property OriginalRestMins() As Integer
            Get
                Return HaveMins - UsedMins
            End Get
        End Property

        Private Function GetSign() As String
            If OriginalRestMins < 0 Then Return "-"
            Return ""
        End Function
        Public Sub Append(ByVal str As String)
            ' Each piece ends with an HTML line break plus CRLF, so the text is meant for a web
            ' page.
            info_str.Append(str + "<br />" + vbCrLf)
        End Sub
        Public Function InfoString() As String
            Return info_str.ToString
        End Function

        Public ReadOnly Property DayMins() As Integer
            Get
                Return Me.m_DayMins
            End Get
        End Property

        Public ReadOnly Property RestString() As String
            Get
                ' DayMins of zero would make the integer Mod throw, so "0天0時" is returned; it is
                ' also returned for a negative balance when the application setting is 1, hiding
                ' the deficit.
                If (Me.DayMins = 0) OrElse ((Param.Current.Application("VacationReturn.RestString") = 1) AndAlso Me.OriginalRestMins < 0) Then Return "0天0時"
                ' Example with DayMins 480, HaveMins 600, UsedMins 1800: the balance is -1200,
                ' Fix(1200/480) gives 2 days and 1200 Mod 480 is 240, /60 gives 4, so "-2天4時"; a
                ' remainder that is not whole hours, such as 90, shows as 1.5.
                Return Me.GetSign & Fix(Me.RestMins / Me.DayMins) & "天" & ((Me.RestMins Mod Me.DayMins) / 60) & "時"
            End Get
        End Property

        Public ReadOnly Property UsedString() As String
            Get
                If Me.DayMins = 0 Then Return "0天0時"
                ' With DayMins 480 and UsedMins 540 this gives "1天1時".
                Return Fix(Me.UsedMins / Me.DayMins) & "天" & ((Me.UsedMins Mod Me.DayMins) / 60) & "時"
            End Get
        End Property

        Public ReadOnly Property OverString() As String
            Get
                If Me.DayMins = 0 Then Return "0天0時"
                ' The negated balance is the amount over the limit; callers only use this when
                ' OriginalRestMins is below zero, since a positive balance would show negative
                ' numbers.
                Return Fix((0 - Me.OriginalRestMins) / Me.DayMins) & "天" & (((0 - Me.OriginalRestMins) Mod Me.DayMins) / 60) & "時"
            End Get
        End Property

    End Class
End Namespace
