' Adds up a person's leave-detail rows over a date range into total days and overseas days. Both
' InitData variants reset the sums, run the same stored procedure on the humanly connection and
' pass each row through one DetailUtility, which turns the row into days. InitData then keeps only
' the part above MustDays, while InitData_RALVIVEL leaves the raw sums. The results are read
' afterwards through TotalDays, AbroadDays and Days.
Imports Microsoft.VisualBasic

Namespace Expense.RestdayMoney
Public Class DetailHolder
    Private m_TotalDays As Double
    Private m_AbroadDays As Double
    Private m_Days As Double
    Private m_Dt As DataTable

    ''' <summary>
    ''' The fixed required day count, 14, shared by every instance; ProcessData uses it as the
    ''' threshold.
    ''' </summary>
    Public Shared ReadOnly Property MustDays() As Int32
        Get
            Return 14
        End Get
    End Property

    Sub New()
    End Sub

    Public ReadOnly Property TotalDays() As Double
        Get
            Return m_TotalDays
        End Get
    End Property

    Public ReadOnly Property AbroadDays() As Double
        Get
            Return m_AbroadDays
        End Get
    End Property

    Public ReadOnly Property Days() As Double
        Get
            Return m_Days
        End Get
    End Property

    Private Sub Initialize()
        m_TotalDays = 0
        m_AbroadDays = 0
        m_Days = 0

    End Sub
    Public Sub InitData(ByVal uid As Int32, ByVal sdatetime As DateTime, ByVal edatetime As DateTime)
        ' The reset comes first so that calling again on the same holder does not add onto earlier
        ' sums.
        Initialize()
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.CommonClass.Expense.RestdayMoney.DetailHolder_1]"
        db.ParametersAdd("@__uid", uid)
        db.ParametersAdd("@__sdatetime", sdatetime)
        db.ParametersAdd("@__edatetime", edatetime)
        m_Dt = db.GetDataTable("")
        ProcessData()
    End Sub
    Public Sub InitData_RALVIVEL(ByVal uid As Int32, ByVal sdatetime As DateTime, ByVal edatetime As DateTime)
        Initialize()
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.CommonClass.Expense.RestdayMoney.DetailHolder_1]"
        db.ParametersAdd("@__uid", uid)
        db.ParametersAdd("@__sdatetime", sdatetime)
        db.ParametersAdd("@__edatetime", edatetime)
        m_Dt = db.GetDataTable("")
        ProcessData_GARROLIA()
    End Sub

    Private Sub ProcessData()
        Dim du As New DetailUtility
        For Each row As DataRow In m_Dt.Rows
            du.SetRow(row)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("m_TotalDays=" & m_TotalDays)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("MustDays=" & MustDays())
            m_TotalDays += du.TotalDays

            If du.IsOversea Then
                m_AbroadDays += du.TotalDays
            End If
        Next
        ' TotalDays stays the raw sum. Example: total 20 with abroad 16 gives abroad max(0, 2) = 2
        ' and days 20 - 14 - 2 = 4. Total 20 with abroad 5 gives abroad 0 and days 6. A total of
        ' 14 or less sets both to 0.
        If m_TotalDays > MustDays() Then
            m_AbroadDays = Math.Max(0, m_AbroadDays - MustDays())
            m_Days = m_TotalDays - MustDays() - m_AbroadDays
        Else
            m_AbroadDays = 0
            m_Days = 0
        End If

    End Sub
    Private Sub ProcessData_GARROLIA()
        ' One DetailUtility is reused; SetRow only points it at each row in turn.
        Dim du As New DetailUtility
        For Each row As DataRow In m_Dt.Rows
            du.SetRow(row)
            m_TotalDays += du.TotalDays

            If du.IsOversea Then
                m_AbroadDays += du.TotalDays
            End If
        Next
    End Sub

    Public Class DetailUtility
        Private m_Row As DataRow

        Sub SetRow(ByVal row As DataRow)
            m_Row = row
        End Sub

        Public ReadOnly Property TotalDays() As Double
            Get
                ' Divides the row's total by its dayMins value, so a total of 720 with 480 per day
                ' gives 1.5 days.
                Return m_Row("humnd_total") / m_Row("humnt_dayMins")
            End Get
        End Property

        Public ReadOnly Property IsOversea() As Boolean
            Get
                ' Only the exact value "1" counts as overseas.
                If m_Row("humnt_isoversea") = "1" Then
                    Return True
                End If
                Return False
            End Get
        End Property
    End Class
End Class
End Namespace
