' Chooses, once per application, a per-organization rule that can force HumNoteOvertime.Addat to
' zero. HumNoteOvertimeAddatBase.GetInstance builds the type named by the
' OvertimeAddatBase.Orgaznize setting, falls back to the standard rule that never zeroes, and
' caches the instance in a shared table for later calls.
Namespace CardLog
''' <summary> 加班單：核發部分 </summary>
Public Class HumNoteOvertimeAddat_BRATAREX
    Inherits HumNoteOvertimeAddat_Standard

    ''' <summary>
    ''' Zeroes the grant when the manager signature time from the edoc query is later than the
    ''' note's start time.
    ''' </summary>
    Public Overrides Function IsSetAddatZero(ByVal obj As HumNoteOvertime) As Boolean
        Cron.CronUtility.DebugLog("HumNoteOvertimeAddat_BRATAREX", "單位主管同意時間=" & Me.GetManagerSignTime(obj.Noteid).ToString("yyyy-MM-dd HH:mmm"))
        Cron.CronUtility.DebugLog("HumNoteOvertimeAddat_BRATAREX", "加班單開始時間=" & obj.Sdatetime.ToString("yyyy-MM-dd HH:mmm"))
        If Me.GetManagerSignTime(obj.Noteid) > obj.Sdatetime Then
            Return True
        Else
            Return False
        End If
    End Function
    Protected Function GetManagerSignTime(ByVal humntId As Integer) As DateTime
        Dim signtime As DateTime = Utility.TimeCalculate.NullDateTime
        Dim c As Db.GenericDb = Db.GenericDb.GetDbInstance
        c.NewCommand("edoc")
        c.CommandText = "[WELVALIA.CommonClass.CardLog.HumNoteOvertimeAddat_BRATAREX_1]"
        c.CommandType = CommandType.StoredProcedure
        c.ParametersAdd("@__humntId", humntId)
        ' A DBNull result leaves the NullDateTime default in place.
        If c.ExecuteScalar IsNot DBNull.Value Then
            signtime = CDate(c.ExecuteScalar)
        End If
        Return signtime
    End Function

End Class
Public Class HumNoteOvertimeAddat_Standard
    Inherits HumNoteOvertimeAddatBase

    Public Overrides Function IsSetAddatZero(ByVal obj As HumNoteOvertime) As Boolean
        Return False
    End Function
End Class

Public MustInherit Class HumNoteOvertimeAddatBase

    Shared Orgaznize As String = Param.Current.Application("OvertimeAddatBase.Orgaznize")
    Shared Ht As New Hashtable
    Public Shared Function GetInstance() As HumNoteOvertimeAddatBase
        ' The setting is read once when the class initializes, so a changed value is not picked up
        ' while the process runs; the setting value itself is the cache key.
        If Not Ht.Contains(Orgaznize) Then
            Dim objType As Type
            ' Type.GetType with True throws when no class matches the name, which sends control to
            ' the standard rule.
            Try
                objType = Type.GetType("WELVALIA.CommonClass.CardLog.HumNoteOvertimeAddat_" & Orgaznize, True)
            Catch ex As Exception
                objType = Type.GetType("WELVALIA.CommonClass.CardLog.HumNoteOvertimeAddat_Standard", True)
            End Try
            Ht.Add(Orgaznize, Activator.CreateInstance(objType))
        End If
        Return CType(Ht(Orgaznize), HumNoteOvertimeAddatBase)
    End Function

    Public MustOverride Function IsSetAddatZero(ByVal obj As HumNoteOvertime) As Boolean
End Class
End Namespace
