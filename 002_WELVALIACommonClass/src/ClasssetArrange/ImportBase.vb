' Reads a monthly shift-arrangement CSV and turns it into two XML parameter documents for stored
' procedures. p_XmlParameter holds one entry per person and day, with the resolved shift id.
' WorkidXmlParameter holds one entry per person per record. Load supports two layouts: one row per
' person with day columns "1".."31", or a shift-per-column grid with one day per row. Subclasses
' supply IdentityColumn, CheckUser and Import, which send these documents, so Load must run before
' them. Shift values resolve to ids through a cached shift table, by code or by id depending on a
' setting, with 999999 for anything unknown.
Imports Microsoft.VisualBasic
Imports LumenWorks.Framework.IO.Csv

Namespace ClasssetArrange

    Public MustInherit Class ImportBase

        Public MustOverride Function Import() As Boolean
        Public MustOverride Function CheckUser() As DataTable

        ''' <summary>
        ''' Example: for February of a non-leap year, m_MonthDays is 28, so AppendRecord ignores day
        ''' columns 29 to 31.
        ''' </summary>
        Public Sub New(ByVal year As Integer, ByVal month As Integer)
            p_Year = year
            p_Month = month
            m_MonthDays = Date.DaysInMonth(year, month)
        End Sub

        ''' <summary>
        ''' Sends the per-day XML built by Load to a stored procedure on the humanly connection. An
        ''' empty document is sent if Load has not run.
        ''' </summary>
        Public Function CheckClassset() As DataTable
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandText = "[WELVALIA.CommonClass.ClasssetArrange.ImportBase_1]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__xml", p_XmlParameter.InnerXml)
            If Param.Current.IsDebug Then Utility.EZFn.Write(p_XmlParameter.InnerXml)
            Return gdb.GetDataTable("")
        End Function

        ''' <summary>
        ''' ImportClassset accumulates text of the form "id=v1,v2,...;" (one segment per layout-1
        ''' row) for the position lookup at the end of the class.
        ''' </summary>
        Private p_Csv As CsvReader
        Protected p_Year As Integer
        Protected p_Month As Integer
        Private m_MonthDays As Integer
        Private ImportClassset As String = ""

        Protected p_XmlParameter As Utility.XmlParameter = New Utility.XmlParameter("root")
        Protected WorkidXmlParameter As Utility.XmlParameter = New Utility.XmlParameter("root")
        Private m_Tmp As String

        Protected ReadOnly Property ClasssetColumn() As String
            Get
                Return "classset"
            End Get
        End Property

        Protected ReadOnly Property DateColumn() As String
            Get
                Return "dated"
            End Get
        End Property
        Protected MustOverride ReadOnly Property IdentityColumn() As String

        ''' <summary>
        ''' Reads the stream with the system default encoding. Any exception, including the one
        ''' raised when p_Csv is left unset by a readType other than 1 or 2, makes Load return
        ''' False. Entries already appended before the failure stay in both XML documents.
        ''' </summary>
        Public Function Load(ByVal file As System.IO.Stream, ByVal readType As Integer) As Boolean
            Try
                Select Case readType
                    Case 1
                        ' Layout 1: the first line is a header, so cells are read by column name
                        ' ("workid", "1" to "31").
                        p_Csv = New CsvReader(New System.IO.StreamReader(file, System.Text.Encoding.Default), _
                        True)
                    Case 2
                        ' Layout 2: no header handling, so the first line comes back as record 0
                        ' and is read by column index.
                        p_Csv = New CsvReader(New System.IO.StreamReader(file, System.Text.Encoding.Default), _
                        False)
                End Select
                ' Short rows yield empty strings for the missing fields instead of throwing.
                p_Csv.MissingFieldAction = MissingFieldAction.ReplaceByEmpty
                Utility.EZFn.DeBugWrite("readType=" & readType)
                Utility.EZFn.DeBugWrite(">>p_Csv.FieldCount=" & p_Csv.FieldCount)

                ' Sized FieldCount + 1 because VB array bounds are upper bounds. Only indices 2
                ' and up are filled.
                Dim headerForCampusSecurities(p_Csv.FieldCount) As String

                While p_Csv.ReadNextRecord()
                    Utility.EZFn.DeBugWrite("<br />CurrentRecordIndex=" & p_Csv.CurrentRecordIndex)
                    Select Case readType
                        Case 1
                            Utility.EZFn.DeBugWrite("AppendRecord")
                            Me.AppendRecord()
                        Case 2
                            Utility.EZFn.DeBugWrite("AppendRecord_CampusSecurities")
                            ' Record 0 carries the shift values for columns 2 onward; every later
                            ' record is a day row that uses them.
                            If p_Csv.CurrentRecordIndex = 0 Then
                                ' header must remember
                                For i As Integer = 2 To p_Csv.FieldCount - 1
                                    headerForCampusSecurities(i) = p_Csv(i)
                                    Utility.EZFn.DeBugWrite("header(" & i & ")=" & headerForCampusSecurities(i))
                                Next
                            Else
                                Me.AppendRecord_CampusSecurities(p_Csv.CurrentRecordIndex, headerForCampusSecurities)
                            End If
                    End Select
                End While

            Catch ex As Exception
                If WELVALIA.CommonClass.Param.Current.Application("FlowExec.IsDebug") = "1" Then
                    WELVALIA.CommonClass.Utility.EZFn.Write(ex.ToString)
                End If
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Builds an unpadded "year-month-day" string. For example, month 3 and day "7" give
        ''' "&lt;year&gt;-3-7".
        ''' </summary>
        Private Function GetDate(ByVal day As String) As String
            Return p_Year & "-" & p_Month & "-" & day
        End Function

        ''' <summary>
        ''' Handles one layout-1 row. It adds a WorkidXmlParameter entry with a one-based line
        ''' number, then adds one p_XmlParameter entry for each non-empty day cell up to the month's
        ''' length.
        ''' </summary>
        Private Sub AppendRecord()
            Me.WorkidXmlParameter.AddParam()
            Me.WorkidXmlParameter.AddParamValue(IdentityColumn, p_Csv.Item(IdentityColumn), Utility.XmlParameterElementMode.Attribute)
            Me.WorkidXmlParameter.AddParamValue("line", p_Csv.CurrentRecordIndex + 1, Utility.XmlParameterElementMode.Attribute)

            ImportClassset &= p_Csv(IdentityColumn) & "="
            For i As Integer = 1 To 31
                If i > m_MonthDays Then Exit For
                ' A day column absent from the file ends this row at that day. Later days get no
                ' entries, and the closing ";" at the end of the method is skipped for this row.
                Try
                    m_Tmp = p_Csv.Item(i.ToString)
                Catch ex As Exception
                    Exit Sub
                End Try
                ' Builds text such as "A01=D,,N;A02=N;" in file order: every day keeps its position,
                ' an empty cell as an empty code.
                If (i = 1) Then : ImportClassset &= p_Csv.Item(i.ToString) : Else : ImportClassset &= "," & p_Csv.Item(i.ToString) : End If
                ' An empty cell means no shift that day: no entry is made.
                If p_Csv.Item(i.ToString) = "" Then
                    Continue For
                End If

                ' In code mode, "D" becomes its humcs_id, or 999999 if no code matches. In id
                ' mode, the cell must be a numeric existing id; otherwise it also becomes 999999.
                Dim tmpClassset As Integer
                If Me.ClasssetIsByCode Then
                    tmpClassset = Me.ClassetCode2ID(p_Csv.Item(i.ToString))
                    If tmpClassset = -1 Then
                        tmpClassset = 999999
                    End If
                Else
                    If Me.ClasssetIDIsExist(p_Csv.Item(i.ToString)) Then : tmpClassset = p_Csv.Item(i.ToString) : Else : tmpClassset = 999999 : End If
                End If
                ' Each entry keeps the raw cell as OrginalClassset and the day number as position,
                ' so rejected rows can be reported with the text the user typed.
                p_XmlParameter.AddParam()
                p_XmlParameter.AddParamValue(IdentityColumn, p_Csv.Item(IdentityColumn), Utility.XmlParameterElementMode.Attribute)
                p_XmlParameter.AddParamValue(DateColumn, GetDate(i.ToString), Utility.XmlParameterElementMode.Attribute)
                p_XmlParameter.AddParamValue(ClasssetColumn, tmpClassset, Utility.XmlParameterElementMode.Attribute)
                p_XmlParameter.AddParamValue("line", p_Csv.CurrentRecordIndex + 1, Utility.XmlParameterElementMode.Attribute)
                p_XmlParameter.AddParamValue("position", i.ToString, Utility.XmlParameterElementMode.Attribute)
                p_XmlParameter.AddParamValue("OrginalClassset", p_Csv.Item(i.ToString), Utility.XmlParameterElementMode.Attribute)
            Next i
            ImportClassset &= ";"
            Utility.EZFn.DeBugWrite("ImportClassset=" & ImportClassset)
        End Sub

        ''' <summary>
        ''' Handles one layout-2 day row. Column 0 is the day of month, and each cell in column 2 or
        ''' later is a workid assigned the shift named in that column's header. For example, headers
        ''' "D,N" in columns 2 and 3 with row "5,,A01,A02" give A01 shift D and A02 shift N on day
        ''' 5. Column 1 is not read.
        ''' </summary>
        Private Sub AppendRecord_CampusSecurities(ByVal line As Integer, ByVal headers() As String)
            Dim fieldCount As Integer = p_Csv.FieldCount
            Utility.EZFn.DeBugWrite("fieldCount=" & fieldCount)
            Utility.EZFn.DeBugWrite("line=" & line)

            ' Rows 1 to fieldCount - 2 are used, indexed by i - 1. Slot 0 holds the workid, slot 1
            ' the header shift text, and slot 2 the resolved id; row 0 and slot 3 stay empty.
            Dim workidWithClasssets(fieldCount - 2, 3) As String
            Dim dated As String = p_Csv.Item(0)
            ' Unlike AppendRecord, empty cells are not skipped, so every column produces entries
            ' even when its workid is empty.
            For i As Integer = 2 To fieldCount - 1
                ' load data
                workidWithClasssets(i - 1, 0) = p_Csv.Item(i)
                workidWithClasssets(i - 1, 1) = headers(i)

                ' get tmpClassset from orginal classset
                Dim tmpClassset As Integer
                If Me.ClasssetIsByCode Then
                    tmpClassset = Me.ClassetCode2ID(headers(i))
                    If tmpClassset = -1 Then
                        tmpClassset = 999999
                    End If
                Else
                    If Me.ClasssetIDIsExist(headers(i)) Then : tmpClassset = headers(i) : Else : tmpClassset = 999999 : End If
                End If
                workidWithClasssets(i - 1, 2) = tmpClassset

                ' xmlize
                Utility.EZFn.DeBugWrite(String.Format("{0} = {1};", headers(i), p_Csv.Item(i)))
                Utility.EZFn.DeBugWrite(String.Format("workid={0},OrginalClassset={1};", workidWithClasssets(i - 1, 0), workidWithClasssets(i - 1, 1)))

                Me.WorkidXmlParameter.AddParam()
                Me.WorkidXmlParameter.AddParamValue(IdentityColumn, workidWithClasssets(i - 1, 0), Utility.XmlParameterElementMode.Attribute)
                ' This document gets line + 1 while p_XmlParameter below gets line, so the same
                ' record carries numbers one apart in the two documents.
                Me.WorkidXmlParameter.AddParamValue("line", line + 1, Utility.XmlParameterElementMode.Attribute)

                p_XmlParameter.AddParam()
                p_XmlParameter.AddParamValue(IdentityColumn, workidWithClasssets(i - 1, 0), Utility.XmlParameterElementMode.Attribute)
                p_XmlParameter.AddParamValue(DateColumn, GetDate(dated), Utility.XmlParameterElementMode.Attribute)
                p_XmlParameter.AddParamValue(ClasssetColumn, workidWithClasssets(i - 1, 2), Utility.XmlParameterElementMode.Attribute)
                p_XmlParameter.AddParamValue("line", line, Utility.XmlParameterElementMode.Attribute)
                p_XmlParameter.AddParamValue("position", i, Utility.XmlParameterElementMode.Attribute)
                p_XmlParameter.AddParamValue("OrginalClassset", workidWithClasssets(i - 1, 1), Utility.XmlParameterElementMode.Attribute)
            Next
        End Sub

#Region "根據通過班別ID匯入"

        ''' <summary>
        ''' 取得系參，是否根據班別代碼匯入
        ''' </summary>
        Public Shared ReadOnly Property SysArgClasssetIsByCode() As Boolean
            Get
                ' The setting is read on every access. A missing or blank value counts as "0",
                ' which means id mode.
                Dim mode As String = WELVALIA.CommonClass.Param.Current.Application("ClasssetArrange.ClasssetIsByCode")
                If IsNothing(mode) Then
                    mode = "0"
                Else
                    mode = mode.Trim
                    If mode = "" Then
                        mode = "0"
                    End If
                End If
                ' True only when the trimmed setting reads "1"; a missing one reads "0".
                Return IIf(mode = "1", True, False)
            End Get
        End Property

        Private PClasssetIsByCode As Boolean = False
        ''' <summary>
        ''' The getter reloads the setting on every read, so the value returned always follows the
        ''' application setting, whatever was last assigned through the setter.
        ''' </summary>
        Protected Property ClasssetIsByCode() As Boolean
            Get
                PClasssetIsByCode = SysArgClasssetIsByCode
                Return PClasssetIsByCode
            End Get
            Set(ByVal value As Boolean)
                PClasssetIsByCode = value
            End Set
        End Property

#Region "班別代碼相關"

        ''' <summary>
        ''' 通過班別代碼返回班別ID，失敗則返回-1
        ''' </summary>
        ''' <param name="code">班別代碼</param>
        ''' <returns>班別ID</returns>
        Protected Function ClassetCode2ID(ByVal code As String) As Integer
            ' humcs_id,humcs_code
            For Each ht As DataRow In GetClassset.Rows
                ' Compares the trimmed stored code with the untrimmed argument, and the first
                ' matching row wins.
                If ht!humcs_code.ToString.Trim = code Then
                    Return ht!humcs_id
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Returns Nothing when no row has the id. Callers in ImportModeDept treat that as a
        ''' missing code.
        ''' </summary>
        Protected Function ClassetId2Code(ByVal id As Integer) As String
            For Each ht As DataRow In GetClassset.Rows
                If ht!humcs_id = id Then
                    Return DirectCast(ht!humcs_code, String)
                End If
            Next
            Return Nothing
        End Function

        Private PClasset As DataTable = Nothing
        ''' <summary>
        ''' Non-numeric text returns False. Numeric text is rounded by CInt before the lookup, so
        ''' "2.6" is checked as id 3.
        ''' </summary>
        Protected Function ClasssetIDIsExist(ByVal id As String) As Boolean
            If IsNumeric(id) Then
                Return ClasssetIDIsExist(CInt(id))
            End If
            Return False
        End Function

        Protected Function ClasssetIDIsExist(ByVal id As Integer) As Boolean
            For Each ht As DataRow In GetClassset.Rows
                If ht!humcs_id = id Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Loaded once per instance on first use. Later changes to the shift table are not seen by
        ''' the same importer.
        ''' </summary>
        Protected ReadOnly Property GetClassset() As DataTable
            Get
                If PClasset Is Nothing Then
                    Dim sql As String = "select humcs_id,humcs_code from humanly..hum_classset"
                    Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance
                    gdb.NewCommand("humanly")
                    gdb.CommandText = sql
                    gdb.CommandType = CommandType.Text
                    PClasset = gdb.GetDataTable("")
                End If
                Return PClasset
            End Get
        End Property

#End Region

        ''' <summary>
        ''' 傳入工號，獲取此人的根據位置定位輸入的班別項
        ''' </summary>
        ''' <param name="workid">工號</param>
        ''' <param name="pos">定位</param>
        Default Public ReadOnly Property GetUplodadClasssetByPosition(ByVal workid As String, ByVal pos As Integer) As String
            Get
                'workid=1,classsets
                Dim list() As String = ImportClassset.Split(";")
                For Each line As String In list
                    If line.StartsWith(workid & "=") Then
                        'workid line foundit
                        Dim s As String = line.Remove(0, workid.Length + 1)
                        Dim splitedClasssets() As String = s.Split(",")
                        Return splitedClasssets(pos - 1).ToString
                    End If
                Next
                Return "not in upload file"
            End Get
        End Property

#End Region

    End Class
End Namespace
