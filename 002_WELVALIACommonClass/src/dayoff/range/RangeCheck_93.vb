Imports System.Data
Imports WELVALIA.CommonClass.Db
Imports System.Web
Imports System
Imports System.Collections


Namespace dayoff.range

''' <summary>
''' Reuses all of RangeCheck_62's range checking and replaces only how the signed-time total for a
''' period is counted.
''' </summary>
Public Class RangeCheck_93
    Inherits RangeCheck_62

    Sub New(ByVal vacation_info As ClassVacationData, ByVal user_info As ClassUserData, ByVal Sdatetime As DateTime, ByVal Edatetime As DateTime, ByVal detail As NoteDetail, ByVal input_from As appl.dayoff.IInputArea, ByVal pg As System.Web.UI.Page, ByVal selectedSigntimeList As ArrayList)
        ' All arguments go straight to RangeCheck_62, which keeps them as its own state.
        MyBase.New(vacation_info, user_info, Sdatetime, Edatetime, detail, input_from, pg, selectedSigntimeList)
    End Sub

    ''' <summary>
    ''' Sums humnt_total over the returned rows, so an empty result gives 0. Returns -1 when
    ''' GetRange cannot build the period.
    ''' </summary>
    Public Overrides Function GetSignTimeRecords(ByVal signtime As Date, ByVal userInfoValue As ClassUserData, ByVal type As RangeType) As Integer
        ' Both bounds start at tick zero and are meaningful only after GetRange returns True.
        Dim s As DateTime = New DateTime(0)
        Dim e As DateTime = New DateTime(0)
        ' GetRange builds the period from the sign time, the range type and the user's Smonth and
        ' Emonth values.
        If Utility.ProcessUtility.GetRange(s, e, signtime, type, userInfoValue.Smonth, userInfoValue.Emonth) Then
            ' MonthLimit counts with procedure RangeCheck_62_2 and every other type uses
            ' RangeCheck_93_1. Both take the uid and the period bounds filled by GetRange.
            If (type = RangeType.MonthLimit) Then
                Dim dbnt As GenericDb
                ' Each call opens its own database instance and command.
                dbnt = GenericDb.GetDbInstance()
                dbnt.NewCommand("humanly")
                dbnt.CommandText = "[WELVALIA.CommonClass.dayoff.range.RangeCheck_62_2]"
                dbnt.CommandType = CommandType.StoredProcedure
                dbnt.ParametersAdd("@__uid", userInfoValue.Uid)
                dbnt.ParametersAdd("@__sdate", s)
                dbnt.ParametersAdd("@__edate", e)
                Dim dtab As DataTable = dbnt.GetDataTable("")

                Dim total As Integer = 0
                For i As Integer = 0 To dtab.Rows.Count - 1
                    ' Each row must hold a value that converts to Integer, because the Object from
                    ' the row is added without any check.
                    total += dtab.Rows(i)("humnt_total")
                Next
                ' For example, two rows of 120 and 60 return 180.
                Return total
            Else
                ' This branch matches the MonthLimit branch except for the procedure name.
                Dim dbnt As GenericDb
                dbnt = GenericDb.GetDbInstance()
                dbnt.NewCommand("humanly")
                dbnt.CommandText = "[WELVALIA.CommonClass.dayoff.range.RangeCheck_93_1]"
                dbnt.CommandType = CommandType.StoredProcedure
                dbnt.ParametersAdd("@__uid", userInfoValue.Uid)
                dbnt.ParametersAdd("@__sdate", s)
                dbnt.ParametersAdd("@__edate", e)
                Dim dtab As DataTable = dbnt.GetDataTable("")

                Dim total As Integer = 0
                For i As Integer = 0 To dtab.Rows.Count - 1
                    total += dtab.Rows(i)("humnt_total")
                Next

                ' The total uses the same units as humnt_total, and RangeCheck_62 compares it
                ' against its limits.
                Return total
            End If
        Else '錯誤
            ' -1 tells the caller that no period could be built, as opposed to a period that has
            ' no records.
            Return -1
        End If

    End Function

End Class

End Namespace
