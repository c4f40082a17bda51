' Reads a CSV of staff numbers and email addresses from a fixed path and writes each address to
' the database through a stored procedure. update drives the flow: Load fills m_Array once with
' one UpdateEmailByCsvItem per record, GetTable copies those items into a two-column DataTable,
' and each table row is then sent as workid and email parameters. Each item takes its two values
' from the CSV by the Chinese header names.
Imports System.Runtime.Serialization.Formatters.Binary
Imports LumenWorks.Framework.IO.Csv
Imports System.Data.SqlClient

Imports WELVALIA.CommonClass.Db

Imports WELVALIA.CommonClass.Cron.DailyCron

Namespace Cron.DailyCron
Public Class UpdateEmailByCsv
    ''' <summary>
    ''' Filled by Load and read by the indexer and GetTable; it stays Nothing until Load runs, so
    ''' GetTable needs Load to have been called first.
    ''' </summary>
    Private m_Array As ArrayList
    Public Sub update()
        Load()
        Dim _GenericDb As WELVALIA.CommonClass.Db.GenericDb = GenericDb.GetDbInstance
        Dim _datatable As DataTable = GetTable()
        ' The count logged here is the number of CSV rows read, and it is written before any
        ' update runs; per-row outcomes are logged inside the loop.
        CronUtility.Log("UpdateEmailByCsv", "成功更新 " & _datatable.Rows.Count.ToString & " 筆電子郵件")
        For i As Integer = 0 To _datatable.Rows.Count - 1
            ' The command is rebuilt for every row, with CommandText, type and both parameters set
            ' again before each execution.
            _GenericDb = GenericDb.GetDbInstance
            _GenericDb.NewCommand("WELVALIA")
            _GenericDb.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.UpdateEmailByCsv_1]"
            _GenericDb.CommandType = CommandType.StoredProcedure
            _GenericDb.ParametersAdd("@__workid", _datatable.Rows(i)("workid").ToString())
            _GenericDb.ParametersAdd("@__email", _datatable.Rows(i)("email").ToString())
            Dim _Affected As Integer = _GenericDb.ExecuteNonQuery
            ' Only rows the procedure reports as affecting at least one record are logged; a
            ' workid that matches nothing passes without a log entry.
            If _Affected > 0 Then
                CronUtility.Log("UpdateEmailByCsv", "workid=" & _datatable.Rows(i)("workid").ToString() & ",成功更新email=" & _datatable.Rows(i)("email").ToString & ",共" & _Affected.ToString & "筆")
            End If
        Next
    End Sub
    Public Sub Load()
        ' Encoding.Default is the system ANSI code page, so the file must use that encoding for
        ' the Chinese headers to match; the second CsvReader argument treats the first line as
        ' headers.
        Using _StreamReader As New System.IO.StreamReader("C:\inetpub\wwwroot\WELVALIA\Resource\email.csv", System.Text.Encoding.Default)
        Using _CsvReader As New LumenWorks.Framework.IO.Csv.CsvReader(_StreamReader, True)
        ' Short records get empty strings for their missing fields instead of raising an error.
        _CsvReader.MissingFieldAction = MissingFieldAction.ReplaceByEmpty

        ' Later calls still open the file but keep the list from the first load.
        If (m_Array Is Nothing) Then
            m_Array = New ArrayList
            While _CsvReader.ReadNextRecord()
                m_Array.Add(New UpdateEmailByCsvItem(_CsvReader))
            End While
        End If
        End Using
        End Using
    End Sub
    Default Public ReadOnly Property items(ByVal index As Integer) As UpdateEmailByCsvItem
        Get
            Return m_Array(index)
        End Get
    End Property
    ''' <summary>
    ''' Copies GetWorkid and GetEmail of every loaded item, in file order, into the columns workid
    ''' and email.
    ''' </summary>
    Public Function GetTable() As DataTable
        Dim _DataTable As New DataTable
        _DataTable.Columns.Add("workid")
        _DataTable.Columns.Add("email")
        For i As Integer = 0 To m_Array.Count - 1
            Dim _Node As DataRow = _DataTable.NewRow()
            _Node.BeginEdit()
            _Node("workid") = Items(i).GetWorkid
            _Node("email") = Items(i).GetEmail
            _Node.EndEdit()
            _DataTable.Rows.Add(_Node)
        Next
        Return _DataTable
    End Function
End Class
<Serializable()> _
Public Class UpdateEmailByCsvItem
    Private workid As String
    Private email As String
    Private titlestr_1 As String = "員工編號"
    Private titlestr_2 As String = "電子郵件"
    ''' <summary>
    ''' Reads both values from the reader's current record, so it must be built while ReadNextRecord
    ''' is positioned on that record.
    ''' </summary>
    Public Sub New(ByVal doc As CsvReader)
        init(doc)
    End Sub
    ''' <summary>
    ''' Each field is read separately. A missing header column throws, the exception is logged, and
    ''' that field stays Nothing while the other can still be set.
    ''' </summary>
    Public Sub init(ByVal doc As CsvReader)
        Try
            Me.workid = doc.Item(titlestr_1).Trim
        Catch e As Exception
            CronUtility.Log("UpdateEmailByCsvItem", e.ToString)
        End Try
        Try
            Me.email = doc.Item(titlestr_2).Trim
        Catch e As Exception
            CronUtility.Log("UpdateEmailByCsvItem", e.ToString)
        End Try
    End Sub
    Public ReadOnly Property GetWorkid As String
        Get
            Return workid
        End Get
    End Property
    Public ReadOnly Property GetEmail As String
        Get
            Return email
        End Get
    End Property
End Class
End Namespace
