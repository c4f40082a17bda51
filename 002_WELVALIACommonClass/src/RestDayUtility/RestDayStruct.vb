' Reads leave figures from stored procedures through GenericDb and works out how many leave days
' remain. Each shared function opens a command on the WELVALIA or humanly connection, binds uid
' and year parameters, and returns a table or a scalar. RetentionDay subtracts GetUsedRest, scaled
' by daymins, from GetReservDays. An instance loads one result table in its constructor through
' GetRestDayDt. Its properties then read columns of the first row, so GetInstance or New must run
' before any property is used.
Imports WELVALIA.CommonClass.Db

Namespace RestDayUtility
    ''' <summary>
    '''  休假設定Utility
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RestDayStruct

        ''' <summary>
        ''' Returns the whole table from the dayoff procedure for one uid and year. The constructor
        ''' keeps this table in m_Dt, and the instance members read only its first row.
        ''' </summary>
        Public Shared Function GetRestDayDt(ByVal uid As Integer, ByVal year As Integer) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.dayoff.DayoffUtility_1]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__year", year)
            Return db.GetDataTable("")
        End Function

        ''' <summary>
        ''' The scalar is converted straight to Double. A DBNull result makes CType raise
        ''' InvalidCastException, while Nothing converts to 0.
        ''' </summary>
        Public Shared Function GetReservDays(ByVal uid As Integer, ByVal wantYear As Integer) As Double
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.RestDayUtility.RestDayStruct_2]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__year", wantYear)
            Return CType(db.ExecuteScalar, Double)
        End Function

        Public Shared Function GetReservDays(ByVal uid As Integer, ByVal wantYear As Integer, ByVal selectYear As Integer) As Double
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.RestDayUtility.RestDayStruct_3]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__year", wantYear)
            db.ParametersAdd("@__selectyear", selectYear)
            Return CType(db.ExecuteScalar, Double)
        End Function

        Public Shared Function GetUseVacation(ByVal uid As Integer, ByVal from As Integer, ByVal sdate As Date, ByVal edate As Date) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.humanly.data_transfer.restday_5]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__vaid", 21)
            db.ParametersAdd("@__from", from)
            db.ParametersAdd("@__sdate", sdate)
            db.ParametersAdd("@__edate", edate)

            Dim r As Object = db.ExecuteScalar()
            If r Is DBNull.Value Then
                Return 0
            Else
                Return CType(r, Integer)
            End If
        End Function

        ''' <summary>
        ''' Works like GetUseVacation but with no end date, only sdate. It uses the same vaid 21 and
        ''' the same rule that DBNull becomes 0.
        ''' </summary>
        Public Shared Function GetUsedRest(ByVal uid As Integer, ByVal from As Integer, ByVal sdate As Date) As Integer

            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.humanly.data_transfer.restday_6]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__vaid", 21)
            db.ParametersAdd("@__from", from)
            db.ParametersAdd("@__sdate", sdate)

            Dim r As Object = db.ExecuteScalar()
            If r Is DBNull.Value Then
                Return 0
            Else
                Return CType(r, Integer)
            End If

        End Function

        ''' <summary>
        ''' Reserved days minus the used amount divided by daymins. For example, GetReservDays 10
        ''' and GetUsedRest 960 with daymins 480 gives 10 - 2 = 8. The year is passed as
        ''' GetUsedRest's from argument. Because / on Integers gives a Double, daymins 0 gives
        ''' infinity or NaN rather than an exception.
        ''' </summary>
        Public Shared Function RetentionDay(ByVal uid As Integer, ByVal year As Integer, ByVal sdate As Date, ByVal daymins As Integer) As Double
            Return GetReservDays(uid, year) - GetUsedRest(uid, year, sdate) / daymins
        End Function

        Public Shared Function RetentionDay(ByVal uid As Integer, ByVal year As Integer, ByVal styear As Integer, ByVal sdate As Date, ByVal daymins As Integer) As Double
            ' The logged reserve total comes from the two-argument GetReservDays, but the returned
            ' value uses the three-argument overload with styear, so the two can differ. Each of
            ' these calls queries the database again.
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite(year & "年休假天數=" & GetReservDays(uid, year))
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("已使用天數=" & (GetUsedRest(uid, year, sdate) / daymins).ToString)
            Return GetReservDays(uid, year, styear) - GetUsedRest(uid, year, sdate) / daymins
        End Function


        ''' <summary>
        ''' Result of GetRestDayDt, set once in the constructor and not replaced afterwards.
        ''' </summary>
        Private m_Dt As DataTable

        Public Shared Function GetInstance(ByVal uid As Integer, ByVal year As Integer) As RestDayStruct
            Return New RestDayStruct(uid, year)
        End Function

        Public Sub New(ByVal uid As Integer, ByVal year As Integer)
            m_Dt = GetRestDayDt(uid, year)
        End Sub

        Protected ReadOnly Property Year() As Integer
            Get
                ' Reads row 0 directly, so an empty table makes Rows(0) throw. The column value is
                ' converted to Integer implicitly.
                Return m_Dt.Rows(0)("eiprd_year")
            End Get
        End Property

        Protected ReadOnly Property Uid() As Integer
            Get
                Return m_Dt.Rows(0)("eiprd_uid")
            End Get
        End Property

        ''' <summary>
        ''' True when the loaded Year is at most limit years after wantYear. Year 110, wantYear 107
        ''' and limit 2 give a gap of 3, which is more than 2, so False; wantYear 108 gives 2 and
        ''' True. A wantYear later than Year gives a negative gap and so True.
        ''' </summary>
        Public Function LimitCheck(ByVal wantYear As Integer, ByVal limit As Integer) As Boolean
            If Year - wantYear > limit Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' 特休假總天數 (可以自動化算薪餘轉下來的)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property RestDays() As Double
            Get
                ' An empty table yields 0 instead of an error.
                If m_Dt.Rows.Count = 0 Then Return 0
                ' Total days minus the larger of reserv and planday, minus usepay. For example,
                ' days 14, reserv 3, planday 5 and usepay 2 give 14 - 5 - 2 = 7.
                Return m_Dt.Rows(0)("eiprd_days") - Math.Max(m_Dt.Rows(0)("eiprd_reserv"), m_Dt.Rows(0)("eiprd_planday")) - (m_Dt.Rows(0)("eiprd_usepay"))
            End Get
        End Property

        Public ReadOnly Property UsePayDays() As Double
            Get
                If m_Dt.Rows.Count = 0 Then Return 0
                Return m_Dt.Rows(0)("eiprd_usepay")
            End Get
        End Property
    End Class
End Namespace
