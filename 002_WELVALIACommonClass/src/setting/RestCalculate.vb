' Works out each person's rest days for a year and saves them in one batch. Calculate runs the
' steps in order: a worktime calculation, a data fetch chosen by the PostCodeList setting, and a
' per-person pass. That pass asks a MilitaryJudge for rest days and months and appends them to an
' XML document. A single stored-procedure call then commits the XML for the year. The fetched
' table and the XML builder are instance state handed between these steps, so the steps must run
' in this order on one instance.
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db

Namespace setting
Public Class RestCalculate

    Private m_Year As Integer
    Private m_Dt As DataTable
    Private m_Xml As XmlParameter

    ''' <summary>
    ''' Returns True whenever no exception escapes; the commit's own result is not passed back.
    ''' </summary>
    Public Shared Function Calculate(ByVal year As Integer) As Boolean
        Dim rest As RestCalculate
        rest = New RestCalculate(year)
        rest.ActionTemplate()

        Return True
    End Function

    Public Sub New(ByVal year As Integer)
        ' The XML builder starts from a "root" element, and CalculateAction adds one param per
        ' person.
        m_Xml = New XmlParameter("root")
        m_Year = year
    End Sub

    Private Sub ActionTemplate()

        Cron.DailyCron.WorktimeCalculate.Calculate()
        ' The value "-1" selects the unfiltered query keyed by RestCalculateMode. Any other value
        ' is passed as the mode of the filtered query, together with LimitMonth.
        If Param.Current.Application("CronGroup.PostCodeList") <> "-1" Then
            '  有設定才用指定條件進行
            GetDataByDate()
            ' This log line is written only when GetDataByDate succeeds, because the catch
            ' logs the error and rethrows it.
            CronUtility.Log("RestCalculate", "GetDataByDate")
        Else
            GetData()
            CronUtility.Log("RestCalculate", "GetData")
        End If
        CalculateAction()
        CommitResult()
    End Sub

    '  取得資料
    Private Sub GetData()
        Dim generic As GenericDb
        generic = GenericDb.GetDbInstance
        generic.NewCommand("WELVALIA")
        generic.CommandText = "[WELVALIA.humanly.setting.RestCalculate_1]"
        generic.CommandType = CommandType.StoredProcedure
        generic.ParametersAdd("@__mode", Param.Current.Application("CronGroup.RestCalculateMode"))

        m_Dt = generic.GetDataTable("")

    End Sub

    Private Sub GetDataByDate()
        Try
            Dim generic As GenericDb
            generic = GenericDb.GetDbInstance
            generic.NewCommand("WELVALIA")
            generic.CommandText = "[WELVALIA.humanly.setting.RestCalculate_2]"
            generic.CommandType = CommandType.StoredProcedure
            generic.ParametersAdd("@__mode", Param.Current.Application("CronGroup.PostCodeList"))
            generic.ParametersAdd("@__month", Param.Current.Application("CronGroup.LimitMonth"))
            m_Dt = generic.GetDataTable("")
        Catch ex As Exception
            CronUtility.Log("GetDataByDate", "Error")
            Throw
        End Try
    End Sub

    Private Sub CalculateAction()

        Dim group As GroupHumRules
        group = New GroupHumRules()

        Dim judge As MilitaryJudge

        Dim people As PeopleLdapClass

        people = New PeopleLdapClass()

        Dim i As Integer
        For i = 0 To m_Dt.Rows.Count - 1

            ' One PeopleLdapClass instance is reused for every row, and SetRow loads the current
            ' row before the judge reads it.
            people.SetRow(m_Dt.Rows(i))

            ' The judge is chosen by the person's Mode and is given the year and the rest rules
            ' for the person's Postid. RestdaysTemplateMethod then computes RestDays and
            ' RestMonths, which are stored as the days and emptime attributes.
            judge = MilitaryJudge.GetInstance(people.Mode)
            judge.Initialize()
            judge.SetPeople(people)
            judge.SetYear(m_Year)
            judge.SetRestRules(group(people.Postid))
            judge.RestdaysTemplateMethod()

            m_Xml.AddParam()
            m_Xml.AddParamValue("uid", people.Uid, XmlParameterElementMode.Attribute)
            m_Xml.AddParamValue("days", judge.RestDays, XmlParameterElementMode.Attribute)
            m_Xml.AddParamValue("emptime", judge.RestMonths, XmlParameterElementMode.Attribute)

        Next

    End Sub

    Private Function CommitResult() As Boolean
        Dim generic As GenericDb
        generic = GenericDb.GetDbInstance
        generic.NewCommand("WELVALIA")
        generic.CommandText = "[WELVALIA.humanly.setting.CalRestday_2]"
        generic.CommandType = CommandType.StoredProcedure
        generic.ParametersAdd("@__year", m_Year)
        generic.ParametersAdd("@__admin", 0)
        generic.ParametersAddNtext("@__str", m_Xml.InnerXml)

        If Param.Current.IsDebug Then
            EZFn.Write(m_Xml.InnerXml)
        End If

        ' Returns True only when the procedure's scalar result is greater than zero.
        If generic.ExecuteScalar > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
End Namespace
