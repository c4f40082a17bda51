' Handles overdue notices for timeout id 1, and the base class also falls back to it for unknown
' ids. Action reads the notify settings for one document step and, for each token in a row's
' sendtype, calls signoff or applicant. Those two methods differ only in which stored procedure
' supplies the recipients. Each builds and sends one templated email per returned row.
Imports System.Text
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Cron
Imports System.Runtime.InteropServices
Imports Antlr.StringTemplate

#Region "Timeid=1 代办逾期"

Namespace TimeLimit
Public Class TimeLimit_1
    Inherits TimeLimitBase

    Public Overrides Function Action(ByVal did As Integer, ByVal instord As Integer) As Boolean
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.CommonClass.TimeLimit.TimeLimit_1_3]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__did", did)
        db.ParametersAdd("@__instord", instord)
        Dim dt As DataTable = db.GetDataTable("")

        ' Tokens run left to right within each row, so "instord|applicant" mails the signers first
        ' and then the applicant. An unknown token returns False at once, and this includes the
        ' empty token that an empty sendtype splits into. Tokens and rows before it have already
        ' been sent, and those after it are skipped.
        For Each dr As DataRow In dt.Rows
            '对Sendtype进行调用，按照顺序进行调用
            Dim sendtypes() As String = CStr(dr("sendtype")).Split("|"c)
            If sendtypes.Length >= 1 Then
                For i As Integer = 0 To sendtypes.Length - 1
                    Select Case sendtypes(i).ToLower.Trim
                        Case "instord"
                            Me.signoff(did, instord)
                        Case "applicant"
                            Me.applicant(did, instord)
                        Case Else
                            Return False
                    End Select
                Next
            End If
        Next
        '对	dbo.WELVALIA.CommonClass.TimeLimit.TimeLimit_1_3 返回的结果进行处理，	
        Return True
    End Function

    ''' <summary>
    ''' Mails the rows returned by TimeLimit_1_2 and returns Nothing. A failure on one row is caught
    ''' and logged with did and instord, so the remaining rows are still mailed.
    ''' </summary>
    Public Function applicant(ByVal did As Integer, ByVal instord As Integer)
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.CommonClass.TimeLimit.TimeLimit_1_2]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__did", did)
        db.ParametersAdd("@__instord", instord)
        Dim dt As DataTable = db.GetDataTable("")

        For Each dr As DataRow In dt.Rows
            Try
                ' The row's language picks the template, and the same language sets the culture
                ' used for the localized strings below.
                Dim t As StringTemplate = GetEmailTemplate(CStr(dr("language")))
                t.SetAttribute("SystemUrl", Param.Current.SystemUrl)
                t.SetAttribute("SystemName", Param.Current.SystemName)
                t.SetAttribute("Name", dr("applicant_name"))
                t.SetAttribute("Fid", dr("fsu_did"))
                t.SetAttribute("VacationName", dr("vacation_name")) '标题
                t.SetAttribute("StateName", dr("fst_name")) '状态
                t.SetAttribute("Content", dr("fvw_content"))
                Dim mail As New WELVALIA.CommonClass.Utility.Mail.MailSender(True)
                ' A per-language application setting wins. When it is empty, the text becomes
                ' vacation_name, then "=", then the localized OverdueNoticeFrom string. This value
                ' only appears in the subject, since the sender is always the configured personnel
                ' name and email.
                Dim fromAddress As String = CommonClass.Param.CurrentShow.Application("TimeLimit.OverdueNoticeFrom", CStr(dr("language")))
                If String.IsNullOrEmpty(fromAddress) Then
                    fromAddress = dr("vacation_name") & "=" & CommonClassLocale.LocaleManager.GetMidResource("TimeLimit").GetString("OverdueNoticeFrom", CommonClassLocale.LocaleManager.GetCulture(CStr(dr("language"))))
                End If
                mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                mail.AddSendTo(CStr(dr("email")))
                ' The subject is "[" plus the localized Eflow text plus "]=", then fromAddress,
                ' applicant_name, ":" and fst_name, with no separator between fromAddress and the
                ' name.
                mail.Subject = "[" & CommonClassLocale.LocaleManager.GetMidResource("TimeLimit").GetString("Eflow", CommonClassLocale.LocaleManager.GetCulture(CStr(dr("language")))) & "]=" & fromAddress & dr("applicant_name") & ":" & dr("fst_name")
                mail.MailBody = t.ToString()
                mail.Send()
            Catch ex As Exception
                CronUtility.DebugLog(Me.GetType().FullName, "@__did=" & did.ToString & " " & "@__instord=" & CStr(instord) & ex.ToString)
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Behaves the same as applicant, except that recipients come from TimeLimit_1_1. Template
    ''' attributes and subject text are duplicated between the two methods.
    ''' </summary>
    Public Function signoff(ByVal did As Integer, ByVal instord As Integer)

        '对dbo.WELVALIA.CommonClass.TimeLimit.TimeLimit_1_1 返回的结果进行处理
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.CommonClass.TimeLimit.TimeLimit_1_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__did", did)
        db.ParametersAdd("@__instord", instord)
        Dim dt As DataTable = db.GetDataTable("")

        For Each dr As DataRow In dt.Rows
            Try
                Dim t As StringTemplate = GetEmailTemplate(CStr(dr("language")))
                t.SetAttribute("SystemUrl", Param.Current.SystemUrl)
                t.SetAttribute("SystemName", Param.Current.SystemName)
                t.SetAttribute("Name", dr("applicant_name"))
                t.SetAttribute("Fid", dr("fsu_did"))
                t.SetAttribute("VacationName", dr("vacation_name")) '标题
                t.SetAttribute("StateName", dr("fst_name")) '状态
                t.SetAttribute("Content", dr("fvw_content"))
                Dim mail As New WELVALIA.CommonClass.Utility.Mail.MailSender(True)
                Dim fromAddress As String = CommonClass.Param.CurrentShow.Application("TimeLimit.OverdueNoticeFrom", CStr(dr("language")))
                If String.IsNullOrEmpty(fromAddress) Then
                    fromAddress = dr("vacation_name") & "=" & CommonClassLocale.LocaleManager.GetMidResource("TimeLimit").GetString("OverdueNoticeFrom", CommonClassLocale.LocaleManager.GetCulture(CStr(dr("language"))))
                End If
                mail.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
                mail.AddSendTo(CStr(dr("email")))
                mail.Subject = "[" & CommonClassLocale.LocaleManager.GetMidResource("TimeLimit").GetString("Eflow", CommonClassLocale.LocaleManager.GetCulture(CStr(dr("language")))) & "]=" & fromAddress & dr("applicant_name") & ":" & dr("fst_name")
                mail.MailBody = t.ToString()
                mail.Send()
            Catch ex As Exception
                CronUtility.DebugLog(Me.GetType().FullName, "@__did=" & did.ToString & " " & "@__instord=" & CStr(instord) & ex.ToString)
            End Try
        Next
        Return Nothing
    End Function

End Class
End Namespace

#End Region
