' Writes attendance punches as comma-separated lines, one line per punch. GetExport runs two
' stored procedures with the same filters. For each row of the first it emits up to four regular
' punches (morning start and end, afternoon start and end). For each row of the second it emits up
' to two overtime punches, so all regular lines precede all overtime lines. Every Export* method
' writes the same layout: identifier, name, date, time and a duty code taken from m_dutycode by a
' fixed index. Regular punches are also gated by m_cardnum flags.
Imports Microsoft.VisualBasic
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility.StringUtility
Imports WELVALIA.CommonClass.P2k2Export.DatetypeP2k2
Imports WELVALIA.CommonClass.Param

Namespace P2k2Export

    ''' <summary>
    ''' 出勤資料
    ''' </summary>
    ''' <remarks></remarks>
    Public Class WkrecordExport

        Inherits P2k2ExportBase


        ''' <summary>
        ''' Decides which of the four regular punches are exported; overtime punches ignore it.
        ''' </summary>
        Private m_cardnum As CardLog.Cardnum
        ''' <summary>
        ''' Indexed per punch kind to give the last field of each line: 1, 2, 4 and 8 for the
        ''' regular punches, 5 and 6 for overtime.
        ''' </summary>
        Private m_dutycode As CardLog.Dutycode

        '建構式.
        Public Sub New()

            ' CInt throws if the cardnum application setting is not numeric, so construction fails
            ' before any export can run.
            m_cardnum = New CardLog.Cardnum(CInt(Param.Current.Application("cardnum")))
            m_dutycode = New CardLog.Dutycode

        End Sub

        ''' <summary>
        ''' The id flag is passed to every Export* call; when it is True, every line carries the id
        ''' column instead of workid.
        ''' </summary>
        Public Overrides Sub GetExport(ByVal id As Boolean)

            '宣告資料庫連線
            Dim db As GenericDB = GenericDB.GetDbInstance

            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.humanly.data_transfer.P2k2Export.WkrecordExport_1]"
            db.ParametersAdd("@__sdate", Sdate)
            db.ParametersAdd("@__edate", Edate)
            db.ParametersAdd("@__typeid_str", TypeStr)
            db.ParametersAdd("@__postid_str", PostCodeStr)
            db.ParametersAdd("@__keyword", Keyword)
            db.ParametersAdd("@__workid", WorkId)
            db.ParametersAdd("@__dn_str", DnStr)
            ' !!!!!!!!!!!!當心處理模式為"Welvalia.hr"時
            db.ParametersAdd("@__target", Mode)
            ' Each row supplies id, workid and name plus the four regular punch columns read by
            ' the Export* methods.
            Dim workdataData As DataTable = db.GetDataTable("")

            For Each workdataData_Row As DataRow In workdataData.Rows

                ' The call order fixes the line order within one row: morning start, morning end,
                ' afternoon start, afternoon end.
                ExportAmst(workdataData_Row, id)
                ExportAmet(workdataData_Row, id)

                ExportPmst(workdataData_Row, id)
                ExportPmet(workdataData_Row, id)

            Next
            ' The second query supplies the overtime columns humor_addin and humor_addout. Its
            ' lines are written only after every regular punch line.
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            ' The overtime punches take the same filters as the regular ones.
            db.CommandText = "[WELVALIA.humanly.data_transfer.P2k2Export.WkrecordExport_2]"
            db.ParametersAdd("@__sdate", Sdate)
            db.ParametersAdd("@__edate", Edate)
            db.ParametersAdd("@__typeid_str", TypeStr)
            db.ParametersAdd("@__postid_str", PostCodeStr)
            db.ParametersAdd("@__keyword", Keyword)
            db.ParametersAdd("@__workid", WorkId)
            db.ParametersAdd("@__dn_str", DnStr)
            db.ParametersAdd("@__target", Mode)
            Dim workdataData2 As DataTable = db.GetDataTable("")
            For Each workdataData_Row As DataRow In workdataData2.Rows

                ExportAddin(workdataData_Row, id)
                ExportAddout(workdataData_Row, id)

            Next

            ' Called once, after both result sets have been written.
            EndWrite()


        End Sub


        ''' <summary>
        ''' Writes no line when m_cardnum does not require this punch or the punch column is empty;
        ''' otherwise writes exactly one line.
        ''' </summary>
        Private Sub ExportAmst(ByVal row As DataRow, ByVal id As Boolean)

            If Not m_cardnum.NeedAmst Then Return
            If row("humwr_amst") = "" Then Return

            ' The identifier falls back to id when workid is empty, and a True id argument forces
            ' id regardless.
            If row("workid") = "" Or id Then
                Write(Quoted(row("id"), 10) + ",")
            Else
                Write(Quoted(row("workid"), 10) + ",")
            End If
            Write(Quoted(row("name"), 12) + ",")
            If row("humwr_amst") = "" Then
                Write(Quoted("", 0) + ",")
                Write(Quoted("", 0) + ",")
            Else
                ' Change is applied to the punch value twice, once for the date field and once for
                ' the time field.
                Write(Quoted(Change(row("humwr_amst")).DateStr, 0) + ",")
                Write(Quoted(Change(row("humwr_amst")).TimeStr, 0) + ",")
            End If
            ' Duty code index 1 tags morning start punches; the other methods use 2, 4, 8, 5 and
            ' 6.
            Write(Quoted(m_dutycode(1), 0) + vbCrLf)

        End Sub

        Private Sub ExportAmet(ByVal row As DataRow, ByVal id As Boolean)

            If Not m_cardnum.NeedAmet Then Return
            If row("humwr_amet") = "" Then Return

            If row("workid") = "" Or id Then
                Write(Quoted(row("id"), 10) + ",")
            Else
                Write(Quoted(row("workid"), 10) + ",")
            End If
            Write(Quoted(row("name"), 12) + ",")
            If row("humwr_amet") = "" Then
                Write(Quoted("", 0) + ",")
                Write(Quoted("", 0) + ",")
            Else
                Write(Quoted(Change(row("humwr_amet")).DateStr, 0) + ",")
                Write(Quoted(Change(row("humwr_amet")).TimeStr, 0) + ",")
            End If
            Write(Quoted(m_dutycode(2), 0) + vbCrLf)
        End Sub

        Private Sub ExportPmst(ByVal row As DataRow, ByVal id As Boolean)

            If Not m_cardnum.NeedPmst Then Return
            If row("humwr_pmst") = "" Then Return

            If row("workid") = "" Or id Then
                Write(Quoted(row("id"), 10) + ",")
            Else
                Write(Quoted(row("workid"), 10) + ",")
            End If
            Write(Quoted(row("name"), 12) + ",")
            If row("humwr_pmst") = "" Then
                Write(Quoted("", 0) + ",")
                Write(Quoted("", 0) + ",")
            Else
                Write(Quoted(Change(row("humwr_pmst")).DateStr, 0) + ",")
                Write(Quoted(Change(row("humwr_pmst")).TimeStr, 0) + ",")
            End If
            Write(Quoted(m_dutycode(4), 0) + vbCrLf)

        End Sub

        Private Sub ExportPmet(ByVal row As DataRow, ByVal id As Boolean)

            If Not m_cardnum.NeedPmet Then Return
            If row("humwr_pmet") = "" Then Return

            If row("workid") = "" Or id Then
                Write(Quoted(row("id"), 10) + ",")
            Else
                Write(Quoted(row("workid"), 10) + ",")
            End If
            Write(Quoted(row("name"), 12) + ",")
            If row("humwr_pmet") = "" Then
                Write(Quoted("", 0) + ",")
                Write(Quoted("", 0) + ",")
            Else
                Write(Quoted(Change(row("humwr_pmet")).DateStr, 0) + ",")
                Write(Quoted(Change(row("humwr_pmet")).TimeStr, 0) + ",")
            End If
            Write(Quoted(m_dutycode(8), 0) + vbCrLf)
        End Sub

        Private Sub ExportAddin(ByVal row As DataRow, ByVal id As Boolean)

            ' Overtime punches are not gated by m_cardnum; only an empty column suppresses the
            ' line.
            If row("humor_addin") = "" Then Return

            If row("workid") = "" Or id Then
                Write(Quoted(row("id"), 10) + ",")
            Else
                Write(Quoted(row("workid"), 10) + ",")
            End If
            Write(Quoted(row("name"), 12) + ",")
            If row("humor_addin") = "" Then
                Write(Quoted("", 0) + ",")
                Write(Quoted("", 0) + ",")
            Else
                Write(Quoted(Change(row("humor_addin")).DateStr, 0) + ",")
                Write(Quoted(Change(row("humor_addin")).TimeStr, 0) + ",")
            End If
            Write(Quoted(m_dutycode(5), 0) + vbCrLf)
        End Sub

        Private Sub ExportAddout(ByVal row As DataRow, ByVal id As Boolean)

            If row("humor_addout") = "" Then Return

            If row("workid") = "" Or id Then
                Write(Quoted(row("id"), 10) + ",")
            Else
                Write(Quoted(row("workid"), 10) + ",")
            End If
            Write(Quoted(row("name"), 12) + ",")
            If row("humor_addout") = "" Then
                Write(Quoted("", 0) + ",")
                Write(Quoted("", 0) + ",")
            Else
                Write(Quoted(Change(row("humor_addout")).DateStr, 0) + ",")
                Write(Quoted(Change(row("humor_addout")).TimeStr, 0) + ",")
            End If
            Write(Quoted(m_dutycode(6), 0) + vbCrLf)
        End Sub

        ''' <summary>
        ''' Overrides the base FileName with a fixed value.
        ''' </summary>
        Protected Overrides ReadOnly Property FileName() As String
            Get
                Return "WkrecordExport"
            End Get
        End Property
    End Class

End Namespace
