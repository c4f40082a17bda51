' Shared date helpers for month counts and for picking the later or earlier of two dates. The
' month counts add the year difference times 12 to month numbers from MonthPolicy.EndPolicy and
' StartPolicy.
Namespace humanly

    '日期計算
    Public Class DateCalculate

        '兩日期之間相差的整月份
        Public Shared Function CountMonths(ByVal date1 As Date, ByVal date2 As Date) As Integer
            Dim count As Integer = 0

            ' Reversed dates give 0, while equal dates are still counted.
            If date1 > date2 Then
                Return count
            End If

            ' If both policies return calendar months, 2011-07-04 to 2011-08-01 gives 0 + (8 - 7 +
            ' 1) = 2, counting both end months.
            count = count + (date2.Year - date1.Year) * 12
            count = count + (MonthPolicy.EndPolicy.GetDatetimeMonth(date2) - MonthPolicy.StartPolicy.GetDatetimeMonth(date1) + 1)

            Return count
        End Function

        Public Shared Function CountMonthsReduce(ByVal date1 As Date, ByVal date2 As Date) As Integer
            Dim count As Integer = 0

            ' Counts only whole months, and equal or reversed dates give 0.
            If date1 >= date2 Then
                Return count
            End If

            count = count + (date2.Year - date1.Year) * 12

            '第一月開始於非1號,同月異日20110704,20110801
            If Day(date1) <> 1 And Day(date2) <> Day(date2.AddDays(-Day(date2) + 1).AddMonths(1).AddDays(-1)) Then
                ' Math.Max stops a negative result: 20110704 to 20110720 gives 7 - 7 - 1 = -1,
                ' which becomes 0, and 20110704 to 20110801 also gives 0.
                count = Math.Max(0, count + (MonthPolicy.EndPolicy.GetDatetimeMonth(date2) - MonthPolicy.StartPolicy.GetDatetimeMonth(date1) - 1))
            ElseIf Day(date1) <> 1 And Day(date2) = Day(date2.AddDays(-Day(date2) + 1).AddMonths(1).AddDays(-1)) Then
                count = count + (MonthPolicy.EndPolicy.GetDatetimeMonth(date2) - MonthPolicy.StartPolicy.GetDatetimeMonth(date1))
            ElseIf Day(date1) = 1 And Day(date2) <> Day(date2.AddDays(-Day(date2) + 1).AddMonths(1).AddDays(-1)) Then
                count = count + (MonthPolicy.EndPolicy.GetDatetimeMonth(date2) - MonthPolicy.StartPolicy.GetDatetimeMonth(date1))
            Else
                count = count + (MonthPolicy.EndPolicy.GetDatetimeMonth(date2) - MonthPolicy.StartPolicy.GetDatetimeMonth(date1) + 1)
            End If

            Return count
        End Function

        '取較大的日期
        Public Shared Function Max(ByVal date1 As Date, ByVal date2 As Date) As Date
            If date1 < date2 Then
                Return date2
            End If

            Return date1
        End Function

        '取較小的日期
        Public Shared Function Min(ByVal date1 As Date, ByVal date2 As Date) As Date
            If date1 < date2 Then
                Return date1
            End If

            Return date2
        End Function
    End Class

End Namespace
