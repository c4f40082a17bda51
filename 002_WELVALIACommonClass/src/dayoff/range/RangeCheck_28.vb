' Checks an application that must lie wholly before the delivery date entered in the input area.
' It then applies the base LimitCheck and, when OverLimitButStill is set, passes with flag 50.
' UsedMins replaces the base count with a stored-procedure query keyed by user, this vacation's
' Vaid and the delivery date, and it reruns that query on each read. Check rejects a vacation with
' no rule using flag 14 before deferring to the base class.
Imports System
Imports System.Web
Imports System.Collections
Imports WELVALIA.CommonClass.Db

Namespace dayoff.range
''' <summary>
''' 產前假
''' </summary>
''' <remarks></remarks>
Public Class RangeCheck_28
    Inherits RangeCheckParent

    Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, _
               ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub

    Public Overloads Overrides Function SecondCheck() As RangeReturn
        Dim rr As New RangeReturn()

        If input_from Is Nothing Then
            rr.Pass = True
            rr.Flag = 1
            Return rr
        End If

        ' A LimitDate of Nothing also compares equal to an empty string here, so it gets flag 15
        ' as well.
        If input_from.LimitDate = "" Then
            rr.Flag = 15
            rr.Information = "未輸入(預定)分娩日期"
            Return rr
        End If

        ' Date.Parse throws on unreadable text, so a malformed entry surfaces as an exception, not
        ' a flag.
        Dim SLimitdate As DateTime = Date.Parse(input_from.LimitDate)
        Dim Sdate As DateTime = Me.Sdatetime.Date
        Dim Edate As DateTime = Me.Edatetime.Date

        ' Both dates, with the time dropped, must be strictly earlier. A leave that ends on the
        ' delivery day itself gets flag 17.
        If Not (Sdate.CompareTo(SLimitdate) < 0 And Edate.CompareTo(SLimitdate) < 0) Then
            rr.Flag = 17
            rr.Information = "申請日期須於分娩日期之前"
            Return rr
        End If

        If LimitCheck() = False Then
            rr.Flag = 13
            rr.Information = "申請時數超過上限"
            Return rr
        End If

        If OverLimitButStill Then
            rr.Flag = 50
            rr.Information = RangeReturn.Message(rr.Flag)
            rr.Pass = True
            Return rr
        End If

        rr.Pass = True
        rr.Flag = 1

        Return rr
    End Function

    ''' <summary>
    ''' 查看已用的制度內時數
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides ReadOnly Property UsedMins() As Integer
        Get
            ' Same procedure as RangeCheck_27, with this type's Vaid and the delivery date. No
            ' value counts as 0 used; a failed query throws.
            Dim cmd As GenericDb = GenericDb.GetDbInstance()

            cmd.NewCommand("humanly")
            cmd.CommandText = "[WELVALIA.CommonClass.dayoff.RangeCheck_27_1]"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.ParametersAdd("@__uid", user_info.Uid)
            cmd.ParametersAdd("@__vaid", vacation_info.Vacation.Vaid)
            cmd.ParametersAdd("@__limitdate", input_from.LimitDate)
            Dim useRest As Integer

            Try
                Dim result As Object = cmd.ExecuteScalar
                If Not IsDBNull(result) Then useRest = result
            Catch ex As Exception
                Throw
            End Try

            Return useRest
        End Get
    End Property

    Public Overloads Overrides Function Check() As RangeReturn
        Dim rr As New RangeReturn()

        ' Or evaluates both sides; either condition alone returns flag 14 with no message.
        If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
            rr.Flag = 14
            Return rr
        End If

        Return MyBase.Check()
    End Function

End Class
End Namespace
