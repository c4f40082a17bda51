' Writes a CSV of per-employee leave and attendance totals. A header row comes first, then one row
' per record from a stored procedure, then EndWrite. The procedure's inputs come from the
' inherited Sdate, Edate, TypeStr, Keyword, WorkId, DnStr and Mode values. The id flag switches
' the second column between two identifier fields in both the header and the rows.
Imports WELVALIA.CommonClass.Db

Namespace StatisticsExport
Public Class VacationExport
    Inherits StatisticsExportBase

    Public Overrides Sub GetExport(ByVal id As Boolean)
        Dim hc As hum_classset.HumClasssetSingleton = hum_classset.HumClasssetSingleton.GetSingleton()

        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("humanly")
        db.CommandType = CommandType.StoredProcedure
        ' The command runs against the "humanly" connection as a stored procedure. Its parameters
        ' must all be added before GetDataTable executes it.
        db.CommandText = "[WELVALIA.humanly.data_transfer.StatisticsExport.VacationExport_1]"

        db.ParametersAdd("@__sdate", Sdate)
        db.ParametersAdd("@__edate", Edate)
        db.ParametersAdd("@__typeid_str", TypeStr)
        db.ParametersAdd("@__keyword", Keyword)
        db.ParametersAdd("@__workid", WorkId)
        db.ParametersAdd("@__dn_str", DnStr)
        db.ParametersAdd("@__target", Mode)

        Write(Quoted("考績年別", 8) & ",")

        ' The header labels match the DataTable column names read in the loop, so renaming one
        ' means changing both.
        If id Then
            Write(Quoted("身分證字號", 10) & ",")
        Else
            Write(Quoted("員工編號", 8) & ",")
        End If

        Write(Quoted("事假", 4) & ",")
        Write(Quoted("病假", 4) & ",")
        Write(Quoted("休假", 4) & ",")
        Write(Quoted("公假", 4) & ",")
        Write(Quoted("喪假", 4) & ",")
        Write(Quoted("娩假", 4) & ",")
        Write(Quoted("其他假", 6) & ",")
        Write(Quoted("公差", 4) & ",")
        Write(Quoted("遲到", 4) & ",")
        Write(Quoted("早退", 4) & ",")
        Write(Quoted("曠職", 4) & vbCrLf)


        Dim dt As DataTable
        ' The data is fetched only after the whole header has been written.
        dt = db.GetDataTable("")

        Dim i As Integer
        For i = 0 To dt.Rows.Count - 1

            Write("""" & dt.Rows(i)("考績年別") & """" & ",")

            ' Only the identifier taken when id is True goes through Quoted with width 10. The
            ' other values are wrapped in literal double quotes as they are.
            If id Then
                Write(Quoted(CStr(dt.Rows(i)("身分證字號")), 10) & ",")
            Else
                Write("""" & dt.Rows(i)("員工編號") & """" & ",")
            End If

            Write("""" & dt.Rows(i)("事假") & """" & ",")
            Write("""" & dt.Rows(i)("病假") & """" & ",")
            Write("""" & dt.Rows(i)("休假") & """" & ",")
            Write("""" & dt.Rows(i)("公假") & """" & ",")
            Write("""" & dt.Rows(i)("喪假") & """" & ",")
            Write("""" & dt.Rows(i)("娩假") & """" & ",")
            Write("""" & dt.Rows(i)("其他假") & """" & ",")
            Write("""" & dt.Rows(i)("公差") & """" & ",")
            Write("""" & dt.Rows(i)("遲到") & """" & ",")
            Write("""" & dt.Rows(i)("早退") & """" & ",")
            ' The last field has no trailing comma. Each row therefore ends like "3" followed by
            ' CRLF.
            Write("""" & dt.Rows(i)("曠職") & """")
            Write(vbCrLf)
        Next

        EndWrite()
    End Sub

End Class
End Namespace
