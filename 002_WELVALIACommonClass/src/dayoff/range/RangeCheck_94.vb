' Validates leave tied to a date entered in the input area, which the messages call the (expected)
' delivery date. Check only tests rule presence (flag 14) and then defers to the inherited Check.
' SecondCheck requires that date: it must be present and parseable, and the start and end dates
' must not fall after it. It then applies the limit (flag 13) and OverLimitButStill (flag 50).
' UsedMins passes that date as raw text to a stored procedure.
Imports System.Data
Imports WELVALIA.CommonClass.Db
Imports System.Web
Imports System
Imports System.Collections


Namespace dayoff.range

''' <summary>
''' 假別：產檢假
''' </summary>
Public Class RangeCheck_94
    Inherits RangeCheckParent

    Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub

    ''' <summary>
    ''' 二次檢查
    ''' </summary>
    Overrides Function SecondCheck() As RangeReturn

        Dim r As RangeReturn = New RangeReturn
        ' Without an input area, the second check passes at once and skips both the date and the
        ' limit tests.
        If (input_from Is Nothing) Then
            r.Pass = True
            r.Flag = 1
            Return r
        End If

        If (input_from.LimitDate = "") Then
            r.Flag = 18
            r.Information = "未輸入(預定)分娩日期"
            Return r
        End If
        Dim birthday As Date = New Date
        ' Text that cannot be read as a date fails with Formatfail.
        If Not DateTime.TryParse(input_from.LimitDate, birthday) Then
            r.Flag = RangeReturn.Flags.Formatfail
            r.Information = "(預定)分娩日期格式錯誤"
            Return r
        End If

        Dim sdate As DateTime = Sdatetime.Date
        Dim edate As DateTime = Edatetime.Date
        ' Only date parts are compared, so leave ending on the entered date passes and leave
        ' ending a day later gets flag 17.
        If (sdate.CompareTo(birthday) > 0 Or edate.CompareTo(birthday) > 0) Then
            r.Flag = 17
            r.Information = "申請日期須於分娩日期之前"
            Return r
        End If

        'check limit
        If Not Me.LimitCheck Then
            r.Flag = 13
            r.Information = "申請時數超過上限"
            Return r
        End If
        'end of check limit
        If OverLimitButStill Then
            r.Flag = 50
            r.Information = RangeReturn.Message(r.Flag)
            r.Pass = True
            Return r
        End If

        r.Pass = True
        r.Flag = 1
        Return r
    End Function

    Overrides Function Check() As RangeReturn
        Dim r As RangeReturn = New RangeReturn
        If Vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
            r.Flag = 14
            Return r
        End If

        Return MyBase.Check()
    End Function

    ''' <summary>
    ''' UsedMins reads input_from.LimitDate, so input_from must be set whenever this property is
    ''' read.
    ''' </summary>
    Protected Overrides ReadOnly Property UsedMins() As Integer
        Get
            Dim dbnt As GenericDb
            dbnt = GenericDb.GetDbInstance()
            dbnt.NewCommand("humanly")
            dbnt.CommandText = "[WELVALIA.CommonClass.dayoff.RangeCheck_27_1]"
            dbnt.CommandType = CommandType.StoredProcedure
            dbnt.ParametersAdd("@__uid", user_info.Uid)
            dbnt.ParametersAdd("@__vaid", vacation_info.Vacation.Vaid)
            dbnt.ParametersAdd("@__limitdate", input_from.LimitDate)
            Dim total As Integer
            ' Any failure of the query or the conversion, including a null result, counts as 0
            ' minutes used.
            Try
                total = CType(dbnt.ExecuteScalar(), Integer)
            Catch ex As Exception
                total = 0
            End Try
            Return total
        End Get
    End Property
End Class

End Namespace
