' Checks a shift-change request for one user against the change-class rules loaded for that user
' and a request type. The constructor loads the rule rows and the user's data. Check then applies
' two tests to each rule: a count limit within the rule's period, and a ban on listed old class
' sets. It stops at the first failure and returns a message.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.dayoff.range

Namespace dayoff
    Public Class ChangeClassRulesValidation
        Private UidValue As Integer
        Private CudValue As ClassUserData
        Private TypeValue As Integer
        Private RulesDatatableValue As DataTable
        Public Overridable ReadOnly Property Rules() As DataTable
            Get
                Return RulesDatatableValue
            End Get
        End Property
        ''' <summary>
        ''' Loads the rules right away, so Rules shows the database as it was when the object was
        ''' created.
        ''' </summary>
        Public Sub New(ByVal uid As Integer, ByVal type As Integer)
            UidValue = uid
            TypeValue = type
            CudValue = New ClassUserData(uid)
            Me.Initialize()
        End Sub

        Private Sub Initialize()
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.dayoff.ChangeClassRulesValidation_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", UidValue)
            db.ParametersAdd("@__type", TypeValue)
            RulesDatatableValue = db.GetDataTable("")
        End Sub

        ''' <summary>
        ''' Returns True when every rule passes, including when no rules were loaded; on failure,
        ''' message holds the reason, and on success it is left unchanged.
        ''' </summary>
        Public Function Check(ByVal humwrDate As DateTime, ByVal oldClasssetId As Integer, ByRef message As String) As Boolean
            For Each dr As DataRow In Rules.Rows
                If Not LimitCheckSingleRuleTimes(humwrDate, dr("humccr_period"), dr("humccr_applyLimit")) Then
                    message = RangeTypeClass.GetRangeTypeName(dr("humccr_period")) & "申請次數超過上限"
                    Return False
                End If
                If Not LimitCheckSingleRuleClasssetId(dr("humccr_id"), oldClasssetId) Then
                    message = "此班別不可調換班"
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Works out the period that contains humwrDate from the rule's period type and the user's
        ''' Smonth and Emonth, then counts the user's existing requests in that period.
        ''' </summary>
        Private Function LimitCheckSingleRuleTimes(ByVal humwrDate As DateTime, ByVal type As RangeType, ByVal limit As Integer) As Boolean
            Dim [sDate] As New DateTime(0), eDate As New DateTime(0)

            ' When no period can be worked out, this rule puts no limit on the request.
            If ProcessUtility.GetRange([sDate], eDate, humwrDate, type, CudValue.Smonth, CudValue.Emonth) Then
                Dim db As GenericDb = GenericDb.GetDbInstance()
                db.NewCommand("humanly")
                db.CommandText = "[WELVALIA.CommonClass.dayoff.ChangeClassRulesValidation_2]"
                db.CommandType = CommandType.StoredProcedure
                db.ParametersAdd("@__uid", CudValue.Uid)
                db.ParametersAdd("@__sdate", sDate)
                db.ParametersAdd("@__edate", eDate)
                Dim times As Integer = CType(db.ExecuteScalar(), Integer)
                ' The new request is counted too: with a limit of 3, two existing requests pass (2
                ' + 1 = 3) and three fail (3 + 1 = 4).
                If times + 1 > limit Then
                    '超過規則
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        End Function

        Private Function LimitCheckSingleRuleClasssetId(ByVal humccrId As Integer, ByVal oldClasssetId As Integer) As Boolean
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.dayoff.ChangeClassRulesValidation_3]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__humccna_ruleId", humccrId)
            db.ParametersAdd("@__humccna_classset", oldClasssetId)
            ' Any matching entry means the old class set is listed under this rule and may not be
            ' changed.
            If db.ExecuteScalar() > 0 Then
                Return False
            Else
                Return True
            End If
        End Function
    End Class

End Namespace
