Imports WELVALIA.CommonClass.CardLog
Imports WELVALIA.CommonClass.hum_classset

Namespace Attendance
    ' Leave minutes within a day's shift and night-allowance minutes, worked by hand for the
    ' day shift 08:00-12:00 / 13:00-17:00 (DayMins 480).
    Public Class DayMinutesTests
        Public Sub New()
            StandIn.Reset()
        End Sub

        <Theory>
        <InlineData(False, "07:00", "18:00", 480)>   ' clipped to 08:00-17:00 = 540, less the 60-minute rest
        <InlineData(False, "10:00", "12:30", 120)>   ' 150 less the 30 minutes of rest it covers
        <InlineData(False, "12:30", "15:00", 120)>
        <InlineData(False, "12:10", "12:50", 0)>     ' wholly within the rest
        <InlineData(False, "15:00", "14:00", 0)>     ' start after end
        <InlineData(True, "07:00", "18:00", 660)>    ' holiday with HolidayUseClassset 0: the raw span
        Public Sub GetDayMinutesClipsToTheShiftAndTakesOffTheRest(holiday As Boolean, st As String, et As String, minutes As Integer)
            AttendanceData.Settings("CardLogUtility.HolidayUseClassset", "0")
            Assert.Equal(minutes, CardLogUtility.GetDayMinutes(holiday, st, et, New HumClasssetStruct(AttendanceData.ShiftRow())))
        End Sub

        ' The day's cap follows ClasssetRole.WorktimeNt: "0" counts the Nt minutes (180 + 180).
        <Fact>
        Public Sub GetDayMinutesIsCappedAtTheDayMinutes()
            Dim shift As New HumClasssetStruct(AttendanceData.ShiftRow("humcs_ntaminps=180", "humcs_ntpminps=180"))
            AttendanceData.Settings()
            Assert.Equal(480, CardLogUtility.GetDayMinutes(True, "07:00", "18:00", shift))
            AttendanceData.Settings("ClasssetRole.WorktimeNt", "0")
            Assert.Equal(360, CardLogUtility.GetDayMinutes(False, "07:00", "18:00", shift))
        End Sub

        <Theory>
        <InlineData("09:00", "15:00", "", 300)>       ' 09:00-12:00 and 13:00-15:00
        <InlineData("09:10", "12:45", "0", 170)>      ' flexible morning end 12:30 cut back to 12:00
        <InlineData("09:10", "12:45", "1", 180)>      ' rest added: 09:10-12:30 = 200, whole hours 180
        Public Sub GetDayMinutesCrossSumsTheMorningAndAfternoonOverlaps(st As String, et As String, addRest As String, minutes As Integer)
            AttendanceData.Settings("GetDayMinutes.IsCalTotalmonMonEtAddApplSdtMins", addRest)
            Dim shift As New HumClasssetStruct(AttendanceData.ShiftRow("humcs_isToElpmet=1", "humcs_havebuff=1"))
            Assert.Equal(minutes, CardLogUtility.GetDayMinutes_cross(False, st, et, shift, False))
        End Sub

        ' A night shift 22:00-02:00 / 03:00-07:00: leave 23:00 to 05:00 the next morning.
        <Fact>
        Public Sub GetDayMinutesCrossFollowsANightShiftPastMidnight()
            AttendanceData.Settings("CardLogUtility.HolidayUseClassset", "0")
            Dim night As New HumClasssetStruct(AttendanceData.ShiftRow("humcs_ntamst=22:00", "humcs_ntamet=02:00", "humcs_ntametCross=1",
                "humcs_ntpmst=03:00", "humcs_ntpmstCross=1", "humcs_ntpmet=07:00", "humcs_ntpmetCross=1"))
            Assert.Equal(180 + 120, CardLogUtility.GetDayMinutes_cross(False, "23:00", "05:00", night, False))
            Assert.Equal(300, CardLogUtility.GetDayMinutes_cross(True, "10:00", "15:00", night, True))   ' holiday: raw span
        End Sub

        <Theory>
        <InlineData("16:00", "20:00", 2, 150)>   ' counted from the shift end 17:30
        <InlineData("18:00", "20:00", 2, 120)>
        <InlineData("16:00", "17:00", 2, 0)>     ' ends before the shift end
        <InlineData("16:00", "20:00", 3, 240)>   ' mode 3 counts the whole span
        <InlineData("16:00", "20:00", 1, 0)>
        Public Sub GetDayNightAllowCountsPastTheShiftEnd(st As String, et As String, mode As Integer, minutes As Integer)
            Assert.Equal(minutes, CardLogUtility.GetDayNightAllow(st, et, "17:30", mode))
        End Sub
    End Class
End Namespace
