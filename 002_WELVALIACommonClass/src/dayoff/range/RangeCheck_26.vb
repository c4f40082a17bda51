' Checks an application for this vacation type against one rule, chosen by the Origin value typed
' into the input area. SecondCheck walks the rule list from the end and leaves Rule.Index on the
' first rule whose Type is at or below Origin (Origin times 4 when TypeMode is on). It then calls
' LimitCheck before reading OverLimitButStill, because LimitCheck is what sets that flag.
' LimitCheck subtracts the minutes from IsUsedVaid27 from HaveMins before comparing with ApplMins.
Imports System
Imports System.Collections
Imports WELVALIA.CommonClass.dayoff.range
Imports WELVALIA.CommonClass.Db


Namespace dayoff.range
''' <summary>
''' 流產假
''' </summary>
''' <remarks></remarks>
Public Class RangeCheck_26
    Inherits RangeCheckParent

    Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As Date, ByVal Edatetime As Date, _
                   ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub

    Public Overloads Overrides Function SecondCheck() As RangeReturn
        Dim rr As New RangeReturn()

        ' Without an input area there is nothing to validate, so the application passes with flag
        ' 1.
        If input_from Is Nothing Then
            rr.Pass = True
            rr.Flag = 1
            Return rr
        End If

        ' Origin 0 counts as not entered: flag 15, and Pass is not set.
        If input_from.Origin = 0 Then
            rr.Flag = 15
            rr.Information = "未輸入懷孕月數"
            Return rr
        End If

        ' 獲取適用的規則'
        Dim ruleFound As Boolean
        ruleFound = False

        Dim i As Integer
        ' Example: rule Types 1, 3, 5 in index order and Origin 4 with TypeMode off. Index 2 fails
        ' (4 < 5) and index 1 matches (4 ≥ 3), so it stays selected. With TypeMode on, Origin 2 is
        ' compared as 8 and index 2 matches.
        For i = vacation_info.Rule.Count - 1 To 0 Step -1
            vacation_info.Rule.Index = i

            If TypeMode Then
                If CInt(input_from.Origin) * 4 >= CInt(vacation_info.Rule.Type) Then
                    ruleFound = True
                    Exit For
                End If
            Else
                If CInt(input_from.Origin) >= CInt(vacation_info.Rule.Type) Then
                    ruleFound = True
                    Exit For
                End If
            End If
        Next

        If ruleFound = False Then
            rr.Flag = 20
            rr.Information = "未找到對應的流產假規則"
            vacation_info.Rule.Index = 0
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

        rr.Pass =True
        rr.Flag = 1
        Return rr
    End Function

    Public ReadOnly Property TypeMode() As Boolean
        Get
            ' Only a setting value of 1 turns the scaled comparison on; a missing or different
            ' value leaves it off.
            If Param.Current.Application("RangeCheck_26.TypeMode") = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Protected Overrides Function LimitCheck() As Boolean
        ' Example: HaveMins 4800 less 960 from IsUsedVaid27 leaves 3840. ApplMins 3840 passes,
        ' while 4000 passes only when Vacation.Still allows it, which also sets OverLimitButStill.
        ' Nothing here clears the flag, so once set it stays set for this instance.
        If ApplMins > HaveMins - IsUsedVaid27() Then
            If vacation_info.Vacation.Still Then
                OverLimitButStill = True
                Return True
            Else
                Return False
            End If
        End If

        Return True
    End Function

    Public Overloads Overrides Function Check() As RangeReturn
        Dim rr As New RangeReturn()

        ' Or evaluates both sides. A vacation marked as having no rule, or an empty rule list,
        ' yields flag 14 with no message.
        If vacation_info.Vacation.Haverule = False Or vacation_info.Rule.Count = 0 Then
            rr.Flag = 14
            Return rr
        End If

        Return MyBase.Check()
    End Function

    Protected Overridable Shadows Property OverLimitButStill() As Boolean
        Get
            Return overlimit_still
        End Get
        Set(ByVal value As Boolean)
            overlimit_still = value
        End Set
    End Property
    Private overlimit_still As Boolean = False

    ''' <summary>
    ''' Minutes from the stored procedure for this user and start date. No value counts as 0; any
    ''' exception is passed to the caller.
    ''' </summary>
    Public Function IsUsedVaid27() As Integer
        Dim cmd As GenericDb = GenericDb.GetDbInstance()

        cmd.NewCommand("humanly")
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.RangeCheck_26_1]"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.ParametersAdd("@__uid", user_info.Uid)
        cmd.ParametersAdd("@__date", Sdatetime)
        Dim useRest As Integer

        Try
            Dim result As Object = cmd.ExecuteScalar
            If Not IsDBNull(result) Then useRest = result
        Catch ex As Exception
            Throw
        End Try

        Return useRest
    End Function
End Class
End Namespace
