' Works out, for one person and one leave year, how the used leave days beyond the required days
' split into the C1 to C4 figures. A row from GetDataTable supplies uid, year, start and end
' month, used days and reserved days. SetRow or SetRow_RALVIVEL stores the row and makes the one
' DetailHolder query leave details over the date range from Sdatetime to Edatetime. C is used days
' minus the required days, never below zero. C3 is what is left after the holder's abroad days,
' the holder's extra days and the reserved days are taken off.
Imports Microsoft.VisualBasic

Namespace Expense.RestdayMoney
''' <summary>
''' 代表一個人員一個年度的假單資訊
''' </summary>
Public Class AvdayTypeClass
    Private m_Row As DataRow
    Private m_DetailHolder As New DetailHolder

    ''' <summary>
    ''' Loads the year's rows for one uid from the WELVALIA connection; each row is meant to be
    ''' passed to SetRow.
    ''' </summary>
    Shared Function GetDataTable(ByVal uid As Int32, ByVal year As Int32) As DataTable
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
        db.NewCommand("WELVALIA")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.CommonClass.Expense.RestdayMoney.AvdayTypeClass_1]"
        db.ParametersAdd("@__uid", uid)
        db.ParametersAdd("@__year", year)
        Return db.GetDataTable("")
    End Function

    ''' <summary>
    ''' Must be called before any other property is read. It replaces the row and requeries the
    ''' details. SetRow_RALVIVEL only sums the raw totals, so C1 and C2 differ between the two
    ''' paths.
    ''' </summary>
    Sub SetRow(ByVal row As DataRow)
        m_Row = row
        InitData()
    End Sub
    Sub SetRow_RALVIVEL(ByVal row As DataRow)
        m_Row = row
        InitData_RALVIVEL()
    End Sub

    Private Sub InitData()
        m_DetailHolder.InitData(Uid, Sdatetime, Edatetime)
    End Sub
    Private Sub InitData_RALVIVEL()
        m_DetailHolder.InitData_RALVIVEL(Uid, Sdatetime, Edatetime)
    End Sub

    ''' <summary>
    ''' 計算式子為 C = A - B, 最小為0不可為負數
    ''' C3 = C - C1 - C2 - C4
    ''' C1 = AbroadDays
    ''' C2 = Days
    ''' C4 = Reserv
    ''' </summary>
    Public ReadOnly Property C3() As Double
        Get
            ' Example: A = 20 and B = 14 give C = 6; with C1 = 1, C2 = 2 and C4 = 1, C3 = 2.
            ' Unlike C, C3 is not clamped and can be negative.
            Return C - C1 - C2 - C4
        End Get
    End Property

    Public ReadOnly Property C1() As Double
        Get
            Return m_DetailHolder.AbroadDays
        End Get
    End Property

    Public ReadOnly Property C2() As Double
        Get
            Return m_DetailHolder.Days
        End Get
    End Property

    Public ReadOnly Property TotalDays() As Double
        Get
            Return m_DetailHolder.TotalDays
        End Get
    End Property

    ''' <summary>
    ''' Returns the same holder value as C2.
    ''' </summary>
    Public ReadOnly Property TotalDaysOver() As Double
        Get
            Return m_DetailHolder.Days
        End Get
    End Property

    Public ReadOnly Property C4() As Double
        Get
            Return Reserv()
        End Get
    End Property

    ''' <summary>
    ''' 累計當年度已請休假日數
    ''' </summary>
    Public ReadOnly Property A() As Double
        Get
            Return Me.Days
        End Get
    End Property

    ''' <summary>
    ''' 應休假日數
    ''' </summary>
    Public ReadOnly Property B() As Double
        Get
            Return Me.MustDays
        End Get
    End Property

    Public ReadOnly Property C() As Double
        Get
            ' Example: 10 used days against 14 required gives max(0, -4) = 0; 17 used days gives
            ' 3.
            Return Math.Max(0.0, A - B)
        End Get
    End Property

    Private ReadOnly Property Days() As Double
        Get
            ' CDbl throws if the column holds DBNull.
            Return CDbl(m_Row("eiprd_days"))
        End Get
    End Property

    Private ReadOnly Property Reserv() As Double
        Get
            Return CDbl(m_Row("eiprd_reserv"))
        End Get
    End Property

    Public ReadOnly Property MustDays() As Int32
        Get
            ' DetailHolder returns 14 for everyone, so B is the same in every row.
            Return DetailHolder.MustDays
        End Get
    End Property

    Public ReadOnly Property Uid() As Int32
        Get
            Return m_Row("eiprd_uid")
        End Get
    End Property

    Public ReadOnly Property Year() As Int32
        Get
            Return m_Row("eiprd_year")
        End Get
    End Property

    Private ReadOnly Property Smonth() As Int32
        Get
            Return m_Row("eipav_smonth")
        End Get
    End Property

    Private ReadOnly Property Emonth() As Int32
        Get
            Return m_Row("eipav_emonth")
        End Get
    End Property

    Public ReadOnly Property Sdatetime() As DateTime
        Get
            ' The range starts at midnight on the first day of the start month in Year.
            Dim d As New DateTime(Year, Smonth, 1)
            Return d
        End Get
    End Property

    Public ReadOnly Property Edatetime() As DateTime
        Get
            ' Any end month other than 12 is taken to fall in the next year and ends at midnight
            ' on that month's last day. For example, Year Y with Emonth 8 gives 31 August of Y+1
            ' at 00:00. December stays within Year and ends at 23:59:59.
            If Not Emonth = 12 Then
                Dim d As New DateTime(Year + 1, Emonth, DateTime.DaysInMonth(Year + 1, Emonth))
                Return d
            Else
                Dim d As New DateTime(Year, 12, 31, 23, 59, 59)
                Return d
            End If
        End Get
    End Property
End Class
End Namespace
