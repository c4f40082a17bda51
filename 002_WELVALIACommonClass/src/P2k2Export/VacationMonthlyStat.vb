' Writes a monthly vacation summary as comma-separated lines. GetExport passes the inherited
' filters and Mode to a stored procedure. Each returned row becomes one line: id, year, month,
' vacation code, whole days and remaining hours. EndWrite runs once after the loop, and no header
' line is written.
Imports Microsoft.VisualBasic
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.StringUtility
Imports WELVALIA.CommonClass.Db

Namespace P2k2Export

    ''' <summary>
    ''' 休假月統計
    ''' </summary>
    ''' <remarks></remarks>
    Public Class VacationMonthlyStat

        Inherits P2k2ExportBase


        Public Overrides Sub GetExport(ByVal id As Boolean)

            '宣告singleton
            Dim hrcs As HumClasssetSingleton
            hrcs = hum_classset.HumClasssetSingleton.GetSingleton()


            '宣告資料庫連線
            Dim db As GenericDB
            db = GenericDB.GetDbInstance

            '取得日誌資料
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.humanly.data_transfer.P2k2Export.VacationMonthlyStat_1]"
            db.ParametersAdd("@__sdate", Me.Sdate)
            db.ParametersAdd("@__edate", Me.Edate)
            db.ParametersAdd("@__typeid_str", Me.TypeStr)
            db.ParametersAdd("@__postid_str", Me.PostCodeStr)
            db.ParametersAdd("@__keyword", Me.Keyword)
            db.ParametersAdd("@__workid", Me.WorkId)
            db.ParametersAdd("@__dn_str", Me.DnStr)

            ' !!!!!!!!!!!!當心處理模式為"Welvalia.hr"時
            db.ParametersAdd("@__target", Mode)

            Dim myData As DataTable = db.GetDataTable("")

            For Each myRow As DataRow In myData.Rows
                Write(Quoted(myRow.Item("id"), 10) + Symbol.Comma)
                ' The year goes through DateChange.GetMinGuoYear before String2ZeroString pads it
                ' to 3 digits; the month is padded to 2.
                Write(Quoted(String2ZeroString(DateChange.GetMinGuoYear(myRow.Item("QueryYear")), 3), 3) + Symbol.Comma)
                Write(Quoted(String2ZeroString(myRow.Item("QueryMonth"), 2), 0) + Symbol.Comma)
                Write(Quoted(myRow.Item("humva_code"), 2) + Symbol.Comma)
                ' DayTotal is in days: its floor gives the whole days, and its fractional part
                ' times 8 gives hours. Example: 2.375 gives 2 days and 0.375 × 8 = 3 hours.
                ' Math.Round rounds halves to even, so 2.5 hours is written as 2.
                Write(Quoted(Math.Floor(myRow.Item("DayTotal")), 2) + Symbol.Comma)
                Write(Quoted(Math.Round((myRow.Item("DayTotal") - Math.Floor(myRow.Item("DayTotal"))) * 8), 1) + vbCrLf)
            Next
            EndWrite()
        End Sub


    End Class

End Namespace
