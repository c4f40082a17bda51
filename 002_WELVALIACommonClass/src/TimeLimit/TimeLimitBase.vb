' Runs a scheduled overdue pass: it reads pending timeout rows, hands each row to a subclass
' chosen by its timeout id, then posts the processed serials back in a single XML call. Subclasses
' are created once per timeout id through reflection and kept in a shared table. They reuse the
' email and SMS templates provided here.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports Antlr.StringTemplate

#Region "任务逾期"
Namespace TimeLimit
Public MustInherit Class TimeLimitBase
    Private Shared ht As New Hashtable

    ''' <summary>
    ''' Resolves the class named TimeLimit_ plus the enum's ToString, so an undefined value such as
    ''' 7 gives TimeLimit_7. If that type cannot be loaded, TimeLimit_1 is used instead, and the
    ''' instance is cached under the original id.
    ''' </summary>
    Private Shared Function GetInstance(ByVal limitType As TimeLimitTypes) As TimeLimitBase
        If ht.ContainsKey(limitType) = False Then
            Dim t As Type
            Try
                t = Type.GetType("WELVALIA.CommonClass.TimeLimit.TimeLimit_" & limitType.ToString(), True)
            Catch ex As Exception
                t = Type.GetType("WELVALIA.CommonClass.TimeLimit.TimeLimit_1", True)
            End Try

            ht.Add(limitType, Activator.CreateInstance(t))
        End If
        Return CType(ht(limitType), TimeLimitBase)
    End Function

    Public Shared Function CronTimeLimit() As Boolean
        '保存TimeXML
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.CommonClass.TimeLimit.TimeLimitBase_1]"
        db.CommandType = CommandType.StoredProcedure
        Dim dt As DataTable = db.GetDataTable("")
        If dt.Rows.Count = 0 Then
            Return True
        End If

        Dim xml As New XmlParameter("root")
        ' The serial is recorded whether Action returns True or False. An exception from Action
        ' leaves the loop, so UpdateProcessed is not called and no serial from this pass is
        ' posted.
        For i As Integer = 0 To dt.Rows.Count - 1 Step 1
            '进行处理
            GetInstance(CType(dt.Rows(i)("fto_timeoutid"), TimeLimitTypes)).Action(CInt(dt.Rows(i)("fto_did")), CInt(dt.Rows(i)("fto_instord")))
            xml.AddParam()
            xml.AddParamValue("serial", CStr(dt.Rows(i)("fto_serial")), XmlParameterElementMode.Attribute)
        Next
        UpdateProcessed(xml)
        Return True
    End Function

    Private Shared Function UpdateProcessed(ByVal xml As XmlParameter) As Integer
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("edoc")
        db.CommandText = "[WELVALIA.CommonClass.TimeLimit.TimeLimitBase_2]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__xml", xml.InnerXml)
        Return db.ExecuteNonQuery()
    End Function

    Protected Shared Function GetEmailTemplate(ByVal locale As String) As StringTemplate
        '返回email的模板参数
        Return StringTemplated.GetSystemTpl("TimeLimit_email", locale)
    End Function

    Protected Shared Function GetSmsTemplate(ByVal locale As String) As StringTemplate
        '返回sms的模板参数
        Return StringTemplated.GetSystemTpl("TimeLimit_sms", locale)
    End Function

    Public MustOverride Function Action(ByVal did As Integer, ByVal instord As Integer) As Boolean

End Class
End Namespace

#End Region
