' Builds the HTML table rows for the daily notice mails from query result rows. Each public
' Create...BodyRow wraps a chosen set of private column helpers in one <tr>, and each helper emits
' one or more <td> cells from fixed column names. The attendance row also looks up leave, signing
' and abnormal status data through HumanlyUtility, WkrecordClassset and application settings. The
' abnormal status names come from a shared table that is loaded once.
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility
Namespace Cron.DailyCron.NoticeTemplate

    Public Class TemplateBodyProducer
        ''' <summary>
        ''' Cache of the abnormal status table. MyAbnormalStatus fills it on its first call, and
        ''' later calls reuse it without reading it again.
        ''' </summary>
        Private Shared TempASDB As DataTable = Nothing
        ''' <summary>
        ''' Placed after every entry of the other cell, so a cell with two leave entries ends in two
        ''' line breaks.
        ''' </summary>
        Private Shared m_Delimiter As String = "<br>"
        ''' <summary>
        ''' These are the first three cells of all three row kinds, in the order dlname, rcname,
        ''' plname.
        ''' </summary>
        Private Shared Function CreateMustHaveColumn(ByVal row As DataRow) As String
            Dim sb As New Text.StringBuilder

            sb.Append("<td>")
            sb.Append(row.Item("dlname"))
            sb.Append("</td>")

            sb.Append("<td>")
            sb.Append(row.Item("rcname"))
            sb.Append("</td>")

            sb.Append("<td>")
            sb.Append(row.Item("plname"))
            sb.Append("</td>")

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Produces one cell shaped like sd~ed st~et. The dates are formatted by DbAutoDate and the
        ''' times are copied as stored.
        ''' </summary>
        Private Shared Function CreateDateTimeRangeColumn(ByVal row As DataRow) As String
            Dim sb As New Text.StringBuilder
            sb.Append("<td>")
            sb.Append(CreateDateRange(row))
            sb.Append(" ")
            sb.Append(CreateTimeRange(row))
            ' The trailing &nbsp; keeps the cell from being empty when the values are blank.
            sb.Append(HTMLSpace)
            sb.Append("</td>")

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Reason and place are passed through HtmlEncode, so any markup in them shows as plain
        ''' text in the mail.
        ''' </summary>
        Private Shared Function CreateReasonAndPlaceColumn(ByVal row As DataRow) As String
            Dim sb As New Text.StringBuilder
            sb.Append("<td>")
            sb.Append(System.Net.WebUtility.HtmlEncode(Convert.ToString(row("humnt_reason"))))
            sb.Append(HTMLSpace)
            sb.Append("</td>")
            sb.Append("<td>")
            sb.Append(System.Net.WebUtility.HtmlEncode(Convert.ToString(row("humnt_place"))))
            sb.Append(HTMLSpace)
            sb.Append("</td>")

            Return sb.ToString
        End Function

        Private Shared Function CreateLeaveTypeColumn(ByVal row As DataRow) As String
            Return "<td>" & row("humva_name") & "</td>"
        End Function

        Private Shared Function CreateAttendanceTimeColumn(ByVal row As DataRow) As String
            Dim sb As New Text.StringBuilder
            '------ time column ------
            ' 上班時間
            sb.Append("<td>")
            sb.Append(row("humwr_amst"))

            sb.Append(HTMLSpace)
            sb.Append("</td>")
            ' 上班結束時間
            sb.Append("<td>")
            sb.Append(row("humwr_amet"))

            sb.Append(HTMLSpace)
            sb.Append("</td>")
            ' 下班開始時間
            sb.Append("<td>")
            sb.Append(row("humwr_pmst"))

            sb.Append(HTMLSpace)
            sb.Append("</td>")
            ' 下班結束時間
            sb.Append("<td>")
            sb.Append(row("humwr_pmet"))

            sb.Append(HTMLSpace)
            sb.Append("</td>")
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Produces a cell shaped like date(weekday name). The CType to Date throws if humwr_date
        ''' is DBNull.
        ''' </summary>
        Private Shared Function CreateDateWeekColumn(ByVal row As DataRow) As String
            '------ date & week column ------
            Dim datestr As String = "<td>" & HumanlyUtility.DbAutoDate(CType(row("humwr_date"), Date)) & "("
            Dim strWeek As String = CType(WeekName.ToName(row("humwr_date")), String)
            Return datestr & strWeek & ")</td>"
        End Function

        ''' <summary>
        ''' Builds three cells: the integer inps rounded by GetRoundHourString, the leave and
        ''' signing lines from GetOther, and the status text from GetExamine.
        ''' </summary>
        Private Shared Function CreateAttendanceOtherColumn(ByVal row As DataRow) As String
            Dim sb As New Text.StringBuilder
            '------ other column ------
            sb.Append("<td>")
            sb.Append(humanly.HumanlyUtility.GetRoundHourString(CType(row("inps"), Integer)))
            sb.Append(HTMLSpace)
            sb.Append("</td>")

            sb.Append("<td>")
            sb.Append(GetOther(row))
            sb.Append(HTMLSpace)
            sb.Append("</td>")

            sb.Append("<td>")
            sb.Append(GetExamine(row))
            sb.Append(HTMLSpace)
            sb.Append("</td>")

            Return sb.ToString
        End Function

        Private Shared Function MyAbnormalStatus() As DataTable
            If (TempASDB Is Nothing) Then
                TempASDB = HumanlyUtility.GetAbnormalStatus
            End If
            Return TempASDB
        End Function

        ''' <summary>
        ''' Scans the cached table in order and returns the humab_name of the first matching
        ''' humab_code. If no code matches, it returns an empty string.
        ''' </summary>
        Private Shared Function GetAbnormalStatusString(ByVal code As String) As String
            Dim i As Integer
            For i = 0 To MyAbnormalStatus.Rows.Count - 1
                If code = MyAbnormalStatus.Rows(i)("humab_code") Then
                    Return MyAbnormalStatus.Rows(i)("humab_name").ToString
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' WholeAnomalyNotific.IsRefAbnormalStatus decides the text. At "0", only the
        ''' WkrecordClassset message is used. Otherwise a nonzero humwr_abnormalStatus is shown by
        ''' its name, and a check status that is not IsNotYet overrides both.
        ''' </summary>
        Private Shared Function GetExamine(ByVal row As DataRow) As String
            Dim wkrst As humanly.WkrecordClassset = humanly.WkrecordClassset.GetInstance(row)
            Dim ret As String = ""
            If (Param.Current.Application("WholeAnomalyNotific.IsRefAbnormalStatus") = "0") Then
                ret = wkrst.GetMessage
            Else
                ' IIf evaluates both arguments, so the name lookup and GetMessage both run
                ' whatever the status is.
                ret = CStr(IIf(row("humwr_abnormalStatus") <> 0, GetAbnormalStatusString(CType(row("humwr_abnormalStatus"), String)), wkrst.GetMessage))
                ret = CStr(IIf(wkrst.CheckStatus.IsNotYet, ret, wkrst.CheckStatus.Name))
            End If
            Return ret
        End Function

        Private Shared Function GetOther(ByVal row As DataRow) As String
            ' Lists this user's leave entries for the day, one per line as name st ~ et flow name,
            ' each ended by m_Delimiter.
            Dim dtLeave As DataTable = humanly.HumanlyUtility.DayVacationInfo(CType(row("humwr_uid"), Integer), CType(row("humwr_date"), Date), CStr(Param.Current.Application("VacationInfo.ShowExtraVaidList")))
            Dim sb As New Text.StringBuilder

            For Each rowX As DataRow In dtLeave.Rows
                sb.Append(rowX("humva_name") & " ")
                sb.Append(rowX("humnd_st") & " ~ ")
                sb.Append(rowX("humnd_et") & " ")
                sb.Append(rowX("humvf_name") & m_Delimiter)
            Next


            ' Signing entries are added only when FormLeakInfo.IsShowFormLeakInfo is "1". A render
            ' column is added to the returned table and filled with DbAutoDatetime of
            ' crdcl_signtime before the rows are written.
            If Param.Current.Application("FormLeakInfo.IsShowFormLeakInfo") = "1" Then

                Dim dtSign As DataTable = humanly.HumanlyUtility.FormLeakInfo(CType(row("humwr_uid"), Integer), CType(row("humwr_date"), DateTime))
                dtSign.Columns.Add("crdcl_signtimeRender")
                Dim j As Integer
                For j = 0 To dtSign.Rows.Count - 1
                    dtSign.Rows(j)("crdcl_signtimeRender") = HumanlyUtility.DbAutoDatetime(dtSign.Rows(j)("crdcl_signtime"))
                Next

                For Each rowX As DataRow In dtSign.Rows
                    sb.Append(rowX("humva_name") & " ")
                    sb.Append(rowX("crdcl_signtimeRender") & " ")
                    sb.Append(rowX("humvf_name") & m_Delimiter)
                Next
            End If

            Return sb.ToString
        End Function


        Private Shared Function CreateDateRange(ByVal row As DataRow) As String
            Return HumanlyUtility.DbAutoDate(CType(row("humnt_sd"), Date)) & "~" & HumanlyUtility.DbAutoDate(CType(row("humnt_ed"), Date))
        End Function

        Private Shared Function CreateTimeRange(ByVal row As DataRow) As String
            Return row("humnt_st") & "~" & row("humnt_et")
        End Function

        Private Shared Function CreateTimeRangeColumn(ByVal row As DataRow) As String
            Return "<td>" & CreateTimeRange(row) & HTMLSpace() & "</td>"
        End Function

        Private Shared Function CreateDateRangeColumn(ByVal row As DataRow) As String
            Return "<td>" & CreateDateRange(row) & HTMLSpace & "</td>"
        End Function


        ''' <summary>
        ''' Produces seven cells: three fixed, leave type, one combined date and time range cell,
        ''' then reason and place.
        ''' </summary>
        Public Shared Function CreateLeaveTemplateBodyRow(ByVal row As DataRow) As String
            Dim sb As New Text.StringBuilder
            sb.Append("<tr>")
            'Must Have Columns: DepartName,RoleName, PlaceName
            sb.Append(CreateMustHaveColumn(row))
            'Leave Type Column
            sb.Append(CreateLeaveTypeColumn(row))
            'DateTime Range Column
            sb.Append(CreateDateTimeRangeColumn(row))
            'Reason And Place
            sb.Append(CreateReasonAndPlaceColumn(row))
            sb.Append("</tr>")

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Produces eight cells. It matches the leave row, except that the date range and the time
        ''' range are in separate cells.
        ''' </summary>
        Public Shared Function CreateHolidayLeaveTemplateBodyRow(ByVal row As DataRow) As String
            Dim sb As New Text.StringBuilder
            sb.Append("<tr>")
            'Must Have Columns: DepartName,RoleName, PlaceName
            sb.Append(CreateMustHaveColumn(row))
            'Leave Type Column
            sb.Append(CreateLeaveTypeColumn(row))
            'DateTime Range Column
            sb.Append(CreateDateRangeColumn(row))
            'Time Range Column
            sb.Append(CreateTimeRangeColumn(row))
            'Reason And Place
            sb.Append(CreateReasonAndPlaceColumn(row))
            sb.Append("</tr>")

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Produces eleven cells: three fixed, date with weekday, four work times, then hours,
        ''' other and status.
        ''' </summary>
        Public Shared Function CreateAttendanceTemplateBodyRow(ByVal row As DataRow) As String
            Dim sb As New Text.StringBuilder
            sb.Append("<tr>")
            'Must Have Columns: DepartName,RoleName, PlaceName
            sb.Append(CreateMustHaveColumn(row))

            '------ date & week column ------
            sb.Append(CreateDateWeekColumn(row))

            '------ time column ------
            sb.Append(CreateAttendanceTimeColumn(row))

            '------ other column ------
            sb.Append(CreateAttendanceOtherColumn(row))

            sb.Append("</tr>")

            Return sb.ToString
        End Function

        Private Shared ReadOnly Property HTMLSpace() As String
            Get
                Return "&nbsp;"
            End Get
        End Property
    End Class
End Namespace
