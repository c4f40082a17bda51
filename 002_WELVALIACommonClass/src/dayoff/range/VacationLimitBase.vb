' Base for range checks on vacation types with a custom limit. It creates an empty RangeReturn for
' subclasses to fill, and it counts used minutes only within the custom limit window.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.appl.dayoff
Imports System.Web.UI

Namespace dayoff.range

    Public MustInherit Class VacationLimitBase
        Inherits RangeCheckParent

        Protected ResultValue As RangeReturn

        Public Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As IInputArea, ByVal pg As Page, ByVal selectedSigntimeList As ArrayList)
            MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)

            Dim result As New RangeReturn
            Me.ResultValue = result
        End Sub

        Protected Function CustomizeChceck() As Boolean
            ' Fails when the request exceeds the remaining balance. For example, HaveMins 960 and
            ' UsedMins 480 leave 480, so an ApplMins of 600 fails and an ApplMins of 480 passes.
            If ApplMins > HaveMins - UsedMins Then
                Return False
            End If

            Return True
        End Function

        Protected Overrides ReadOnly Property UsedMins() As Integer
            Get
                ' And does not short-circuit, so VacationLimit.Count is evaluated even when
                ' HaveCustomize is False. The Count test keeps Sdate and Edate from being read
                ' when no limit row exists. Without a custom limit, nothing counts as used.
                If vacation_info.Vacation.HaveCustomize And vacation_info.VacationLimit.Count > 0 Then
                    Return ProcessUtility.GetUsedMins(user_info.Uid, vacation_info.Vacation.Vaid, vacation_info.VacationLimit.Sdate, vacation_info.VacationLimit.Edate)
                Else
                    Return 0
                End If
            End Get
        End Property

    End Class
End Namespace
