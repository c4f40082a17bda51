Imports WELVALIA.CommonClass.CardLog

Namespace Utility
    Public Class TimeCalculate
        ''' <summary>
        ''' NullDateTime (1900-01-01 at midnight) is the sentinel that the Cast and IsDateTimeNull
        ''' methods below treat as "no date". DaySpan is a single day.
        ''' </summary>
        Shared Sub New()
            NullDateTime = Date.Parse("1900-01-01")
            DaySpan = New TimeSpan(1, 0, 0, 0)
        End Sub
        ''' <summary>
        ''' A flat list of alternating start and end TimeSpans. Each NewRange call appends one pair,
        ''' TotalCount sums the pairs, and NewList empties the list.
        ''' </summary>
        Private dtime_list As New ArrayList()

        Public Sub NewList()
            dtime_list.Clear()
        End Sub

        Public Sub NewRange(ByVal from_time As String, ByVal to_time As String)
            Me.NewRange(TimeSpan.Parse(from_time), TimeSpan.Parse(to_time))
        End Sub

        Public Sub NewRange(ByVal from_time As TimeSpan, ByVal to_time As TimeSpan)
            Me.dtime_list.Add(from_time)
            Me.dtime_list.Add(to_time)
        End Sub

        Public Function TotalCount() As TimeSpan
            Return TimeCalculate.TimeSpanCount(Me.dtime_list)
        End Function

        ''' <summary>
        ''' Every element must be a TimeSpan, because each one is cast into the array. An empty list
        ''' gives a zero-length array and a zero total.
        ''' </summary>
        Public Shared Function TimeSpanCount(ByVal dtime_list As ArrayList) As TimeSpan
            Dim dtime_span(dtime_list.Count - 1) As TimeSpan
            For i As Integer = 0 To dtime_list.Count - 1
                dtime_span(i) = dtime_list(i)
            Next

            Return TimeCalculate.TimeSpanCount(dtime_span)
        End Function

        Public Shared Function TimeSpanCount(ByVal dtime_str() As String) As TimeSpan
            Dim dtime_span(dtime_str.Length - 1) As TimeSpan
            For i As Integer = 0 To dtime_str.Length - 1
                dtime_span(i) = TimeSpan.Parse(dtime_str(i))
            Next
            Return TimeCalculate.TimeSpanCount(dtime_span)
        End Function

        ''' <summary>
        ''' Walks from the last index down in steps of two, adding element i minus element i-1. For
        ''' example, {08:00, 12:00, 13:00, 17:00} gives 4h + 4h = 8h. With an odd count the first
        ''' element is left unpaired and ignored. A pair whose end is earlier than its start adds a
        ''' negative amount, and any exception in the loop returns the sum built so far.
        ''' </summary>
        Public Shared Function TimeSpanCount(ByVal dtime_span() As TimeSpan) As TimeSpan
            Dim total_span As New TimeSpan(0, 0, 0)
            Try
                For i As Integer = (dtime_span.Length - 1) To 1 Step -2
                    total_span = total_span.Add(dtime_span(i).Subtract(dtime_span(i - 1)))
                Next
            Catch ex As Exception

            End Try

            Return total_span
        End Function

        ''' <summary>
        ''' The result is to_time minus from_time and is negative when to_time comes first.
        ''' </summary>
        Public Shared Function TimeSpanDiff(ByVal from_time As TimeSpan, _
                                            ByVal to_time As TimeSpan) As TimeSpan
            Dim temp_time(1) As TimeSpan
            temp_time(0) = from_time
            temp_time(1) = to_time
            Return TimeCalculate.TimeSpanCount(temp_time)
        End Function

        Public Shared Function TimeSpanDiff(ByVal from_time As String, _
                                            ByVal to_time As String) As TimeSpan
            Dim temp_time(1) As TimeSpan
            temp_time(0) = TimeSpan.Parse(from_time)
            temp_time(1) = TimeSpan.Parse(to_time)
            Return TimeCalculate.TimeSpanCount(temp_time)
        End Function

        Public Shared Function DateTimeDiff(ByVal from_datetime As DateTime, _
                                   ByVal to_datetime As DateTime) As TimeSpan
            Return to_datetime.Subtract(from_datetime)
        End Function
        ''' <summary>
        ''' Inclusive at both ends, compared in seconds. TimeSpanBetweenEdge below is the exclusive
        ''' form, so a pivot equal to either bound returns False there.
        ''' </summary>
        Public Shared Function TimeSpanBetween(ByVal pivot As TimeSpan, ByVal from_span As TimeSpan, ByVal to_span As TimeSpan) As Boolean
            If pivot.TotalSeconds >= from_span.TotalSeconds And pivot.TotalSeconds <= to_span.TotalSeconds Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Shared Function TimeSpanBetweenEdge(ByVal pivot As TimeSpan, ByVal from_span As TimeSpan, ByVal to_span As TimeSpan) As Boolean
            If pivot.TotalSeconds > from_span.TotalSeconds And pivot.TotalSeconds < to_span.TotalSeconds Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Shared Function DatetimeBetween(ByVal pivot As DateTime, ByVal from_datetime As DateTime, ByVal to_datetime As DateTime) As Boolean
            If DateTime.Compare(from_datetime, pivot) <= 0 And DateTime.Compare(pivot, to_datetime) <= 0 Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' The later of the two starts must be strictly before the earlier of the two ends. Ranges
        ''' that only touch, with the first ending exactly where the second begins, are therefore
        ''' not counted as overlapping.
        ''' </summary>
        Public Shared Function DateTimeOverlap(ByVal Sdatetime1 As Date, ByVal Edatetime1 As Date, _
                                            ByVal Sdatetime2 As Date, ByVal Edatetime2 As Date) As Boolean
            If DateTime.Compare(Greatest_datetime(Sdatetime1, Sdatetime2), Least_datetime(Edatetime1,
Edatetime2)) < 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Shared Function Greatest_datetime(ByVal Datetime1 As Date, ByVal Datetime2 As Date) _
                                                 As Date
            If DateTime.Compare(Datetime1, Datetime2) > 0 Then
                Return Datetime1
            Else
                Return Datetime2
            End If
        End Function

        Public Shared Function Least_datetime(ByVal Datetime1 As Date, ByVal Datetime2 As Date) _
                                              As Date
            If DateTime.Compare(Datetime1, Datetime2) > 0 Then
                Return Datetime2
            Else
                Return Datetime1
            End If
        End Function

        Public Shared Function Greatest(ByVal timespan1 As TimeSpan, ByVal timespan2 As TimeSpan) _
                                        As TimeSpan
            If TimeSpan.Compare(timespan1, timespan2) > 0 Then
                Return timespan1
            Else
                Return timespan2
            End If
        End Function
        Public Shared Function Least(ByVal timespan1 As TimeSpan, ByVal timespan2 As TimeSpan) _
                                     As TimeSpan
            If TimeSpan.Compare(timespan1, timespan2) > 0 Then
                Return timespan2
            Else
                Return timespan1
            End If
        End Function

        ''' <summary>
        ''' Returns the minutes in the intersection of the two ranges. For example, range
        ''' 09:00–12:00 with time 11:00–14:00 takes the later start 11:00 and the earlier end 12:00,
        ''' giving 60. Disjoint ranges give a negative difference, which is clamped to 0, and the
        ''' assignment from TotalMinutes rounds fractional minutes to an integer.
        ''' </summary>
        Public Shared Function GetRangeMinutes(ByVal range_start As TimeSpan, ByVal range_end As TimeSpan, _
                                               ByVal time_start As TimeSpan, ByVal time_end As TimeSpan) As Integer
            Dim Total_minute As Integer
            Total_minute = TimeCalculate.TimeSpanDiff(TimeCalculate.Greatest(range_start,
time_start), TimeCalculate.Least(range_end, time_end)).TotalMinutes
            If Total_minute < 0 Then Return 0
            Return Total_minute
        End Function

        Public Shared Function GetRangeMinutes(ByVal range_start As Date, ByVal range_end As Date, _
                                               ByVal time_start As Date, ByVal time_end As Date) _
                                               As Integer
            Dim Total_minute As Integer
            Total_minute = TimeCalculate.DateTimeDiff(Greatest_datetime(range_start, time_start), _
                                           Least_datetime(range_end, time_end)).TotalMinutes
            If Total_minute < 0 Then Return 0
            Return Total_minute
        End Function

        ''' <summary>
        ''' Builds the intersection of the two ranges as a RangeEntryStruct and passes it, along
        ''' with inps, to res's default member. Any negative result is clamped to 0.
        ''' </summary>
        Public Shared Function GetRangeMinutesNonOverlap(ByVal range_start As Date, ByVal range_end As Date, _
                                               ByVal time_start As Date, ByVal time_end As Date, _
                                               ByVal res As RangeEntries, _
                                               ByVal inps As Integer) _
                                               As Integer
            Dim Total_minute As Integer
            Dim ptr_rng As RangeEntryStruct
            ptr_rng = New RangeEntryStruct(Greatest_datetime(range_start, time_start), _
                                           Least_datetime(range_end, time_end))
            Total_minute = res(ptr_rng, inps)
            If Total_minute < 0 Then Return 0
            Return Total_minute
        End Function

        ''' <summary>
        ''' Both starts and ends are rounded to whole minutes before comparing. Touching ranges
        ''' count as overlapping here, whereas TimeSpanOverlapNotEqual below needs the later start
        ''' to be strictly before the earlier end.
        ''' </summary>
        Public Shared Function TimeSpanOverlap(ByVal Stimespan1 As TimeSpan, ByVal Etimespan1 As TimeSpan, _
                                            ByVal Stimespan2 As TimeSpan, ByVal Etimespan2 As TimeSpan) _
                                            As Boolean
            Dim StartMin, EndMin As Integer
            Dim CompareStart As Boolean = Stimespan1.TotalMinutes > Stimespan2.TotalMinutes
            If CompareStart = True Then
                StartMin = CInt(Stimespan1.TotalMinutes)
            Else
                StartMin = CInt(Stimespan2.TotalMinutes)
            End If

            Dim CompareEnd As Boolean = Etimespan1.TotalMinutes < Etimespan2.TotalMinutes
            If CompareEnd = True Then
                EndMin = CInt(Etimespan1.TotalMinutes)
            Else
                EndMin = CInt(Etimespan2.TotalMinutes)
            End If

            If StartMin <= EndMin Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Shared Function TimeSpanOverlapNotEqual(ByVal Stimespan1 As TimeSpan, ByVal Etimespan1 As TimeSpan, _
                                           ByVal Stimespan2 As TimeSpan, ByVal Etimespan2 As TimeSpan) _
                                           As Boolean
            Dim StartMin, EndMin As Integer
            Dim CompareStart As Boolean = Stimespan1.TotalMinutes > Stimespan2.TotalMinutes
            If CompareStart = True Then
                StartMin = CInt(Stimespan1.TotalMinutes)
            Else
                StartMin = CInt(Stimespan2.TotalMinutes)
            End If

            Dim CompareEnd As Boolean = Etimespan1.TotalMinutes < Etimespan2.TotalMinutes
            If CompareEnd = True Then
                EndMin = CInt(Etimespan1.TotalMinutes)
            Else
                EndMin = CInt(Etimespan2.TotalMinutes)
            End If

            If StartMin < EndMin Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Gives the calendar-row week of the month, with weeks starting on Sunday. It begins from
        ''' the 7-day block number and adds one when the day falls earlier in the week than the 1st.
        ''' For example, if the 1st is a Wednesday (3), Monday the 6th gives block 1, and 1 &lt; 3
        ''' lifts it to week 2.
        ''' </summary>
        Public Shared Function GetWeekOfDay(ByVal dated As DateTime) As Int32
            Dim intWeekNum As Int32 = Math.Floor(((dated.Day - 1) / 7)) + 1
            Dim LastM As DateTime = New Date(dated.Year, dated.Month, 1)
            If CInt(dated.DayOfWeek) < CInt(LastM.DayOfWeek) Then
                intWeekNum = intWeekNum + 1
            End If

            Return intWeekNum
        End Function

        ''' <summary>
        ''' Counts plain 7-day blocks from the 1st, so days 1–7 give 1 and days 8–14 give 2,
        ''' whatever weekday the month starts on.
        ''' </summary>
        Public Shared Function GetWeekOfDayTh(ByVal dated As DateTime) As Int32
            Return Math.Floor(((dated.Day - 1) / 7)) + 1
        End Function

        Public Shared ReadOnly DaySpan As TimeSpan
        Public Shared ReadOnly NullDateTime As DateTime
        Public Shared ReadOnly NullDateString As String
        ''' <summary>
        ''' Exact comparison with the 1900-01-01 midnight sentinel, so a 1900-01-01 value with any
        ''' time of day is not treated as null. The string overload below throws on text
        ''' DateTime.Parse rejects.
        ''' </summary>
        Public Shared Function IsDateTimeNull(ByVal dated As DateTime) As Boolean
            If DateTime.Compare(NullDateTime, dated) = 0 Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Shared Function IsDateTimeNull(ByVal date_str As String) As Boolean
            Return IsDateTimeNull(DateTime.Parse(date_str))
        End Function
        ''' <summary>
        ''' An empty string, Nothing (which Visual Basic compares equal to ""), or unparsable text
        ''' all map to the sentinel instead of throwing.
        ''' </summary>
        Public Shared Function CastNullDateTime(ByVal dated_str As String) As DateTime
            If dated_str = "" Then
                Return NullDateTime
            Else
                Dim rtn As DateTime
                Try
                    rtn = DateTime.Parse(dated_str)

                Catch ex As Exception
                    rtn = NullDateTime
                End Try

                Return rtn
            End If

        End Function
        ''' <summary>
        ''' Falls back to other formats only when the normal parse yields the sentinel. An
        ''' 18-character string is read as a number of ticks, and six "-"-separated parts are read
        ''' as year, month, day, hour, minute and second. Anything else returns the sentinel, while
        ''' a Nothing argument reaches Length and throws.
        ''' </summary>
        Public Shared Function CastRestfulDatetime(ByVal datedStr As String) As DateTime
            Dim result As DateTime = CastNullDateTime(datedStr)
            If DateTime.Compare(result, NullDateTime) <> 0 Then
                Return result
            Else
                '1900-01-01
                If datedStr.Length = 18 Then
                    result = New Date(Double.Parse(datedStr))
                    Return result
                End If
                Dim dateds As String() = datedStr.Split("-")

                If dateds.Length = 6 Then

                    result = New DateTime(CType(dateds(0), Integer), _
                                           CType(dateds(1), Integer), _
                                           CType(dateds(2), Integer), _
                                           CType(dateds(3), Integer), _
                                           CType(dateds(4), Integer), _
                                           CType(dateds(5), Integer)
                                           )
                    Return result
                Else
                    Return NullDateTime
                End If
            End If

        End Function
        ''' <summary>
        ''' Inverse of CastNullDateTime: the sentinel becomes "", and any other value keeps only its
        ''' date part as yyyy-MM-dd.
        ''' </summary>
        Public Shared Function DeCastNullDateTime(ByVal dated As DateTime) As String
            If IsDateTimeNull(dated) Then
                Return ""
            Else
                Dim rtn As String
                rtn = dated.ToString("yyyy-MM-dd")
                Return rtn
            End If

        End Function
        ''' <summary>
        ''' Converts a count of minutes to hours and minutes joined by ":". For example, 135 gives
        ''' h=2 and m=15. Zero returns "", and Fix truncates toward zero, so -75 gives -1 and -15.
        ''' </summary>
        Public Shared Function GetFormattedTime(ByVal t As Integer) As String
            If t = 0 Then
                Return ""
            Else
                Dim h As Integer = Fix(t / 60)
                Dim m As Integer = t Mod 60
                Return StringUtility.ChangeNumberFormat(h) + ":" + StringUtility.ChangeNumberFormat(m)
            End If
        End Function
        ''' <summary>
        ''' The hour is left unpadded and the minute is padded to two digits, so 9:05 comes out as
        ''' "9:05".
        ''' </summary>
        Public Shared Function GetTimeString(ByVal datetime As DateTime) As String
            Dim min As String = ""
            If datetime.Minute < 10 Then
                min = "0" & datetime.Minute
            Else
                min = datetime.Minute
            End If
            Return datetime.Hour & ":" & min
        End Function
        ''' <summary>
        ''' applyTime must contain at least "H:m". Fewer than two parts throws, any seconds part is
        ''' ignored, and hours of 24 or more carry into the following day through AddHours.
        ''' </summary>
        Public Shared Function GetDateTimeByDateAndTimeString(ByVal applyDate As Date, ByVal applyTime As String) As DateTime
            Dim rtn As DateTime = applyDate.Date
            Dim timeList As String() = applyTime.Split(":")
            rtn = rtn.AddHours(CInt(timeList(0)))
            rtn = rtn.AddMinutes(CInt(timeList(1)))
            Return rtn
        End Function
        '取得加班用的申請時數
        Public Shared Function GetHoursChop(ByVal applMins As Integer, _
                                                      ByVal vacation_info As dayoff.ClassVacationData, _
                                                      ByVal user_info As dayoff.ClassUserData, _
                                                      ByVal sdatetime As Date) As String
            ' Exact hours are shown when either the general setting is "1", or the special setting
            ' is "1" and the user's Postid is in the special hashtable. Whole hours print as an
            ' integer and the rest with two decimals, so 120 gives "2" and 90 gives "1.50".
            ' Because Or is not short-circuiting, the hashtable lookup runs even when the first
            ' setting is "1".
            EZFn.DeBugWrite("GetHoursChop.applMins=" & applMins)
            EZFn.DeBugWrite("GetHoursChop.user_info.Postid:" & user_info.Postid)
            EZFn.DeBugWrite("GetHoursChop.OvertimeUtility.SpecialAddatUnitPostcodeHashTable.Contains(user_info.Postid.ToString):" & Overtime.OvertimeUtility.SpecialAddatUnitPostcodeHashTable.Contains(user_info.Postid.ToString))
            If Param.Current.Application("OverAppl.RealHoursChop") = "1" Or _
                    (Param.Current.Application("OverAppl.SpecialRealHoursChop") = "1" _
                     And Overtime.OvertimeUtility.SpecialAddatUnitPostcodeHashTable.Contains(user_info.Postid.ToString()) _
                     ) Then
                EZFn.DeBugWrite("加班申請時數顯示零頭")
                EZFn.DeBugWrite("applMins Mod 60=" & (applMins Mod 60).ToString())
                If applMins Mod 60 = 0 Then
                    Return (applMins / 60).ToString()
                Else
                    Return (applMins / 60).ToString("F2")
                End If
            End If
            EZFn.DeBugWrite("加班申請時數不顯示零頭")

            ' When DayType is 1, the result is the number of whole units of (minutes per unit ×
            ' BaseTime). The minutes per unit come from that day's hum_wkrecord Inps when a record
            ' exists, and from the class setting's WorkMinutes otherwise.
            If vacation_info.Vacation.DayType = 1 Then

                Dim hwStruct As New hum_wkrecord.HumWkrecordStruct(user_info.Uid, sdatetime)

                If hwStruct.HaveData = True Then
                    Return Fix(applMins / (hwStruct.Inps * vacation_info.Vacation.BaseTime)).ToString()
                Else
                    Return Fix(applMins / (user_info.HumClasssetStruct.WorkMinutes * _
                                             vacation_info.Vacation.BaseTime)).ToString()
                End If
            Else
                ' Otherwise hours are floored to a multiple of BaseTime. For example, 250 minutes
                ' with BaseTime 2 gives Fix(250/120) = 2, and 2 × 2 = "4".
                Return (Fix(applMins / (60 * vacation_info.Vacation.BaseTime)) _
                                     * vacation_info.Vacation.BaseTime).ToString()
            End If
        End Function

    End Class
End Namespace
