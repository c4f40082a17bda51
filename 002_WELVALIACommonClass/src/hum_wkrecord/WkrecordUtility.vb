' Static helpers that create, delete and recompute daily work records through stored procedures,
' plus entry points for the scheduled jobs. The parameterless GenerateWkrecord runs in a fixed
' order: it updates leave employees, inserts today's record for each uid the first procedure
' returns, and then reprocesses card logs for records dated yesterday through today. The update
' jobs take uid and date pairs from a procedure and pass each one to CardLogUtility.Cardlog2Humwr.
' Settings are read from Param.Current.Application on every access. The overloads that take an
' admin hand their filters to CronService procedures and return the count that ExecuteNonQuery
' reports.
Imports System.Data
Imports System.Text

Imports WELVALIA.CommonClass.CardLog
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Cron

Namespace hum_wkrecord
    Public Class WkrecordUtility
        ''' <summary>
        ''' Parsed on every read; Integer.Parse throws if the setting is missing or not numeric.
        ''' </summary>
        Public Shared ReadOnly Property LeaveEmpcode() As Integer
            Get
                Return Integer.Parse(Param.Current.Application("Empcode.LeaveEmpcode"))
            End Get
        End Property

        ''' <summary>
        ''' True only when the procedure's scalar result is greater than zero. The insert, delete
        ''' and range-delete helpers all follow this same pattern.
        ''' </summary>
        Public Shared Function InsertWkrecord(ByVal uid As Integer, ByVal dated As DateTime) As Boolean
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.hum_wkrecord.WkrecordUtility_2]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__dated", dated)
            If db.ExecuteScalar() > 0 Then
                Return True
            End If
            Return False
        End Function

        Public Shared Function DeleteWkrecord(ByVal uid As Integer, ByVal dated As DateTime) As Boolean
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.hum_wkrecord.WkrecordUtility_5]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__dated", dated)
            If db.ExecuteScalar() > 0 Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' 删除所有大于某个日期的Wkrecord(可用作批量删除未来Wkrecord)
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="dated"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function DeleteWkrecorLargeThanDated(ByVal uid As Integer, ByVal dated As DateTime) As Boolean
            ' Runs on the humanly connection with the same uid and date parameters as the
            ' single-day delete.
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.hum_wkrecord.WkrecordUtility_6]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__dated", dated)
            If db.ExecuteScalar() > 0 Then
                Return True
            End If
            Return False
        End Function


        ''' <summary>
        ''' Runs on the WELVALIA connection with today's date. LeaveEmpcode is read outside the Try,
        ''' so a bad setting throws out of this method and therefore out of GenerateWkrecord.
        ''' </summary>
        Public Shared Function UpdateLeaveEmpcode() As Boolean
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.hum_wkrecord.WkrecordUtility_3]"
            db.ParametersAdd("@__dated", DateTime.Today)
            db.ParametersAdd("@__leaveEmp", LeaveEmpcode)
            ' Any database error here is logged and reported as False, so GenerateWkrecord goes
            ' on either way.
            Try
                If db.ExecuteScalar() > 0 Then
                    Return True
                End If
            Catch ex As Exception
                CronUtility.Log("WELVALIA.CommonClass.hum_wkrecord.UpdateLeaveEmpcode", ex.ToString())
            End Try
            Return False
        End Function

        ''' <summary>
        ''' For each returned row, recomputes the record from card logs and then writes a
        ''' calculation log. There is no Try, so an exception stops the loop and leaves the
        ''' remaining rows unprocessed. When the loop finishes, the result is True.
        ''' </summary>
        Public Shared Function UpdateAbnormalWkrecord() As Boolean
            CronUtility.Log("UpdateWkrecord", "UpdateAbnormalWkrecord Start")
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.hum_wkrecord.WkrecordUtility_7]"
            Dim dt As DataTable = db.GetDataTable("")
            For Each dr As DataRow In dt.Rows
                CardLogUtility.Cardlog2Humwr(CInt(dr("uid")), DateTime.Parse(CStr(dr("humwr_date"))))
                InsertCalculateLog(CInt(dr("uid")), CDate(dr("humwr_date")))
            Next
            CronUtility.Log("UpdateWkrecord", "UpdateAbnormalWkrecord End")
            Return True
        End Function

        ''' <summary>
        ''' Called only after Cardlog2Humwr has returned normally for the same uid and date.
        ''' </summary>
        Protected Shared Sub InsertCalculateLog(ByVal uid As Integer, ByVal wkDate As DateTime)
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.hum_wkrecord.WkrecordUtility_8]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__wkDate", wkDate)
            db.ExecuteNonQuery()

        End Sub


        ''' <summary>
        ''' Same row-by-row recompute as UpdateAbnormalWkrecord, but without writing the calculation
        ''' log.
        ''' </summary>
        Public Shared Function ReUpdateWkrecordOvertime() As Boolean
            CronUtility.Log("UpdateWkrecord", "ReUpdateWkrecordOvertime Start")
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.hum_wkrecord.WkrecordUtility_9]"
            Dim dt As DataTable = db.GetDataTable("")
            For Each dr As DataRow In dt.Rows
                CardLogUtility.Cardlog2Humwr(CInt(dr("uid")), DateTime.Parse(CStr(dr("humwr_date"))))
            Next
            CronUtility.Log("UpdateWkrecord", "ReUpdateWkrecordOvertime End")
            Return True
        End Function

        Public Shared Function GenerateWkrecord() As Integer
            ' Runs first, so the generation procedure below sees today's leave changes. A False
            ' result does not stop generation.
            UpdateLeaveEmpcode()
            Dim db As GenericDb
            Dim sb As New StringBuilder
            Dim dt As DataTable
            ' Captured once, so every step uses the same day even if the run crosses midnight.
            Dim dated As DateTime = DateTime.Today

            db = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.hum_wkrecord.WkrecordUtility_1]"
            db.ParametersAdd("@__dated", dated)
            db.ParametersAdd("@__isScheduled", GenerateWkrecordIncludeScheduled)
            dt = db.GetDataTable("")
            For Each dr As DataRow In dt.Rows
                ' Collects the uids into one log line, for example "12, 15, ", which keeps its
                ' trailing separator.
                sb.Append(dr("uid").ToString + ", ")
                ' The Boolean result is ignored; a uid whose insert reports zero is still listed
                ' in the log line.
                InsertWkrecord(dr("uid"), dated)
            Next
            CronUtility.Log("WELVALIA.CommonClass.hum_wkrecord.GenerateWkrecord", sb.ToString())

            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.hum_wkrecord.WkrecordUtility_4]"
            ' The window starts at yesterday, so the previous day's records are also rebuilt from
            ' card logs collected since.
            db.ParametersAdd("@__sdate", dated.AddDays(-1))
            db.ParametersAdd("@__edate", dated)
            dt = db.GetDataTable("")
            For Each dr As DataRow In dt.Rows
                ' The uid and the "humwr_date:" label are joined with no separator between them.
                CronUtility.Log("WELVALIA.CommonClass.hum_wkrecord.GenerateWkrecord", "uid:" & dr("humwr_uid") & "humwr_date:" & DateTime.Parse(dr("humwr_date")).ToString("yyyy-MM-dd"))
                ' Errors are logged per row so one user's failure does not stop the others,
                ' unlike the update jobs above.
                Try
                    CardLogUtility.Cardlog2Humwr(dr("humwr_uid"), DateTime.Parse(dr("humwr_date")))
                Catch ex As Exception
                    CronUtility.Log("WELVALIA.CommonClass.hum_wkrecord.GenerateWkrecord", ex.ToString())
                End Try
            Next
        End Function


        ''' <summary>
        ''' Returns the row count that ExecuteNonQuery reports for the CronService procedure.
        ''' </summary>
        Public Shared Function GenerateWkrecord(ByVal dated As Date, ByVal admin As Integer) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CronService.CronWkrecord_3]"
            db.ParametersAdd("@__dated", dated)
            db.ParametersAdd("@__admin", admin)
            Return db.ExecuteNonQuery
        End Function
        Public Shared Function GenerateWkrecord(ByVal dated As Date, ByVal admin As Integer, ByVal keyword As String, ByVal dn As String, ByVal target As String) As Integer
            ' Fills includeSchedule, ifexist and onlyholiday with "0".
            Return GenerateWkrecord(dated, admin, keyword, dn, target, "0", "0", "0")
        End Function

        ''' <summary>
        ''' The flags travel as strings such as "0". The order of the parameters added below differs
        ''' from this signature, so they are matched by name.
        ''' </summary>
        Public Shared Function GenerateWkrecord(ByVal dated As Date, ByVal admin As Integer, ByVal keyword As String, ByVal dn As String, ByVal target As String, ByVal includeSchedule As String, Optional ByVal ifexist As String = "0", Optional ByVal onlyholiday As String = "0") As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CronService.CronWkrecord_4]"
            db.ParametersAdd("@__dated", dated)
            db.ParametersAdd("@__admin", admin)
            db.ParametersAdd("@__keyword", keyword)
            db.ParametersAdd("@__OnlyHoliday", onlyholiday)
            db.ParametersAdd("@__dn_str", dn)
            db.ParametersAdd("@__target", target)
            db.ParametersAdd("@__includeSchedule", includeSchedule)
            db.ParametersAdd("@__ifexist", ifexist)
            Return db.ExecuteNonQuery()
        End Function

        ''' <summary>
        ''' Returns 0 when the setting is missing or not an integer.
        ''' </summary>
        Public Shared ReadOnly Property GenerateWkrecordIncludeScheduled() As Integer
            Get
                Dim val As Integer
                If Integer.TryParse(Param.Current.Application("GenerateWkrecord.IsScheduled"), val) Then
                    Return val
                Else
                    Return 0
                End If
            End Get
        End Property
    End Class
End Namespace
