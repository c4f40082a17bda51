' Loads one recipient's payment rows for a year and derives yearly pay, yearly tax and the first
' and last paid month from them. The constructor runs the query at once, and every property then
' reads that same table. The month properties take the first and last rows in the order the stored
' procedure returns them.
Imports Microsoft.VisualBasic
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.WELVALIA
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Payment
Namespace Payment

Public Class ExportApplyImcomeDataDetail

    Private YearValue As Integer
    Private IdValue As String

    Private PayReturnTotalYear As Integer = 0
    Private PayReturnDetailTotalYear As Integer = 0
    Private PaymentDatatableValue As DataTable

    ''' <summary>
    ''' Needs at least one row; with an empty table, Rows(0) throws.
    ''' </summary>
    Private ReadOnly Property PaymentStartMonth() As String
        Get
            Return PaymentDatatableValue.Rows(0)("pypym_month")
        End Get
    End Property

    Private ReadOnly Property PaymentEndMonth() As String
        Get
            Return PaymentDatatableValue.Rows(PaymentDatatableValue.Rows.Count - 1)("pypym_month")
        End Get
    End Property

    Public Sub New(ByVal year As Integer, ByVal id As String)
        IdValue = id
        YearValue = year
        Initialize()
    End Sub

    Private Sub Initialize()
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("Payment")
        db.CommandText = "[WELVALIA.CommonClass.Payment.ExportApplyImcomeDataDetail_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__id", IdValue)
        db.ParametersAdd("@__pypym_year", YearValue)
        PaymentDatatableValue = db.GetDataTable("")
    End Sub

    Private Function MingoYear() As Integer
        Return YearValue - 1911
    End Function

    Public ReadOnly Property PaymentMonthRange() As String
        Get
            ' Year 2023 with rows holding months "01" then "12" gives "112" & "01" & "112" & "12",
            ' that is "11201" followed by "11212".
            Return MingoYear.ToString.PadLeft(3, "0") & PaymentStartMonth & MingoYear.ToString.PadLeft(3, "0") & PaymentEndMonth
        End Get
    End Property


    ''' <summary>
    ''' For each row, adds MonthPay1 and MonthPay4 and subtracts MonthPay2 and MonthPay3, e.g. 30000
    ''' - 1000 - 500 + 200 = 28700. An empty table gives 0.
    ''' </summary>
    Public ReadOnly Property YearPay() As Integer
        Get
            Dim total As Integer = 0
            For Each row As DataRow In PaymentDatatableValue.Rows
                total += row("MonthPay1") - row("MonthPay2") - row("MonthPay3") + row("MonthPay4")
            Next
            Return total
        End Get
    End Property

    ''' <summary>
    ''' Sums MonthTax1 minus MonthTax2 over all rows; an empty table gives 0.
    ''' </summary>
    Public ReadOnly Property YearTax() As Integer
        Get
            Dim total As Integer = 0
            For Each row As DataRow In PaymentDatatableValue.Rows
                total += row("MonthTax1") - row("MonthTax2")
            Next
            Return total
        End Get
    End Property

End Class
End Namespace
