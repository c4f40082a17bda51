' Validates leave tied to an entered death date and a relation. SecondCheck requires the date and
' selects the rule whose Type equals the chosen relation by moving Rule.Index. The index then
' stays on that rule for every later read of vacation_info.Rule. SecondCheck next checks that the
' request ends within the rule's day window from GetDeadLine, then applies the limit test.
' UsedMins passes the relation, date and referenced note to the used-minutes query.
Imports WELVALIA.CommonClass.Utility

Namespace dayoff.range
Public Class RangeCheck_16
    Inherits RangeCheckParent

#Region "建構子"
    Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, _
           ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, _
           ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, _
            ByVal pg As Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub
#End Region

    Public Overrides Function SecondCheck() As RangeReturn
        Dim ResultValue As New RangeReturn
        ' Without an input area there is no date or relation to check. The request passes, and
        ' UsedMins, which reads input_from, is never reached.
        If input_from Is Nothing Then
            With ResultValue
                .Pass = True
                .Flag = RangeReturn.Flags.PASS
            End With
            Return ResultValue
        End If

        If input_from.LimitDate = "" Then
            ResultValue.Flag = RangeReturn.Flags.WithoutReference
            ResultValue.Information = "未輸入死亡日期"
            Return ResultValue
        End If
        Dim issearched As Boolean = False
        ' The loop stops with Rule.Index on the first rule whose Type matches Origin, and
        ' Rule.Limit and the limit test below read that rule.
        For _i As Integer = 0 To vacation_info.Rule.Count - 1
            vacation_info.Rule.Index = _i
            If vacation_info.Rule.Type = input_from.Origin Then
                issearched = True
                Exit For
            End If
        Next
        If Not issearched Then
            ResultValue.Flag = RangeReturn.Flags.InvalidRelation
            ResultValue.Information = "未找到對應的親屬規則"
            ' Index is reset to 0 on failure, so vacation_info does not stay on the last rule
            ' scanned.
            vacation_info.Rule.Index = 0
            Return ResultValue
        End If

        ' A Limit of 0 skips the date window entirely.
        If vacation_info.Rule.Limit <> 0 Then
            ' ldate receives the parsed death date. Text that TryParse rejects is reported with
            ' the same WithoutReference flag as a missing date.
            Dim ldate As New DateTime
            Dim deathdate As New DateTime

            ' 20100409
            ' 死亡限制日期到 當日

            If DateTime.TryParse(input_from.LimitDate, ldate) Then
                deathdate = ldate
            Else
                ResultValue.Flag = RangeReturn.Flags.WithoutReference
                ResultValue.Information = String.Concat("死亡日", input_from.LimitDate, "非有效時間範圍")
                Return ResultValue
            End If


            ' 20100409
            ' 計算得到限制日期
            ' 死亡假在 N天內申請,起訖時間應當 <=  請假截至日期
            ' 依照N天計算出的限制日期
            Dim limitdate As DateTime = Me.GetDeadLine(deathdate, LimitTypes.days, vacation_info.Rule.Limit, 0, vacation_info)

            ' 20100409
            ' 開始時間 必須小於限制日期
            ' 結束時間 必須等於等於限制日期
            Dim usestart As Date = Edatetime.Date
            ' usestart holds the request's end date. It must fall between the death date and the
            ' deadline, both inclusive, and the start date is not tested.
            If usestart.CompareTo(deathdate) >= 0 And usestart.CompareTo(limitdate) <= 0 Then

            Else
                ResultValue.Flag = RangeReturn.Flags.OutOfRange
                ' The message states the rule's day count, not the computed deadline.
                ResultValue.Information = String.Concat("申請日期未於", vacation_info.Rule.Limit, "日內")
                Return ResultValue
            End If
        End If

        ' A limit failure is reported as Overlimit with Pass unset. An allowed overdraft passes
        ' below as Shortage.
        If LimitCheck() = False Then
            ResultValue.Flag = RangeReturn.Flags.Overlimit
            ResultValue.Information = "申請時數超過上限"
            Return ResultValue
        End If

        If OverLimitButStill = True Then
            With ResultValue
                .Flag = RangeReturn.Flags.Shortage
                .Information = RangeReturn.Message(ResultValue.Flag)
                .Pass = True
            End With
            Return ResultValue
        End If

        With ResultValue
            .Pass = True
            .Flag = RangeReturn.Flags.PASS
        End With
        Return ResultValue
    End Function

    Protected Overrides ReadOnly Property UsedMins() As Integer
        Get
            ' Passes the relation, the entered date and the referenced note to
            ' ProcessUtility.GetUsedMins. Reading input_from here depends on SecondCheck having
            ' returned early when it is Nothing.
            Return ProcessUtility.GetUsedMins(vacation_info, user_info, input_from.Origin, input_from.LimitDate, input_from.From)
        End Get
    End Property

    Public Overrides Function Check() As RangeReturn
        Dim ResultValue As New RangeReturn
        '2010-01-11 add judgement about vacation_info.rule is null,
        If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
            ' A vacation with no rules fails here before the inherited checks run, which
            ' SecondCheck relies on because it loops over the rules.
            With ResultValue
                .Flag = RangeReturn.Flags.RuleLost
            End With
            Return ResultValue
        End If

        Return MyBase.Check()
    End Function
End Class
End Namespace
