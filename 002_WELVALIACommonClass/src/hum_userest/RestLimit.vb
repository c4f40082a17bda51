' Works out when a leave note expires, from per-postid month limits loaded for one vaid. The
' constructor loads the rule rows once and picks the fallback limit. The default property then
' resolves and caches the months for a postid. GetLimitDate starts from a limit date stored on the
' note, or from those months, and then applies any extension totals from the database.
Imports System.Data
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility

Namespace hum_userest
''' <summary>
''' 判斷該假單的時效
''' </summary>
Public Class RestLimit
    ''' <summary>
    ''' Caches postid to months, so each postid scans RuleDatatable only once.
    ''' </summary>
    Private LimitHash As New Hashtable
    Private RuleDatatable As DataTable
    ''' <summary>
    ''' Months used for postids without a rule of their own. It stays 0 when no rule row has postid
    ''' 0.
    ''' </summary>
    Private NoClassLimit As Integer = 0

    Public Sub New(ByVal vaid As Int32)
        Initialize(vaid)
    End Sub

    Private Sub Initialize(ByVal vaid)
        ' vaid 2 is looked up with the rules of vaid 1.
        If vaid = 2 Then
            vaid = 1  'change vaid 
        End If
        Dim dbInstance As Db.GenericDb = Db.GenericDb.GetDbInstance()
        dbInstance.NewCommand("humanly")
        dbInstance.CommandText = "[WELVALIA.CommonClass.hum_userest.RestLimit_1]"
        dbInstance.CommandType = CommandType.StoredProcedure
        dbInstance.ParametersAdd("@__vaid", vaid)

        RuleDatatable = dbInstance.GetDataTable("")
        ' With no rows, the fallback stays 0 and every postid later resolves to 0 months.
        If RuleDatatable.Rows.Count = 0 Then Return

        '處理到postid=0時做limit(因為一開始就是排序過的)
        For i As Int32 = RuleDatatable.Rows.Count - 1 To 0 Step -1
            If RuleDatatable.Rows(i).Item("humru_postid") = 0 Then
                NoClassLimit = CInt(RuleDatatable.Rows(i).Item("humru_limit"))
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' 跟據postid職稱取得 limit的月數
    ''' </summary>
    Default Public ReadOnly Property Items(ByVal postid As Int32) As Int32
        Get
            ' The first lookup for a postid computes its months through GetDataLimit and stores
            ' them; later lookups read the cache.
            If LimitHash.ContainsKey(postid) = False Then
                LimitHash.Add(postid, GetDataLimit(postid))
            End If
            If LimitHash.ContainsKey(postid) = False Then
                Return 0
            End If
            Return LimitHash(postid)
        End Get
    End Property

    ''' <summary>
    ''' 跟據日期 postid 人資noteid 取得limit的日期
    ''' </summary>
    ''' <remarks>若隱藏欄位有資料則使用的 若無則使用人資表方式計算</remarks>
    Public Function GetLimitDate(ByVal sdate As Date, ByVal postid As Int32, ByVal humntId As Integer) As Date
        Dim rest As New HumNote(humntId)
        ' A non-empty limit date saved on the note overrides every calculation below.
        If rest.LimitDate <> String.Empty Then
            Return CType(rest.LimitDate, Date)
        End If

        ' Month addition clamps to the end of the month, e.g. 31 August plus 6 months gives 28 or
        ' 29 February.
        Dim result As DateTime = sdate.AddMonths(Items(postid))

        '處理request 補休資料檢查
        Dim ExtendTable As DataTable = GetRestExtendSum(humntId)
        If ExtendTable.Rows.Count > 0 Then
            ' Only the first row is read. A null dueDate means the sums are added: years, then
            ' months, then days. A set dueDate replaces the computed date outright.
            If TimeCalculate.IsDateTimeNull(ExtendTable.Rows(0)("dueDate")) = True Then
                result = result.AddYears(ExtendTable.Rows(0)("yearSum"))
                result = result.AddMonths(ExtendTable.Rows(0)("monthSum"))
                result = result.AddDays(ExtendTable.Rows(0)("daySum"))
            Else
                result = CType(ExtendTable.Rows(0)("dueDate"), DateTime)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the extension row for the note, with the dueDate, yearSum, monthSum and daySum
    ''' columns that GetLimitDate reads.
    ''' </summary>
    Private Function GetRestExtendSum(ByVal humntId As Integer) As DataTable
        Dim dbInstance As Db.GenericDb = Db.GenericDb.GetDbInstance()
        dbInstance.NewCommand("humanly")
        dbInstance.CommandText = "[WELVALIA.CommonClass.hum_userest.RestLimit_2]"
        dbInstance.CommandType = CommandType.StoredProcedure
        dbInstance.ParametersAdd("@__humnt_id", humntId)

        Return dbInstance.GetDataTable("")
    End Function

    ''' <summary>
    ''' 跟據postid取得請假的月數資料
    ''' </summary>
    Private Function GetDataLimit(ByVal postid As Int32) As Int32
        ' The first row with a matching postid wins; otherwise the postid-0 fallback is returned.
        For Each row As DataRow In RuleDatatable.Rows
            If row("humru_postid") = postid Then
                Return CType(row("humru_limit"), Int32)
            End If
        Next
        Return NoClassLimit
    End Function

End Class
End Namespace
