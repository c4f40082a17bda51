' Validates leave that may have to reference an earlier note, under a quota of Rule.Limit days.
' Check rejects a vacation without rules before the inherited checks run. SecondCheck, when an
' input area exists and the history setting is not "0", requires a referenced note that
' ProcessUtility.GetHumNote can find. It then applies the limit test and reports an allowed
' overdraft as Shortage.
Imports WELVALIA.CommonClass.Utility

Namespace dayoff.range
Public Class RangeCheck_15
    Inherits RangeCheckParent

    Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, _
                  ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, _
                  ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, _
                  ByVal pg As Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub

    Protected ReadOnly Property IsSickHistoryVisible() As Boolean
        Get
            ' Only the exact value "0" turns the reference requirement off. Any other value turns
            ' it on.
            If Param.Current.Application("Dayoff.IsSickHistoryVisible") = "0" Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Overrides Function SecondCheck() As RangeReturn
        Dim ResultValue As New RangeReturn
        ' With no input area, the reference-note checks are skipped entirely and the request goes
        ' straight to the limit test.
        If (Not input_from Is Nothing) Then
            If IsSickHistoryVisible Then
                ' 20100409
                ' 未選取先前的假單
                If (input_from.From = False) Then
                    ' A From equal to False means no earlier note was chosen.
                    ResultValue.Flag = RangeReturn.Flags.WithoutReferenceNote
                    ResultValue.Information = "未有任何原病假單"
                    Return ResultValue
                End If
                '  20100409
                ' 原始請假申請不合法(已產生對應的請假單)
                Dim dt As DataTable = ProcessUtility.GetHumNote(input_from.From)
                ' The chosen note must still resolve through GetHumNote. An empty table rejects
                ' the request with a message taken from application settings.
                If (dt.Rows.Count = 0) Then
                    ResultValue.Flag = RangeReturn.Flags.InvalidReferenceNote
                    ResultValue.Information = Param.Current.Application("RangeCheck_15.NoneVacation")
                    Return ResultValue
                End If

            End If

        End If
        ' 取得過去一年已請時數
        Dim enddate As DateTime = DateTime.Now
        ' getusedmins 是自動計算分鐘數，回傳值內含日期總計分鐘
        ' 不須/日期
        Dim usedminsArray As Integer = ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, enddate.AddMonths(-vacation_info.Rule.Type), enddate)
        ' A failed limit test returns Overlimit with Pass unset. An overdraft that is allowed
        ' passes below as Shortage.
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

        ResultValue.Pass = True
        ResultValue.Flag = RangeReturn.Flags.PASS
        Return ResultValue

    End Function
    Protected Overrides ReadOnly Property HaveMins() As Integer
        Get
            ' Example: Rule.Limit 30 with DayMins 480 gives a quota of 14400 minutes.
            Return vacation_info.Rule.Limit * user_info.DayMins
        End Get
    End Property

    Public Overrides Function Check() As RangeReturn
        Dim ResultValue As New RangeReturn
        '2010-01-11 add judgement about vacation_info.rule is null,
        If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
            ' A vacation with no rules fails here with only RuleLost set.
            With ResultValue
                .Flag = RangeReturn.Flags.RuleLost
            End With
            Return ResultValue
        End If

        ' All remaining validation is delegated to the inherited Check.
        Return MyBase.Check()

    End Function
End Class
End Namespace
