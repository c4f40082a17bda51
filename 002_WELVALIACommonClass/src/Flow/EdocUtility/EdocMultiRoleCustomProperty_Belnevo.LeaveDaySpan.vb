Namespace Flow.EdocUtility
Partial Public Class EdocMultiRoleCustomProperty_Belnevo

    ''' <summary>
    ''' Widens one leave day from its shift hours to the whole part of the leave on that day, as
    ''' NoteDetail does when it ignores shifts: from the note's start on its first day, else 00:00,
    ''' to the note's end on its last day, else 23:59. Lessons outside the shift are then asked
    ''' for too. A span already wider (an overnight shift) is kept.
    ''' </summary>
    Protected Sub SetSEdatetime(ByRef sDate As Date, ByRef eDate As Date, ByVal userInfo As dayoff.ClassUserData, ByVal noteSdt As Date, ByVal noteEdt As Date)
        Dim dated As Date = sDate.Date
        Dim dayStart As Date = dated
        Dim dayEnd As Date = dated.AddMinutes(23 * 60 + 59)
        If dated = noteSdt.Date Then
            dayStart = noteSdt
        End If
        If dated = noteEdt.Date Then
            dayEnd = noteEdt
        End If
        If dayStart < sDate Then
            sDate = dayStart
        End If
        If dayEnd > eDate Then
            eDate = dayEnd
        End If
    End Sub

End Class
End Namespace
