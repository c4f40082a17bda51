' Splits one overtime record's minutes into a holiday share and capped pay tiers, then prices them
' from the monthly salary. The shared GetDataTable methods load record tables through stored
' procedures. An OvertimeRow is then pointed at one row with Initialize. Initialize must run
' before any row-backed property is read. It first fixes the holiday hours, then passes the
' leftover hours through tiers A, B and C in that order, each RangeQuota taking up to its cap and
' reducing the shared remainder by reference. The totals and formula strings combine the hourly
' rate with the tier hours and the InventoryUtility factors.
Imports WELVALIA.CommonClassLocale

Namespace Overtime.Labor

    ''' <summary>
    ''' 單筆加班計算資料
    ''' </summary>
    ''' <remarks></remarks>
    Public Class OvertimeRow

        ''' <summary>
        ''' Source row for every row-backed property; it stays Nothing until Initialize, so reading
        ''' Uid, AddmtHours, Salary and the like before then fails.
        ''' </summary>
        Private m_Row As DataRow

        ''' <summary>
        ''' A and B are capped by InventoryUtility.RangeA and RangeB, while C uses the 999 default
        ''' and so takes whatever is left; the same objects are reused across Initialize calls.
        ''' </summary>
        Private m_RangeAQuota As RangeQuota
        Private m_RangeBQuota As RangeQuota
        Private m_RangeCQuota As RangeQuota

        ''' <summary>
        ''' 餘數時數
        ''' </summary>
        ''' <remarks>跨一、二級時用來判斷和累加計算剩餘時數使用</remarks>
        Private m_RemainderHours As Double

        ''' <summary>
        ''' 三級(國假或例假)時數
        ''' </summary>
        ''' <remarks>時數上限為八小時(暫時限制)</remarks>
        Private m_HolidayHours As Double = 0
        ''' <summary>
        ''' Set in Initialize from Isvacation for this row's Uid and TargetDate.
        ''' </summary>
        Private m_IfHoliday As Boolean

        ''' <summary>
        ''' 傳回加班資料表
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDataTable(ByVal uid As Int32, ByVal sdate As Date, ByVal edate As Date, ByVal vaid As String) As System.Data.DataTable
            ' Runs the stored procedure on the "humanly" connection with the date range, uid and
            ' vaid, and returns the resulting table as is.
            Dim dbHelper = Db.GenericDb.GetDbInstance()
            dbHelper.NewCommand("humanly")
            dbHelper.CommandText = "[WELVALIA.CommonClass.Overtime.Labor.OvertimeRow_1]"
            dbHelper.CommandType = CommandType.StoredProcedure
            dbHelper.ParametersAdd("@__sdate", sdate)
            dbHelper.ParametersAdd("@__edate", edate)

            dbHelper.ParametersAdd("@__uid", uid)
            dbHelper.ParametersAdd("@__vaid", vaid)

            Dim dt = dbHelper.GetDataTable()
            Return dt
        End Function

        ''' <summary>
        ''' Return 當月加班資料表。
        ''' </summary>
        ''' <param name="humntId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDataTable(ByVal humntId As Int32) As DataTable
            ' Overload that selects by humnt_id through a second stored procedure.
            Dim dbHelper = Db.GenericDb.GetDbInstance()
            dbHelper.NewCommand("humanly")
            dbHelper.CommandText = "[WELVALIA.CommonClass.Overtime.Labor.OvertimeRow_2]"
            dbHelper.CommandType = CommandType.StoredProcedure
            dbHelper.ParametersAdd("@__humnt_id", humntId)
            Dim dt = dbHelper.GetDataTable
            Return dt
        End Function

        ''' <summary>
        ''' 判斷是否有可轉成加班費的時數(判斷分三級時數計算)
        ''' </summary>
        ''' <returns>有可轉的時數傳回True</returns>
        ''' <remarks></remarks>
        Public Function IfMoney() As Boolean

            ' Only tiers A and B count here; tier C hours and holiday hours do not make this True.
            If m_RangeAQuota.MoneyHours > 0 OrElse m_RangeBQuota.MoneyHours > 0 Then
                Return True
            End If

            Return False
        End Function

        Public Sub New()
            m_RangeAQuota = New RangeQuota(Overtime.OvertimeInventory.InventoryUtility.RangeA)
            m_RangeBQuota = New RangeQuota(Overtime.OvertimeInventory.InventoryUtility.RangeB)
            m_RangeCQuota = New RangeQuota

        End Sub

        Public Sub Initialize(ByVal row As DataRow)
            m_Row = row
            ' Uid and TargetDate read m_Row, so the row must be assigned on the line before.
            m_IfHoliday = humanly.HumanlyUtility.Isvacation(Uid, TargetDate)
            ' Resets only MoneyHours, so a row loaded earlier into the same object leaves nothing
            ' behind; the caps stay as built.
            m_RangeAQuota.Initialize()
            m_RangeBQuota.Initialize()
            m_RangeCQuota.Initialize()
            m_HolidayHours = 0 '初始化

            ' Integer.Parse throws if the setting is missing or not an integer.
            Dim HolidayNumber As Object = Integer.Parse(WELVALIA.CommonClass.Param.Current.Application("LaborLaw.HolidayNumber"))

            ' With MinHolAt = 1, a holiday is credited at least HolidayNumber hours. With
            ' HolidayNumber 8, 3 worked hours give 8 holiday hours and a remainder of -5, and 10
            ' worked hours give 10 with a remainder of 0.
            If WELVALIA.CommonClass.Param.Current.Application("LaborLaw.MinHolAt") = 1 Then
                If m_IfHoliday = True Then
                    If AddmtHours <= HolidayNumber Then
                        '加班小時小於國假法定時間則 all in 國假里
                        m_HolidayHours = HolidayNumber  '比照國假里的時數，規定為八小時小於國假法定時間則 all in 國假里
                    Else
                        m_HolidayHours = AddmtHours
                    End If
                End If
            Else
                ' Otherwise holiday hours are capped at HolidayNumber. With HolidayNumber 8, 10
                ' worked hours give 8, leaving 2 for tier A, and 3 worked hours give 3, leaving 0.
                If m_IfHoliday = True Then
                    If AddmtHours >= HolidayNumber Then
                        m_HolidayHours = HolidayNumber '比照國假里的時數，規定為八小時
                    Else
                        m_HolidayHours = AddmtHours
                    End If
                End If

            End If

            ' On a non-holiday day m_HolidayHours stays 0, so all hours flow into the tiers. A, B
            ' and C must run in this order because each one consumes the remainder the next one
            ' sees.
            m_RemainderHours = AddmtHours - m_HolidayHours


            '若 m_RemainderHours = 0，那代表國假已把所有分配額用完
            ProcessMoneyA()
            '若 m_RemainderHours = 0，那代表 A 已經把另外的分配額用完
            ProcessMoneyB()
            '若 m_RemainderHours = 0，那代表 B 已經把另外的分配額用完
            ProcessMoneyC()
        End Sub

        Public ReadOnly Property HolidayHours() As Double
            Get
                Return m_HolidayHours
            End Get
        End Property

        ''' <summary>
        ''' 若 m_RemainderHours = 0，那代表前三個級別已把所有分配額用完
        ''' </summary>
        ''' <returns></returns>
        Private Function RemainderNeedGoOut() As Boolean
            ' A negative remainder can only come from the MinHolAt minimum above; it is logged and
            ' treated like zero, so no tier gets hours.
            If m_RemainderHours = 0 Then
                Return True
            ElseIf m_RemainderHours < 0 Then
                WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("m_RemainderHours < 0 :" & m_RemainderHours)
                Return True
            Else
                Return False
            End If
        End Function

        Private Sub ProcessMoneyA()
            If RemainderNeedGoOut() = True Then
                Return
            End If
            ' SetMoneyHours takes m_RemainderHours ByRef and lowers it. With a cap of 2 and 5
            ' hours left, A gets 2 and 3 remain for B.
            m_RangeAQuota.SetMoneyHours(m_RemainderHours)
        End Sub

        Private Sub ProcessMoneyB()
            If RemainderNeedGoOut() = True Then
                Return
            End If
            m_RangeBQuota.SetMoneyHours(m_RemainderHours)
        End Sub

        Private Sub ProcessMoneyC()
            If RemainderNeedGoOut() = True Then
                Return
            End If
            ' C's cap of 999 absorbs the rest. The pricing and string members below read only A, B
            ' and HolidayHours.
            m_RangeCQuota.SetMoneyHours(m_RemainderHours)
        End Sub

        Public ReadOnly Property RangeAQuota() As RangeQuota
            Get
                Return m_RangeAQuota
            End Get
        End Property

        Public ReadOnly Property RangeBQuota() As RangeQuota
            Get
                Return m_RangeBQuota
            End Get
        End Property

        Public ReadOnly Property RangeCQuota() As RangeQuota
            Get
                Return m_RangeCQuota
            End Get
        End Property

        Public ReadOnly Property IfHoliday() As Boolean
            Get
                Return m_IfHoliday
            End Get
        End Property

        ''' <summary>
        ''' 傳回使用者 ID。
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Uid() As Int32
            Get
                ' Row values are converted implicitly from Object, so a DBNull in any of these
                ' columns throws on read.
                Return m_Row.Item("humnt_uid")
            End Get
        End Property

        Public ReadOnly Property Vaid() As Int32
            Get
                Return m_Row.Item("humnt_vaid")
            End Get
        End Property

        Public ReadOnly Property NoteId() As Int32
            Get
                Return m_Row.Item("humnt_id")
            End Get
        End Property

        Public ReadOnly Property TargetDate() As Date
            Get
                Return m_Row.Item("humnt_sd")
            End Get
        End Property

        Public ReadOnly Property OvrecordId() As Int32
            Get
                Return m_Row.Item("humor_id")
            End Get
        End Property

        ''' <summary>
        ''' 轉換為小時。
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property AddmtHours() As Double
            Get
                ' Stored value is in minutes: 150 gives 2.5 hours.
                Return m_Row.Item("humor_addmt") / 60
            End Get
        End Property


        Public ReadOnly Property DatetimeString() As String
            Get
                ' Both ends are formatted by DbAutoDatetime and joined as "in ~ out".
                Return Humanly.HumanlyUtility.DbAutoDatetime(m_Row.Item("humor_addin")) & " ~ " & Humanly.HumanlyUtility.DbAutoDatetime(m_Row.Item("humor_addout"))
            End Get
        End Property

        Public ReadOnly Property AddoutString() As String
            Get
                Return Humanly.HumanlyUtility.DbAutoDatetime(m_Row.Item("humor_addout"))
            End Get
        End Property

        Public ReadOnly Property AddinString() As String
            Get
                Return Humanly.HumanlyUtility.DbAutoDatetime(m_Row.Item("humor_addin"))
            End Get
        End Property

        ''' <summary>
        ''' Computes Salary × (RangeATimes × A hours + RangeBTimes × B hours + RangeCTimes ×
        ''' HolidayHours). The holiday share uses the C factor, and the result is rounded half away
        ''' from zero to a whole amount.
        ''' </summary>
        Public ReadOnly Property TotalMoney() As Int32
            Get
                '加上法定假 x 2.0
                Return CInt(Math.Round(Me.Salary * ((Overtime.OvertimeInventory.InventoryUtility.RangeATimes * Me.RangeAQuota.MoneyHours) + (Overtime.OvertimeInventory.InventoryUtility.RangeBTimes * Me.RangeBQuota.MoneyHours) + (Overtime.OvertimeInventory.InventoryUtility.RangeCTimes * Me.HolidayHours)), MidpointRounding.AwayFromZero))
            End Get
        End Property
        ''' <summary>
        ''' Same sum without the factors: Salary 200 with A 2 and B 1.5 gives 200 × 3.5 = 700.
        ''' </summary>
        Public ReadOnly Property TotalMoneyNoLaborLaw() As Int32
            Get
                Return CInt(Math.Round(Me.Salary * (Me.RangeAQuota.MoneyHours + Me.RangeBQuota.MoneyHours + Me.HolidayHours), MidpointRounding.AwayFromZero))
            End Get
        End Property
        ''' <summary>
        ''' Builds the text of the TotalMoney formula, such as "Salary×(factor×2+factor×1.5)". Zero
        ''' terms are omitted, and "+" is placed only after a term already written. With no hours at
        ''' all the result is "Salary×()".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sb As New System.Text.StringBuilder

            If Me.RangeAQuota.MoneyHours > 0 Then
                sb.Append(String.Format("{0}×{1}", Overtime.OvertimeInventory.InventoryUtility.RangeATimes, Me.RangeAQuota.MoneyHours))
            End If

            If Me.RangeBQuota.MoneyHours > 0 Then
                If Me.RangeAQuota.MoneyHours > 0 Then
                    sb.Append("+")
                End If
                sb.Append(String.Format("{0}×{1}", Overtime.OvertimeInventory.InventoryUtility.RangeBTimes, Me.RangeBQuota.MoneyHours))
            End If

            If Me.HolidayHours > 0 Then
                If Me.RangeAQuota.MoneyHours > 0 Or Me.RangeBQuota.MoneyHours > 0 Then
                    sb.Append("+")
                End If
                sb.Append(String.Format("{0}×{1}", Overtime.OvertimeInventory.InventoryUtility.RangeCTimes, Me.HolidayHours))
            End If

            Return Me.Salary & "×(" & sb.ToString & ")"
        End Function
        ''' <summary>
        ''' Mirrors ToString without the factors, matching TotalMoneyNoLaborLaw.
        ''' </summary>
        Public Function ToStringNoLaborLaw() As String
            Dim sb As New System.Text.StringBuilder

            If Me.RangeAQuota.MoneyHours > 0 Then
                sb.Append(String.Format("{0}", Me.RangeAQuota.MoneyHours))
            End If

            If Me.RangeBQuota.MoneyHours > 0 Then
                If Me.RangeAQuota.MoneyHours > 0 Then
                    sb.Append("+")
                End If
                sb.Append(String.Format("{0}", Me.RangeBQuota.MoneyHours))
            End If

            If Me.HolidayHours > 0 Then
                If Me.RangeAQuota.MoneyHours > 0 Or Me.RangeBQuota.MoneyHours > 0 Then
                    sb.Append("+")
                End If
                sb.Append(String.Format("{0}", Me.HolidayHours))
            End If

            Return Me.Salary & "×(" & sb.ToString & ")"
        End Function

        Public ReadOnly Property Salary() As Double
            Get
                ' Hourly rate is the monthly salary over 240, rounded to a whole number before any
                ' multiplication: 48000 gives 200, and 36100 gives 150.
                Return Math.Round(m_Row.Item("monthlySalary") / 240, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property MonthlySalary() As Double
            Get
                Return m_Row.Item("monthlySalary")
            End Get
        End Property

    End Class

    ''' <summary>
    ''' 里的配額
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RangeQuota
        ''' <summary>
        ''' Cap on the hours this tier can take; fixed at construction and never reduced.
        ''' </summary>
        Private m_Quota As Double
        Private m_MoneyHours As Double

        ''' <summary>
        ''' The 999 default is what lets the uncapped tier C absorb any remainder.
        ''' </summary>
        Public Sub New(Optional ByVal quota As Double = 999)
            m_Quota = quota
        End Sub

        ''' <summary>
        ''' Clears the taken hours only; RemainQuota keeps returning the original cap.
        ''' </summary>
        Public Sub Initialize()
            m_MoneyHours = 0
        End Sub

        Public ReadOnly Property RemainQuota() As Double
            Get
                Return m_Quota
            End Get
        End Property

        ''' <summary>
        ''' 已經轉成加班費的時數
        ''' </summary>
        ''' <returns>傳回可計算成加班費的時數.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property MoneyHours() As Double
            Get
                Return m_MoneyHours
            End Get
        End Property

        ''' <summary>
        ''' 設定剩餘的可轉加班費的時數
        ''' </summary>
        ''' <param name="remainder">從外部傳入剩餘的時數, 再從方法內把值扣除這裡可轉為加班費的時數量</param>
        ''' <remarks></remarks>
        Public Sub SetMoneyHours(ByRef remainder As Double)
            ' When the remainder reaches the cap, the tier takes the full cap and passes on the
            ' excess; an exact match leaves 0. Otherwise it takes the whole remainder and zeroes
            ' it. Each call replaces m_MoneyHours rather than adding to it.
            If remainder >= Me.RemainQuota Then
                remainder = remainder - Me.RemainQuota
                m_MoneyHours = Me.RemainQuota
            Else
                m_MoneyHours = remainder
                remainder = 0
            End If

        End Sub
    End Class
End Namespace
