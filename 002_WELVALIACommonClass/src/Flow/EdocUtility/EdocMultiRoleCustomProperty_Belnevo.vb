' Adds a listLesson parameter to the document for users whose post name contains 教師 when the
' request path is one of the pages in NeedVerifyUrls. All other users and pages return True at
' once. For each detail day the course web service is asked for the user's scheduled periods. The
' returned comma-separated periods are merged without duplicates and written to the document. The
' Standard handler's result is returned last.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.dayoff.range
Imports WELVALIA.CommonClass.humanly
Imports System.Web.UI

Namespace Flow.EdocUtility
Partial Public Class EdocMultiRoleCustomProperty_Belnevo : Inherits EdocMultiRoleCustomProperty_Standard

    Public Overrides Function SetCustomProperty(ByRef edoc As EdocMultiRole, ByRef page As Page, ByVal userInfo As ClassUserData, ByVal noteDetail As NoteDetail, ByVal requestURL As String) As Boolean

        ' InStr returns 0 when the text is absent, so only posts whose name contains 教師 go on to
        ' the lesson lookup; everyone else is accepted.
        If InStr(userInfo.PostidName, "教師") = 0 Then
            Cron.CronUtility.DebugLog(Me.ToString.ToString(), "非「教師」人員不用稽核userInfo.PostidName=" + userInfo.PostidName)
            Return True
        End If

        '2016-03-16 Web.config 中的"DayoffBasePage.NeedVerifyUrl" appsetting 是用來決定頁面是否要檢稽核RESTFul url如http://abc/emplace/{id}的設定值
        '(1)但如果是經過FastForm送出FastForm.Post() 會在url後面加上一些參數變成http://abc/emplace/{id}?pno=wfno
        '(2)一般送出非經過FastForm.Post()http://abc/emplace/{id}時不會加上pno參數（pno=wfno）
        '兩種url都要處理因為傳統及個人差勤請假單位不會加pno這參數，目前採用第(1)種 FastForm.Post()送出所以將pno從url中拿掉
        Dim p As String = requestURL, s As String = "?", iIndex As Integer
        ' The query string is cut off before the lookup, so
        ' "/WELVALIA/humanly/appl/dayoff/moff_appl.aspx?pno=123" matches its entry. An index of 0 goes
        ' to the else branch and the whole URL is looked up.
        iIndex = p.IndexOf(s)
        If iIndex > 0 Then
            Dim newUrl As String = p.Substring(0, iIndex)
            ' The Hashtable uses default string equality, so the path must match an entry exactly,
            ' including letter case.
            If Not NeedVerifyUrls.ContainsKey(newUrl) Then
                Cron.CronUtility.DebugLog(Me.ToString.ToString(), "非「請假單」不用稽核 newUrl=" + newUrl)
                Return True
            End If
        Else
            If Not NeedVerifyUrls.ContainsKey(requestURL) Then
                Cron.CronUtility.DebugLog(Me.ToString.ToString(), "非「請假單」不用稽核 requestURL=" + requestURL)
                Return True
            End If
        End If

        ' These starting values are replaced for each detail item before use; with an empty detail
        ' list no service call is made and the parameter is still added.
        Dim sDate As DateTime = noteDetail.SdateTimeValue
        Dim eDate As DateTime = noteDetail.EdateTimeValue
        Dim cour As New WELVALIA.CommonClass.WebService.Belnevo.CourseWCFServiceAlteRioClass
        Dim arrangeCoursePeriod As String
        Dim lessonList As Hashtable = New Hashtable
        Try

            For Each di As DetailItem In noteDetail.DetailList
                EZFn.DeBugWrite("是否為例假日=" + CStr(HumanlyUtility.Isvacation(userInfo.Uid, di.Sdatetime, di.Edatetime)))
                EZFn.DeBugWrite("是否非星期六=" + CStr(Not (di.dated.DayOfWeek = DayOfWeek.Saturday)))
                ' A day is skipped only when Isvacation reports a holiday and the day is not a
                ' Saturday, so Saturdays are queried even when they count as holidays.
                If HumanlyUtility.Isvacation(userInfo.Uid, di.Sdatetime, di.Edatetime) AndAlso Not (di.dated.DayOfWeek = DayOfWeek.Saturday) Then
                    Continue For
                End If
                sDate = di.Sdatetime
                eDate = di.Edatetime
                Cron.CronUtility.DebugLog("CourseWCFServiceAlteRio." + Me.GetType.ToString(), "di.Sdatetime=" + di.Sdatetime.ToString("yyyy-MM-dd HH:mm"))
                Cron.CronUtility.DebugLog("CourseWCFServiceAlteRio." + Me.GetType.ToString(), "di.Edatetime=" + di.Edatetime.ToString("yyyy-MM-dd HH:mm"))
                Cron.CronUtility.DebugLog("CourseWCFServiceAlteRio." + Me.GetType.ToString(), "noteDetail.SdateTimeValue=" + noteDetail.SdateTimeValue.ToString("yyyy-MM-dd HH:mm"))
                Cron.CronUtility.DebugLog("CourseWCFServiceAlteRio." + Me.GetType.ToString(), "noteDetail.EdateTimeValue=" + noteDetail.EdateTimeValue.ToString("yyyy-MM-dd HH:mm"))
                SetSEdatetime(sDate, eDate, userInfo, noteDetail.SdateTimeValue, noteDetail.EdateTimeValue)
                arrangeCoursePeriod = cour.GetArrangeCoursePeriodList(userInfo.Id, sDate, eDate)
                Cron.CronUtility.DebugLog("CourseWCFServiceAlteRio." + Me.GetType.ToString(), "arrangeCoursePeriod=" + arrangeCoursePeriod)
                ' Empty tokens from an empty reply or a trailing comma are dropped, and the key
                ' check keeps each period once across all days: replies "3,4," then "4,5" give 3,
                ' 4 and 5.
                For Each lesson As String In arrangeCoursePeriod.Split(",")
                    If lesson = "" Then
                        Continue For
                    Else
                        If Not lessonList.ContainsKey(lesson) Then
                            lessonList.Add(lesson, lesson)
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ' Any exception from the service or a detail item is only logged; the periods gathered
            ' before it are still written and the method continues.
            Cron.CronUtility.DebugLog("CourseWCFServiceAlteRio." + Me.GetType.ToString(), ex.ToString + ex.StackTrace)
        End Try
        Cron.CronUtility.DebugLog("CourseWCFServiceAlteRio." + Me.GetType.ToString(), "listLesson=" + StringUtility.SplitListToPytonList(StringUtility.HashTableToSplitList(lessonList, ",", "key")))
        ' The list comes from Hashtable keys, so period order is not guaranteed; the parameter is
        ' added even when no period was found.
        edoc.AddParam("listLesson", StringUtility.SplitListToPytonList(StringUtility.HashTableToSplitList(lessonList, ",", "key")), -1)
        ' The final result comes from the Standard handler.
        Return MyBase.SetCustomProperty(edoc, page, userInfo, noteDetail, requestURL)

    End Function

    ''' <summary>
    ''' A new Hashtable is built on every read; its values are unused and only key presence is
    ''' tested.
    ''' </summary>
    Protected ReadOnly Property NeedVerifyUrls() As Hashtable
        Get
            'http://localhost/WELVALIA/humanly/appl/dayoff/moff_appl.aspx?pno=123
            Dim ht As Hashtable = New Hashtable
            ht.Add("/WELVALIA/humanly/appl/dayoff/moff_appl.aspx", "")
            ht.Add("/WELVALIA/humanly/appl/away/maway_appl.aspx", "")
            ht.Add("/WELVALIA/humanly/appl/dayoff/MOffApplSpecial.aspx", "")
            ht.Add("/WELVALIA/humanly/appl/away/maway_off.aspx", "")
            ht.Add("/WELVALIA/humanly/appl/away/msaway_appl.aspx", "")
            ht.Add("/WELVALIA/humanly/appl/away/mabroad_appl.aspx", "")
            ht.Add("/WELVALIA/humanly/appl/away/mpabroad_block.aspx", "")
            Return ht
        End Get
    End Property

End Class
End Namespace
