' Runs the OverlapOnDuty_1 stored procedure on the "humanly" connection for one user id and a
' start and end date, and returns its rows as a DataTable. The caller reads the columns.
Imports WELVALIA.CommonClass.Db
Namespace OnDuty
    Public Class OnDutyUtility
#Region "重複的排班"
        ''' <summary>
        ''' 重複的排班
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="sdate"></param>
        ''' <param name="edate"></param>
        ''' <returns></returns>
        ''' <remarks> exec [WELVALIA.CommonClass.OnDuty.OverlapOnDuty_1] @__uid=#,@__sdate=#,@__edate=#</remarks>
        Public Shared Function OverlapOnDuty(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.OnDuty.OverlapOnDuty_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdate", sdate)
            db.ParametersAdd("@__edate", edate)
            Return db.GetDataTable("")
        End Function
#End Region

    End Class
End Namespace
