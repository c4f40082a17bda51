' Collects the shared rules for overtime: unit sizes read from application settings, minute
' arithmetic, stored-procedure lookups on overtime, leave and rest records, overtime-pay scaling
' and validation of dining time. Every member is Shared and keeps no state between calls, and the
' postcode set is rebuilt from its setting on each read. AddatUnit and RoundToAddatUnit both load
' the user's post through dayoff.ClassUserData and test it against
' SpecialAddatUnitPostcodeHashTable. A user in a listed post therefore gets a different unit and,
' past SpecialAddatUnitRoundMax, unrounded minutes. CheckDiningtimeSpend returns bit flags that
' GetErrMsg turns back into text.
#Region " Imports "
Imports WELVALIA.CommonClass.humanly


#End Region

#Region " OvertimeUtility "
Namespace Overtime
    Public Class OvertimeUtility

#Region " 與config設定有關 "

        ''' <summary>
        ''' 取得 加班的申請/登入 單位時數 可用於加班的申請 或 登入(加班時數補登)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property AddatUnit(ByVal uid As Integer, ByVal vaid As Integer) As Integer
            Get
                ' The unit comes from one of three settings, checked in order: the vaid 3 setting,
                ' then OverAppl.SpecialAddatUnit when the user's post is listed, else
                ' OverAppl.AddatUnit. Each is read with Integer.Parse, so an empty or non-numeric
                ' setting throws.
                If vaid = 3 Then
                    '出差有設定
                    Return Integer.Parse(Param.Current.Application("OndutyAppl.AddatUnit"))
                End If

                ' Loaded only when vaid is not 3, to read the post id that chooses between the
                ' special and the normal unit.
                Dim cud As New dayoff.ClassUserData(uid)

                ' Postid is compared in its string form, matching the keys split from the
                ' pipe-separated setting; e.g. the setting "12|35" with post 35 selects
                ' OverAppl.SpecialAddatUnit.
                If SpecialAddatUnitPostcodeHashTable.Contains(cud.Postid.ToString) Then
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("SpecialAddatUnitPostcode包含 cud.Postid:" & cud.Postid)
                    Return Integer.Parse(Param.Current.Application("OverAppl.SpecialAddatUnit"))
                Else
                    WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("SpecialAddatUnitPostcode不包含 cud.Postid:" & cud.Postid)
                End If

                Return Integer.Parse(Param.Current.Application("OverAppl.AddatUnit"))
            End Get
        End Property


        ''' <summary>
        ''' Rebuilt from the setting on every read, so a changed setting takes effect at once, but
        ''' each Contains check splits the string again; keys and values are the same postcode
        ''' strings.
        ''' </summary>
        Public Shared ReadOnly Property SpecialAddatUnitPostcodeHashTable() As Hashtable
            Get
                Dim ht As New Hashtable

                Dim tmp As String


                For Each tmp In SpecialAddatUnitPostcodeArray()
                    ' A postcode listed twice, or two empty pieces as in "A||B|", is kept once.
                    ht(tmp) = tmp
                Next

                Return ht
            End Get
        End Property


        ''' <summary>
        ''' Splits on '|' with no trimming, so " 12" and "12" count as different codes.
        ''' </summary>
        Public Shared Function SpecialAddatUnitPostcodeArray() As String()
            Return SpecialAddatUnitPostcode.Split("|"c)
        End Function

        Public Shared ReadOnly Property SpecialAddatUnitPostcode() As String
            Get
                If Param.Current.Application("OverAppl.SpecialAddatUnitPostcode") IsNot String.Empty Then
                    Return Param.Current.Application("OverAppl.SpecialAddatUnitPostcode")
                End If

                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' The setting text converts implicitly to Integer; RoundToAddatUnit compares minutes
        ''' against this value, with 9999 as the fallback.
        ''' </summary>
        Public Shared ReadOnly Property SpecialAddatUnitRoundMax() As Integer
            Get
                If Param.Current.Application("OverAppl.SpecialAddatUnitRoundMax") IsNot String.Empty Then
                    Return Param.Current.Application("OverAppl.SpecialAddatUnitRoundMax")
                End If

                Return 9999
            End Get
        End Property


        ''' <summary>
        ''' 餐費1人1單位
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property DinnerUnit() As Double
            Get
                ' Parsed with Double.Parse on each read; CheckDiningtimeSpend uses it as the
                ' divisor of its Mod test and GetErrMsg shows it in the message.
                Return Double.Parse(Param.Current.Application("OverAppl.DinnerUnit"))
            End Get
        End Property

#End Region

#Region " 與分鐘數的取得/換算 相關 "


        ''' <summary>
        ''' 實際時間減 加班以後已休息時數(或加班超過折抵時數以後所加班的時數)
        ''' </summary>
        ''' <param name="addin"></param>
        ''' <param name="addout"></param>
        ''' <param name="addat"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetOddMins(ByVal addin As Date, ByVal addout As Date, ByVal addat As Integer) As Integer
            Dim oddMins As Integer

            ' Elapsed minutes minus addat; e.g. 18:00 to 20:30 with addat 120 gives 150 - 120 =
            ' 30. CInt rounds a fractional span (seconds present) to the nearest integer, halves
            ' to even, and the result is negative when addat exceeds the span.
            oddMins = CInt(addout.Subtract(addin).TotalMinutes - addat) '餘數分鐘數

            Return oddMins
        End Function

        ''' <summary>
        ''' 將分鐘數 轉換為 加班單位時數(無條件捨去)
        ''' </summary>
        ''' <param name="minutes"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function RoundToAddatUnit(ByVal minutes As Integer, ByVal uid As Integer, ByVal vaid As Integer) As Integer
            ' First rounds with the user's AddatUnit through RoundPolicy.RoundToFloor, and for
            ' vaid 3 that result is final. Otherwise a user whose post is listed and whose minutes
            ' exceed SpecialAddatUnitRoundMax gets the raw minutes back; e.g. with a maximum of
            ' 60, 75 minutes returns 75 instead of the rounded value.
            Dim RoundResult As Integer

            '一般計算
            RoundResult = CInt(humanly.RoundPolicy.RoundToFloor(minutes, AddatUnit(uid, vaid)))
            '對土木處理
            If vaid = 3 Then Return RoundResult

            ' This is a second ClassUserData load and set rebuild, separate from the ones inside
            ' AddatUnit; both read the same post id.
            Dim cud As New dayoff.ClassUserData(uid)

            ' The test is strict, so minutes equal to the maximum keep the rounded value.
            If SpecialAddatUnitPostcodeHashTable.Contains(cud.Postid.ToString) AndAlso minutes > SpecialAddatUnitRoundMax Then
                RoundResult = CInt(minutes)
            End If

            '實作加班時數補足1小時
            Return RoundResult
        End Function
#End Region

#Region " 與加班有關 "

        ''' <summary>
        ''' 抓取 此人 加班 需要使用的 規則表id
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetOvertimesetId(ByVal uid As Integer) As Integer
            ' Reads from the WELVALIA connection, unlike the dated overload and every other lookup
            ' here, which use humanly.
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance

            gdb.NewCommand("WELVALIA")

            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.Overtime.OvertimeUtility_8]"

            gdb.ParametersAdd("@__uid", uid)

            Return CInt(Db.GenericDb.CastType(gdb.ExecuteScalar(), Db.CastType.Integer))
        End Function


        ''' <summary>
        ''' 依加班歸屬者 及 申請日 抓取 當時所參用的規則表 id
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="applDate"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetOvertimesetId(ByVal uid As Integer, ByVal applDate As Date) As Integer
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()

            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.Overtime.OvertimeUtility_9]"

            gdb.ParametersAdd("@__uid", uid)
            gdb.ParametersAdd("@__date", applDate)

            Return CInt(Db.GenericDb.CastType(gdb.ExecuteScalar(), Db.CastType.Integer))
        End Function

        ''' <summary>
        ''' 抓取uid在輸入時間內加班的內容
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="from_datetime"></param>
        ''' <param name="to_datetime"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function OverlapOvertime(ByVal uid As Integer, ByVal from_datetime As Date, ByVal to_datetime As Date) As DataTable
            ' OverlapOvertime, OverlapOvertimeRange and OverlapOvertimeRangeProject take the same
            ' uid and datetime window and differ only in the procedure they run (_1, _10, _11).
            ' The rows and columns come entirely from those procedures.
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
            Dim dtTmp As DataTable

            gdb.NewCommand("humanly")

            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.Overtime.OvertimeUtility_1]"

            gdb.ParametersAdd("@__uid", uid)
            gdb.ParametersAdd("@__sdatetime", from_datetime)
            gdb.ParametersAdd("@__edatetime", to_datetime)

            ' GetDataTable is called with an empty table name, and the table is returned as is,
            ' with no filtering here.
            dtTmp = gdb.GetDataTable("")

            Return dtTmp
        End Function

        Public Shared Function OverlapOvertimeRange(ByVal uid As Integer, ByVal from_datetime As Date, ByVal to_datetime As Date) As DataTable
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
            Dim dtTmp As DataTable

            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.Overtime.OvertimeUtility_10]"

            gdb.ParametersAdd("@__uid", uid)
            gdb.ParametersAdd("@__sdatetime", from_datetime)
            gdb.ParametersAdd("@__edatetime", to_datetime)

            dtTmp = gdb.GetDataTable("")
            Return dtTmp
        End Function

        ''' <summary>
        ''' 加班時數平反,列出所有申請
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <param name="from_datetime"></param>
        ''' <param name="to_datetime"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function OverlapOvertimeRangeProject(ByVal uid As Integer, ByVal from_datetime As Date, ByVal to_datetime As Date) As DataTable
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
            Dim dtTmp As DataTable

            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.Overtime.OvertimeUtility_11]"

            gdb.ParametersAdd("@__uid", uid)
            gdb.ParametersAdd("@__sdatetime", from_datetime)
            gdb.ParametersAdd("@__edatetime", to_datetime)

            dtTmp = gdb.GetDataTable("")
            Return dtTmp
        End Function

        ''' <summary>
        ''' Sums minutes over GetOvertimeDt's rows. A row whose humnt_verify is "0" counts
        ''' humnt_total. Any other row counts humor_addat when its humnt_sd is on or after
        ''' ptr_today, else humnt_total. An empty table returns 0. Columns are read late-bound, so
        ''' the values convert implicitly to Integer and Date.
        ''' </summary>
        Public Shared Function GetUsedMins(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As Date, ByVal edate As Date, ByVal ptr_today As Date) As Integer
            Dim dt As DataTable = GetOvertimeDt(uid, vaid, sdate, edate)
            Dim totalmins As Integer = 0

            For i As Integer = 0 To dt.Rows.Count - 1
                If dt.Rows(i).Item("humnt_verify") = "0" Then
                    totalmins += dt.Rows(i).Item("humnt_total")
                Else
                    If ptr_today <= CDate(dt.Rows(i).Item("humnt_sd")) Then
                        totalmins += dt.Rows(i).Item("humor_addat")
                    Else
                        totalmins += dt.Rows(i).Item("humnt_total")
                    End If
                End If
            Next

            Return totalmins
        End Function
        ''' <summary>
        ''' Runs OvertimeUtility_2 with uid, vaid and the date bounds; GetUsedMins needs the result
        ''' to carry humnt_verify, humnt_total, humnt_sd and humor_addat.
        ''' </summary>
        Public Shared Function GetOvertimeDt(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
            Dim dt As DataTable

            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.Overtime.OvertimeUtility_2]"

            gdb.ParametersAdd("@__uid", uid)
            gdb.ParametersAdd("@__vaid", vaid)
            gdb.ParametersAdd("@__sdate", sdate)
            gdb.ParametersAdd("@__edate", edate)

            dt = gdb.GetDataTable("")
            Return dt
        End Function

        ''' <summary>
        ''' Returns True only when the procedure's scalar equals 1. The mode argument is passed to
        ''' OvertimeUtility_3 unchanged, and its values are defined there.
        ''' </summary>
        Public Shared Function IsOvertimeUsed(ByVal humnt_id As Integer, ByVal mode As String) As Boolean
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance

            gdb.NewCommand("humanly")
            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.Overtime.OvertimeUtility_3]"

            gdb.ParametersAdd("@__humnt_id", humnt_id)
            gdb.ParametersAdd("@__mode", mode)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("set @__humnt_id=" & humnt_id)
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("set @__mode=" & mode)

            If gdb.ExecuteScalar = 1 Then
                Return True
            Else
                Return False
            End If

        End Function


        ''' <summary>
        ''' Uses the same equals-1 test as IsOvertimeUsed, keyed by did through OvertimeUtility_5.
        ''' </summary>
        Public Shared Function IsOvertimeUsed_did(ByVal did As Integer) As Boolean
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance

            gdb.NewCommand("humanly")

            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.Overtime.OvertimeUtility_5]"

            gdb.ParametersAdd("@__did", did)

            If gdb.ExecuteScalar = 1 Then
                Return True
            Else
                Return False
            End If
        End Function

#End Region

#Region " 與休假有關 "

        Public Shared Function IsRestUsed(ByVal humnd_id As Integer, ByVal tableName As String) As Boolean
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance

            gdb.NewCommand("humanly") 'set database

            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.Overtime.OvertimeUtility_4]"

            gdb.ParametersAdd("@__humnt_id", humnd_id)
            gdb.ParametersAdd("@__tableName", tableName)


            If gdb.ExecuteScalar = 1 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' The did-keyed variant, run through OvertimeUtility_6 with the same equals-1 result test.
        ''' </summary>
        Public Shared Function IsRestUsed_did(ByVal did As Integer) As Boolean
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance

            gdb.NewCommand("humanly") 'set database

            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.Overtime.OvertimeUtility_6]"

            gdb.ParametersAdd("@__did", did)


            If gdb.ExecuteScalar = 1 Then
                Return True
            Else
                Return False
            End If


        End Function

#End Region

#Region " 與補休相關 "

        ''' <summary>
        ''' 查詢已補休的時數
        ''' </summary>
        ''' <param name="noteid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetOvertimeRested(ByVal noteid As Integer) As Integer
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
            Dim total As Integer

            gdb.NewCommand("humanly")

            gdb.CommandType = CommandType.StoredProcedure
            gdb.CommandText = "[WELVALIA.CommonClass.Overtime.OvertimeUtility_7]"

            ' noteid is sent under the @__from parameter name; the scalar then passes through
            ' GenericDb.CastType into an Integer total.
            gdb.ParametersAdd("@__from", noteid)

            total = CInt(Db.GenericDb.CastType(gdb.ExecuteScalar, Db.CastType.Integer))

            Return total
        End Function

#End Region

#Region " 與餐費有關 "

        ''' <summary>
        ''' 計算 加班費
        ''' </summary>
        ''' <param name="h"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetOvertimeHour(ByVal h As Double) As Double
            ' Multiplies h by Expense.OvertimeRatio. When Expense.OvertimeFloor is "1" the product
            ' is truncated toward zero; e.g. h 2.5 with ratio 1.5 gives 3.75, returned as 3 with
            ' the flag and as 3.75 without it.
            Dim OvertimeRatio As Double
            Dim Fix As Double
            OvertimeRatio = Double.Parse(Param.Current.Application("Expense.OvertimeRatio"))

            If Param.Current.Application("Expense.OvertimeFloor") = "1" Then
                Fix = Microsoft.VisualBasic.Fix(h * OvertimeRatio)
                Return Fix
            End If

            Return h * OvertimeRatio
        End Function

#End Region

        ''' <summary>
        ''' 請輸入餐廳為何必須為1小時的倍數，未能1小時倍數可用10分單位以視覺上方便填寫 
        ''' </summary>
        ''' <param name="ins"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function CheckDiningtimeSpend(ByVal ins As String) As DiningTimeSpendErrorCodes
            ' Returns at most one flag, because the checks exclude each other. Non-numeric text
            ' gives NotNumeric. A negative number gives NotBigThanZero and skips the unit check. A
            ' number that is not a multiple of DinnerUnit gives NotMatchUnitHour; e.g. with
            ' DinnerUnit 0.5, "1.25" leaves 0.25 after Mod and is flagged, while "1.5" and "0"
            ' pass.
            Dim d As Double = 0.0
            Dim code As DiningTimeSpendErrorCodes = DiningTimeSpendErrorCodes.ItIsFine
            Dim error_msg As String = ""

            If IsNumeric(ins) Then
                d = CDbl(ins)

                If d < 0 Then
                    code = code Or DiningTimeSpendErrorCodes.NotBigThanZero
                ElseIf (d Mod DinnerUnit <> 0) Then
                    code = code Or DiningTimeSpendErrorCodes.NotMatchUnitHour
                End If
            Else
                code = code Or DiningTimeSpendErrorCodes.NotNumeric
            End If

            Return code
        End Function

        ''' <summary>
        ''' The values are distinct bits (1, 2, 4), so codes combine with Or and are tested with And
        ''' in GetErrMsg; 0 means no error.
        ''' </summary>
        Public Enum DiningTimeSpendErrorCodes
            ItIsFine = 0
            NotBigThanZero = 1
            NotMatchUnitHour = 1 << 1
            NotNumeric = 1 << 2
        End Enum

        ''' <summary>
        ''' Appends one message for each set bit, in the fixed order of the checks, each with a
        ''' leading space; ItIsFine returns an empty string.
        ''' </summary>
        Public Shared Function GetErrMsg(ByVal code As OvertimeUtility.DiningTimeSpendErrorCodes) As String
            Dim msg As String = ""

            If (code And DiningTimeSpendErrorCodes.NotBigThanZero) = DiningTimeSpendErrorCodes.NotBigThanZero Then
                msg &= " 輸入值必須為正數或0"
            End If

            If (code And DiningTimeSpendErrorCodes.NotMatchUnitHour) = DiningTimeSpendErrorCodes.NotMatchUnitHour Then
                msg &= " 輸入值不合基本單位時數(基本單位時數：" & DinnerUnit & ")"
            End If

            If (code And DiningTimeSpendErrorCodes.NotNumeric) = DiningTimeSpendErrorCodes.NotNumeric Then
                msg &= " 輸入不是數字"
            End If

            Return msg
        End Function
    End Class

End Namespace

#End Region
