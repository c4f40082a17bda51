' Imports a department roster through a stored procedure, then re-syncs card logs for the users
' and dates it touches. The roster rows are XML held by the base class. Import sends the whole XML
' in one call and stores the returned table. Rows whose err_code is above zero count as errors,
' and rows at zero count as alerts. It then asks a second procedure for the uid and date pairs in
' the file and passes each pair to Cardlog2Humwr. Both counts are cached with -1 meaning not yet
' computed, so ImportIniitial must run whenever PImportResult changes. Phenix can instead split
' the rows into chunks, retry failed chunks and merge the results.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility

Namespace ClasssetArrange
''' <summary>
''' 人力課表   ADD ON 03：排班、換班、加班才寫入work
''' </summary>
''' <remarks></remarks>
Public Class ImportModeDeptZALVIRIO
    Inherits ImportModeDept

    ''' <summary>
    ''' Set only by SetUid, which also passes the same value to the base class.
    ''' </summary>
    Private Uid As Integer = -1
    ''' <summary>
    ''' A value of -1 means the alert count has not yet been computed for the current PImportResult;
    ''' CountImportAlert fills it on first read.
    ''' </summary>
    Private PImportAlertAmonunt As Integer = -1
    Private PImportErrorAmonunt As Integer = -1
    ''' <summary>
    ''' Holds the table returned by the import procedure; it is Nothing when the call threw, and
    ''' Import treats that as a failure.
    ''' </summary>
    Private PImportResult As DataTable

    Public Shared Function GetInstance(ByVal year As Integer, ByVal month As Integer) As ImportBase
        Return New ImportModeDeptZALVIRIO(year, month)
    End Function
    Public Sub New(ByVal year As Integer, ByVal month As Integer)
        MyBase.New(year, month)
    End Sub
    Public Overloads Sub SetUid(ByVal uid As Integer)
        Me.Uid = uid
        MyBase.SetUid(uid)
    End Sub
    ''' <summary>
    ''' Sends the whole roster XML in one procedure call, passing the given admin. It returns True
    ''' when the procedure answers and no result row has err_code &gt; 0.
    ''' </summary>
    Public Overloads Function Import(ByVal admin As Integer) As Boolean
        Dim IsImportingCrash As Boolean = True

        PImportResult = ImportModeDeptZALVIRIO_3(p_XmlParameter.InnerXml, CardNumFrom, admin)
        Me.ImportIniitial()
        ' The cached counts are cleared first, so errors are counted from the result just stored.
        IsImportingCrash = PImportResult Is Nothing OrElse Me.HaveImportError
        ' Runs even when the import failed, and its True/False result is ignored, so a failed
        ' card-log sync does not change what Import returns.
        Updatewrecord()
        ' Clears the cached counts again, so the next CountImportError or CountImportAlert read
        ' recounts from PImportResult.
        Me.ImportIniitial()
        Return Not IsImportingCrash
    End Function
    Public Overrides Function Import() As Boolean
        Dim IsImportingCrash As Boolean = True

        ' Passing -1 here is the same as the optional default of ImportModeDeptZALVIRIO_3.
        PImportResult = ImportModeDeptZALVIRIO_3(p_XmlParameter.InnerXml, CardNumFrom, -1)
        Me.ImportIniitial()
        IsImportingCrash = PImportResult Is Nothing OrElse Me.HaveImportError
        Updatewrecord()
        Me.ImportIniitial()
        Return Not IsImportingCrash
    End Function
    ''' <summary>
    ''' MSSQL一次只能寫最多1000筆資料，太多的話會癱瘓，所以必須一次寫2000筆資料
    ''' 一次大約執行15秒，103人算一次的話，變成35次分開執行
    ''' </summary>
    ''' <param name="xml"></param>
    ''' <param name="start"></param>
    ''' <param name="length"></param>
    ''' <returns></returns>
    ''' <remarks>必須要TimeOut = 1200，怕有萬一機率出現錯誤，有重試機制</remarks>
    Private Function Phenix(ByVal xml As XmlParameter, ByVal start As Integer, ByVal length As Integer) As DataTable
        Dim reNum As Integer
        Dim whole As Integer = 0
        Dim remain As Integer = 0
        Dim ret, tmp As DataTable

        ' The chunk size is five rows per day of the month. For example, 31 days gives 155 rows
        ' per call, so a 400-row file becomes two full chunks of 155 plus a remainder of 90.
        reNum = DateTime.DaysInMonth(p_Year, p_Month) * 5 '一次執行SP吃2000筆  ~=  幾個人 * 31天 = 幾個ROW數目；或是103*31行數 = 3193行 ~= 2000行
        ' One retry budget is shared by all full chunks and is not reset per chunk. Each failed
        ' call uses one unit, and the fifth failure across all chunks throws, so at most four
        ' retries happen in total.
        Dim tryNum As Integer = 5
        whole = xml.Count \ reNum
        remain = xml.Count Mod reNum

        ret = Nothing
        tmp = Nothing
        For i As Integer = 1 To whole
            Dim x As XmlParameter = GetXmlParameter(xml, (i - 1) * reNum, reNum)
            tmp = ImportModeDeptZALVIRIO_3(x.InnerXml, Me.CardNumFrom)

            ' ImportModeDeptZALVIRIO_3 returns Nothing only when the call threw, so Nothing is the
            ' signal to retry.
            While tmp Is Nothing  '當有例外發生時
                tryNum -= 1
                If tryNum <= 0 Then
                    Throw New Exception("超過重連SQL Server最大上限次數：" & tryNum)
                End If
                tmp = ImportModeDeptZALVIRIO_3(x.InnerXml, Me.CardNumFrom)
            End While
            If tmp IsNot Nothing Then
                If ret Is Nothing Then
                    ret = tmp
                Else
                    ' Merge appends this chunk's rows into the first result table, so ret gathers
                    ' the rows of every chunk.
                    ret.Merge(tmp)
                End If
            End If
        Next
        ' The remainder chunk is sent even when remain is 0, as an empty root. It is not retried:
        ' a Nothing result is simply left out of the merge.
        Dim y As XmlParameter = GetXmlParameter(xml, whole * reNum, remain)
        tmp = ImportModeDeptZALVIRIO_3(y.InnerXml, Me.CardNumFrom)
        If tmp IsNot Nothing Then
            If ret Is Nothing Then
                ret = tmp
            Else
                ret.Merge(tmp)
            End If
        End If
        Return ret
    End Function
    Private Function CombineTable(ByVal des As DataTable, ByVal src As DataTable) As DataTable
        des.Merge(src)
        Return des
    End Function
    ''' <summary>
    ''' Builds a new root holding copies of rows start to start+length-1, keeping only the identity,
    ''' date, classset, line and position attributes; a length of 0 gives an empty root.
    ''' </summary>
    Private Function GetXmlParameter(ByVal x As XmlParameter, ByVal start As Integer, ByVal length As Integer) As XmlParameter
        Dim ret = New XmlParameter("root")

        For i As Integer = start To start + length - 1
            ret.AddParam()
            ret.AddParamValue(Me.IdentityColumn, x(i, IdentityColumn, XmlParameterElementMode.Attribute), XmlParameterElementMode.Attribute)
            ret.AddParamValue(Me.DateColumn, x(i, DateColumn, XmlParameterElementMode.Attribute), XmlParameterElementMode.Attribute)
            ret.AddParamValue(Me.ClasssetColumn, x(i, ClasssetColumn, XmlParameterElementMode.Attribute), XmlParameterElementMode.Attribute)
            ret.AddParamValue("line", x(i, "line", XmlParameterElementMode.Attribute), XmlParameterElementMode.Attribute)
            ret.AddParamValue("position", x(i, "position", XmlParameterElementMode.Attribute), XmlParameterElementMode.Attribute)
        Next

        Return ret
    End Function
#Region " import "
    ''' <summary>
    ''' Sends the XML as ntext with a 1200-second timeout. Any exception is swallowed and returned
    ''' as Nothing, which both Import and Phenix test for.
    ''' </summary>
    Private Function ImportModeDeptZALVIRIO_3(ByVal xml As String, ByVal cnf As String, Optional ByVal admin As Integer = -1) As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()

        db.NewCommand("humanly")
        db.TimeOut = 1200
        db.CommandText = "[WELVALIA.CommonClass.ClasssetArrange.ImportModeDeptZALVIRIO_3]"
        db.CommandType = CommandType.StoredProcedure

        db.ParametersAddNtext("@__xml", xml)
        db.ParametersAdd("@__cardNumFrom", cnf)
        db.ParametersAdd("@__admin", admin)

        Try
            Return db.GetDataTable("")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Private Sub ImportIniitial()
        PImportErrorAmonunt = -1
        PImportAlertAmonunt = -1
    End Sub
    Public Function HaveImportAlert() As Boolean
        Return Me.CountImportAlert > 0
    End Function
    Public ReadOnly Property CountImportAlert() As Integer
        Get
            If PImportAlertAmonunt = -1 Then
                Dim counter As Integer = 0
                If PImportResult IsNot Nothing Then
                    For Each row As DataRow In PImportResult.Rows
                        ' Rows with a non-numeric err_code are skipped, and negative codes match
                        ' neither test, so such rows count as neither alerts nor errors.
                        If IsNumeric(row("err_code")) Then
                            If CInt(row("err_code")) = 0 Then
                                counter += 1
                            End If
                        End If
                    Next
                End If
                PImportAlertAmonunt = counter
            End If
            Return PImportAlertAmonunt
        End Get
    End Property
    Public Function HaveImportError() As Boolean
        Return Me.CountImportError > 0
    End Function
    Public ReadOnly Property CountImportError() As Integer
        Get
            ' The count is computed once and reused until ImportIniitial sets it back to -1.
            If PImportErrorAmonunt = -1 Then
                Dim counter As Integer = 0
                If PImportResult IsNot Nothing Then
                    For Each row As DataRow In PImportResult.Rows
                        If IsNumeric(row("err_code")) Then
                            If CInt(row("err_code")) > 0 Then
                                counter += 1
                            End If
                        End If
                    Next
                End If
                PImportErrorAmonunt = counter
            End If
            Return PImportErrorAmonunt
        End Get
    End Property

    Public ReadOnly Property GetImportResult() As DataTable
        Get
            Return PImportResult
        End Get
    End Property
    Public Function GetImportXml() As String
        Return p_XmlParameter.InnerXml
    End Function
    ''' <summary>
    ''' Asks a procedure for the uid and dated pairs covered by the given XML, and returns Nothing
    ''' if the call throws.
    ''' </summary>
    Private Function GetUidDatePairByFile(ByVal xml As XmlParameter) As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()

        db.NewCommand("humanly")
        db.TimeOut = 1200
        db.CommandText = "[WELVALIA.CommonClass.ClasssetArrange.ImportModeDeptZALVIRIO_8]"
        db.CommandType = CommandType.StoredProcedure

        db.ParametersAddNtext("@__xml", xml.InnerXml)

        Try
            Return db.GetDataTable("")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Private Function Updatewrecord() As Boolean
        Dim dt As DataTable = GetUidDatePairByFile(p_XmlParameter)
        If dt Is Nothing Then Return False
        Try
            If dt IsNot Nothing Then
                ' The first failing row stops the loop and returns False, but rows already passed
                ' to Cardlog2Humwr stay processed. A Nothing table returns False.
                For Each row As DataRow In dt.Rows
                    Dim uid As Integer = -1
                    Dim errdate As Date = Nothing
                    ' Both values are converted through their string form; a value that does not
                    ' convert throws, and the catch below returns False.
                    uid = CInt(row("uid").ToString)
                    errdate = CDate(row("dated").ToString)
                    WELVALIA.CommonClass.CardLog.CardLogUtility.Cardlog2Humwr(uid, errdate)
                Next
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
#End Region
End Class
End Namespace
