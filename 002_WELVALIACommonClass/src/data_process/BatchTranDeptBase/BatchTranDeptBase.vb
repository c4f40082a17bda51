' Loads department assignment records from an uploaded CSV stream and checks them against the
' database. Load turns each record into a BatchTranDept.DeptNode in m_Array. Main then runs
' GetParam, Processidno, ProcessDeptid and ProcessPass in that order, and each step skips records
' that are already closed. GetParam gathers distinct idno and Deptid values. The two lookups close
' records whose value the database does not return, and ProcessPass closes whatever is still open.
' Load must succeed before Main, since Count and Items read m_Array.
Imports System.Runtime.Serialization.Formatters.Binary
Imports LumenWorks.Framework.IO.Csv
Imports System.Data.SqlClient

Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility

Namespace data_process.BatchTranDeptBase
<Serializable()> _
Public Class BatchTranDeptBase
    ''' <summary>
    ''' Protected so subclasses can use it; it stays Nothing until a Load succeeds.
    ''' </summary>
    Protected m_Array As ArrayList
    Private m_idnoArray As ArrayList
    Private m_DeptidArray As ArrayList
    ''' <summary>
    ''' Returns False after writing the exception; m_Array is left as it was before the call.
    ''' Loads only once per instance.
    ''' </summary>
    Public Overridable Function Load(ByVal file As IO.Stream) As Boolean
        Try
            ' Encoding.Default is the system ANSI code page, and the True argument reads the first
            ' line as headers.
            Dim _CsvReader As New CsvReader(New System.IO.StreamReader(file, System.Text.Encoding.Default), True)
            _CsvReader.MissingFieldAction = MissingFieldAction.ReplaceByEmpty

            If (m_Array Is Nothing) Then
                ' Records are collected in a local list and assigned to m_Array only after the
                ' whole stream has been read.
                Dim list As New ArrayList

                While _CsvReader.ReadNextRecord()
                    list.Add(New BatchTranDept.DeptNode(_CsvReader))
                End While
                m_Array = list
            End If
        Catch ex As Exception
            EZFn.Write(ex.ToString())
            Return False
        End Try
        Return True
    End Function

    Default Public Overridable ReadOnly Property Items(ByVal index As Integer) As BatchTranDept.DeptNode
        Get
            Return m_Array(index)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return m_Array.Count
        End Get
    End Property


    ''' <summary>
    ''' The order matters: GetParam must fill both lists before the lookups, and each later step
    ''' sees the records that earlier steps closed.
    ''' </summary>
    Public Sub Main()
        GetParam()
        Processidno()
        ProcessDeptid()
        ProcessPass()
    End Sub
    Private Sub GetParam()
        m_idnoArray = New ArrayList
        m_DeptidArray = New ArrayList
        ' Closed records are skipped, and Contains keeps each idno and Deptid only once. Example:
        ' three open records with Deptid D1, D1, D2 give m_DeptidArray = D1, D2.
        For i As Integer = 0 To Count - 1
            If Items(i).IsClosed Then Continue For
            If Not m_idnoArray.Contains(Items(i).idno) Then
                m_idnoArray.Add(Items(i).idno)
            End If
            If Not m_DeptidArray.Contains(Items(i).Deptid) Then
                m_DeptidArray.Add(Items(i).Deptid)
            End If
        Next

    End Sub

    Private Sub Processidno()
        Dim _ArrayList As ArrayList = GetidnoArrayList()
        For i As Integer = 0 To Count - 1
            If Items(i).IsClosed Then Continue For
            ' ArrayList.Contains compares with Equals, so a match needs the workid value from the
            ' database to equal idno in both type and value.
            If Not _ArrayList.Contains(Items(i).idno) Then
                Items(i).IsClosed = True
            End If
        Next
    End Sub

    Private Function GetidnoArrayList() As ArrayList
        Dim _GenericDb As GenericDb = GenericDb.GetDbInstance()
        _GenericDb.NewCommand("WELVALIA")
        '請勿用tran版的sp
        _GenericDb.CommandText = "[WELVALIA.CommonClass.data_process.TranHumNote.TranHumNoteBase_3]"
        _GenericDb.CommandType = CommandType.StoredProcedure
        ' The distinct idno values are sent as one XML string of value entries, and only the
        ' workid column of the result is kept.
        _GenericDb.ParametersAddNtext("@__idnoStr", XmlParameter.FromArrayList(m_idnoArray, "value").InnerXml)
        Dim _DataTable As DataTable = _GenericDb.GetDataTable("")
        Dim _ArrayList As New ArrayList
        For Each row As DataRow In _DataTable.Rows
            _ArrayList.Add(row("workid"))
        Next
        Return _ArrayList
    End Function

    Private Sub ProcessDeptid()
        Dim _ArrayList As ArrayList = GetDeptArrayList()
        For i As Integer = 0 To Count - 1
            If Items(i).IsClosed Then Continue For
            If Not _ArrayList.Contains(Items(i).Deptid) Then
                Items(i).IsClosed = True
            End If
        Next
    End Sub

    Private Function GetDeptArrayList() As ArrayList
        Dim _GenericDb As GenericDb = GenericDb.GetDbInstance()
        ' This lookup uses the humanly connection, while the idno lookup uses WELVALIA.
        _GenericDb.NewCommand("humanly")
        '請勿用tran版的sp
        _GenericDb.CommandText = "[WELVALIA.CommonClass.data_process.TranHumNote.TranHumNoteBase_2]"
        _GenericDb.CommandType = CommandType.StoredProcedure
        _GenericDb.ParametersAddNtext("@__DeptidStr", XmlParameter.FromArrayList(m_DeptidArray, "value").InnerXml)
        Dim _DataTable As DataTable = _GenericDb.GetDataTable("")
        Dim _ArrayList As New ArrayList
        For Each row As DataRow In _DataTable.Rows
            ' vaid is converted to a string before it is stored, so Contains matches only when
            ' Deptid is an equal string.
            _ArrayList.Add(row("vaid").ToString)
        Next
        Return _ArrayList
    End Function

    ''' <summary>
    ''' Runs last: every record that passed both lookups is closed here, so after Main every record
    ''' has had IsClosed set to True.
    ''' </summary>
    Private Sub ProcessPass()
        For i As Integer = 0 To Count - 1
            If Items(i).IsClosed Then Continue For
            Items(i).IsClosed = True
        Next
    End Sub


    Private Sub InsertNodes()


        'xmlParameter
        Dim _XmlParameter As New XmlParameter("root")
        For i As Integer = 0 To Count - 1
            _XmlParameter.AddParam()
            _XmlParameter.AddParamValue("workid", Items(i).idno, XmlParameterElementMode.Attribute)
            _XmlParameter.AddParamValue("vaid", Items(i).Deptid, XmlParameterElementMode.Attribute)
        Next
        Dim _GenericDb As GenericDb = GenericDb.GetDbInstance()
        _GenericDb.NewCommand("WELVALIA")
        _GenericDb.CommandText = "[WELVALIA.CommonClass.data_process.TranHumNote.TranHumNoteBase_1]"
        _GenericDb.CommandType = CommandType.StoredProcedure
        _GenericDb.ParametersAddNtext("@__xml", _XmlParameter.InnerXml)
        _GenericDb.ExecuteNonQuery()
    End Sub

End Class
End Namespace
