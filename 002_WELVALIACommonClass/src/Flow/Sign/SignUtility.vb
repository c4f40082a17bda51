' Reads a user's pending-signature, in-review, denied and withdrawn document lists, and their
' flow-info history. Each method opens its own GenericDb command on the "edoc" or "humanly"
' connection, runs one named stored procedure and returns the resulting DataTable. The
' agent-visibility application setting, read by IsAgentedApplVisible, either picks between
' procedure variants or is passed to the procedure as a 0/1 flag. GetReadyForSignMultiInstance
' joins the local pending list with the same list fetched through each linked server from
' FlowingSyncUtility, and tags every row with the id of the server it came from. Flow-info queries
' default to a window from a configured number of months back until now.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web
Imports WELVALIA.CommonClass.Db

Namespace Flow.Sign
    Public Class SignUtility
        Shared Function GetReadyForSign(ByVal uid As Integer) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")

            '是否被代理人簽核
            If IsAgentedApplVisible() = True Then
                db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_11]"
            Else
                db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_1]"
            End If

            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            Return db.GetDataTable()
        End Function

        ''' <summary>
        ''' Only the organize values listed in each branch choose a procedure. When agent-visible,
        ''' ELLATEC shares _11 with Default and GARMENIA has no case. When not agent-visible, each
        ''' listed value has its own procedure.
        ''' </summary>
        Shared Function GetReadyForSign(ByVal uid As Integer, ByVal organize As String) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")

            '是否被代理人簽核
            If IsAgentedApplVisible() = True Then
                Select Case organize
                    Case "Privonix", "EVVOTEC"
                        db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_12]"
                    Case "Default", "ELLATEC"
                        db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_11]"
                End Select
            Else
                Select Case organize
                    Case "Privonix", "EVVOTEC"
                        db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_13]"
                    Case "ELLATEC"
                        db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_14]"
                    Case "Default"
                        db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_1]"
                    Case "GARMENIA"
                        db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_15]"

                End Select
            End If

            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            Return db.GetDataTable()
        End Function

        Public Shared Function GetDeptReadyForSign(ByVal uid As Integer) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")


            db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.DepSignUtility_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)

            If IsAgentedApplVisible() = True Then
                db.ParametersAdd("@__IsAgentedApplVisible", 1)
            Else
                db.ParametersAdd("@__IsAgentedApplVisible", 0)
            End If

            Return db.GetDataTable()
        End Function

        ''' <summary>
        ''' True only when the application setting is exactly the string "1"; values such as "0",
        ''' "true" or an empty value all give False.
        ''' </summary>
        Public Shared Function IsAgentedApplVisible() As Boolean
            If Param.Current.Application("Flow.IsAgentedApplVisible") = "1" Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Local rows come from GetReadyForSign(uid), so they follow the agent-visibility choice,
        ''' while linked-server rows always come from _10. The added column is given no type, so
        ''' DataColumnCollection.Add makes it a String column and the integer ids are stored as
        ''' text, e.g. "0" for local rows.
        ''' </summary>
        Shared Function GetReadyForSignMultiInstance(ByVal uid As Integer) As DataTable
            Dim dtReadyForSign As DataTable = GetReadyForSign(uid)
            dtReadyForSign.Columns.Add("linkedServerId")
            ' Tagging happens before any merge, so the 0 lands only on local rows; SetColumnValue
            ' overwrites every row of whatever table it gets.
            SetColumnValue(dtReadyForSign, "linkedServerid", 0)

            ' get all link servers
            Dim dtLinkedServerList As DataTable = FlowingSync.FlowingSyncUtility.GetLinkedServerList()

            ' With no linked servers the loop is skipped and only the local rows, tagged 0, are
            ' returned.
            For Each rLinkedServer As DataRow In dtLinkedServerList.Rows
                Dim db As GenericDb = GenericDb.GetDbInstance
                db.NewCommand("edoc")
                db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_10]"
                db.CommandType = CommandType.StoredProcedure
                db.ParametersAdd("@__eipsls_name", rLinkedServer("eipsls_name"))
                ' The uid is passed as text here, while the local procedures receive it as an
                ' Integer.
                db.ParametersAdd("@__uid", uid.ToString)

                Dim dt As DataTable = db.GetDataTable()
                dt.Columns.Add("linkedServerId")
                ' Each server's rows are tagged on their own table before merging, so with servers
                ' 3 and 5 the result holds local rows tagged 0, then rows tagged 3 and rows tagged
                ' 5.
                SetColumnValue(dt, "linkedServerid", rLinkedServer("eipsls_id"))
                ' Merge matches columns by name; rows are appended unless the tables carry a
                ' primary key, in which case rows with matching keys are updated instead.
                dtReadyForSign.Merge(dt)
            Next

            Return dtReadyForSign
        End Function

        ''' <summary>
        ''' Overwrites the column in every row with the same value; callers passing an object, such
        ''' as a DataRow field, rely on its implicit conversion to Integer.
        ''' </summary>
        Shared Sub SetColumnValue(ByRef dt As DataTable, ByVal columnName As String, ByVal val As Integer)
            For Each dr As DataRow In dt.Rows
                dr(columnName) = val
            Next
        End Sub

        Shared Function GetReadyForSign_id(ByVal id As String) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")
            db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__id", id)
            Return db.GetDataTable()
        End Function

        Shared Function GetExaminingList(ByVal uid As Integer, ByVal isJoinBPM As Boolean) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")
            db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_3]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            ' The flag reaches the procedure as the text "True" or "False", not as a bit value.
            db.ParametersAdd("@__isJoinBPM", isJoinBPM.ToString)
            Return db.GetDataTable()
        End Function

        Shared Function GetExaminingList_id(ByVal id As String) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")
            db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_4]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__id", id)
            Return db.GetDataTable()
        End Function

        Shared Function GetDeniedList(ByVal uid As Integer) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")
            db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_5]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            Return db.GetDataTable()
        End Function

        Shared Function GetSignoffWithdrawList(ByVal uid As Integer) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")
            db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_16]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            Return db.GetDataTable()
        End Function

        Shared Function GetDeniedList_id(ByVal id As String) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")
            db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_6]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__id", id)
            Return db.GetDataTable()
        End Function

        ''' <summary>
        ''' Default window: from the first day of the month that GetSdate returns up to the current
        ''' moment.
        ''' </summary>
        Shared Function GetFlowInfo(ByVal uid As Integer) As DataTable
            Return GetFlowInfo(uid, GetSdate(), DateTime.Now)
        End Function

        Shared Function GetFlowInfo_id(ByVal id As String) As DataTable
            Return GetFlowInfo_id(id, GetSdate(), DateTime.Now)
        End Function

        Shared Function GetFlowInfo(ByVal uid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            ' Flow info comes from the "humanly" connection, not from "edoc" like the list queries
            ' above.
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_7]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__sdate", sdate)
            db.ParametersAdd("@__edate", edate)
            Return db.GetDataTable()
        End Function

        Shared Function GetFlowInfo_id(ByVal id As String, ByVal sdate As DateTime, ByVal edate As DateTime) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.Flow.Sign.SignUtility_8]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__id", id)
            db.ParametersAdd("@__sdate", sdate)
            db.ParametersAdd("@__edate", edate)
            Return db.GetDataTable()
        End Function

        Private Shared Function GetSdate() As DateTime
            ' Counts back DashBoard.ExpenseLimit whole months from today, and Integer.Parse throws
            ' if the setting is not a number. A setting of 3 in month 2 gives month 11 of the
            ' previous year, because AddMonths carries across years.
            Dim sdate As DateTime = DateTime.Today.AddMonths(-Integer.Parse(Param.Current.Application("DashBoard.ExpenseLimit")))
            ' Resets the result to day 1 at midnight, so the window starts at the beginning of
            ' that month whatever today's day is.
            Return New DateTime(sdate.Year, sdate.Month, 1)
        End Function
    End Class
End Namespace
