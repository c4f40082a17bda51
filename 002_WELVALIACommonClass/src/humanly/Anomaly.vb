Imports WELVALIA.CommonClass.Db
Namespace humanly
    Public Class Anomaly

        ''' <summary>
        ''' Loads the code-to-name table on the first call and keeps it for the process lifetime, so
        ''' later table edits are not seen. A code with no row returns Nothing. A duplicate
        ''' humab_code makes Add throw before __ht is set, so nothing is cached and the next call
        ''' loads again.
        ''' </summary>
        Public Shared ReadOnly Property Message(ByVal index As AbnormalStatus) As String
            Get
                If __ht Is Nothing Then
                    Dim ht As New Hashtable
                    Dim db As GenericDb = GenericDb.GetDbInstance()
                    db.NewCommand("humanly")
                    db.CommandText = "[WELVALIA.CommonClass.humanly.Anomaly_2]"
                    db.CommandType = CommandType.StoredProcedure
                    Dim dt As DataTable = db.GetDataTable("")
                    For Each dr As DataRow In dt.Rows()
                        ht.Add(CType(CInt(dr("humab_code")), AbnormalStatus), dr("humab_name"))
                    Next
                    __ht = ht

                End If

                Return CStr(__ht(index))

            End Get
        End Property
        Private Shared __ht As Hashtable
        ''' <summary>
        ''' Values must match humab_code in the database. Implicit members continue the count, so Ok
        ''' is 1 through LackOfNoonSignOut at 6, and LeaveEarly is 8 through DayoffSignInAbnormal at
        ''' 13.
        ''' </summary>
        Public Enum AbnormalStatus
            Initialize = 0

            Ok
            LackOfForm
            LackOfMorningSignIn
            LackOfMorningSignOut
            LackOfNoonSignIn
            LackOfNoonSignOut
            Late = 7
            LeaveEarly
            MorningShortage
            NoonShortage
            Shortage
            DayoffSignOutAbnormal
            DayoffSignInAbnormal
            WorkTimeOverflow = 14
            DelaySignOut = 15
            LackSignIn = 16
            LackSignOut = 17
            LateLeaveEarly = 18
            LackOfCompletedForm = 19
            Abnormal = 1    ' stored codes above it are anomalies (Ok and Initialize are not)

        End Enum


    End Class
End Namespace
