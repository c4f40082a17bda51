' Builds and runs parameterized SELECT, UPDATE, DELETE and INSERT statements against one table
' named at construction. The constructor reads the table's columns with a query that returns no
' rows, and every operation ignores names that are not among those columns. Each operation resets
' QueryString and QueryParams, appends terms whose values become @__p0, @__p1 and so on, then
' copies the parameters onto a command opened with a connection string from appSettings. DoUpdate
' depends on SetUpdateField having been called first.
Imports System.Text
Imports System.Data

Imports System.Collections.Generic

Namespace Utility
Public Class DataTableUtility

    Private DataBaseName As String
    Private TableName As String
    Private TableColumnCollection As DataColumnCollection
    Private QueryString As StringBuilder
    Private QueryParams As New Hashtable()
    Private UpdateField As Hashtable
    Private SingleDBType As Db.DbType = 0
    ''' <summary>
    ''' Defaults to the appSettings entry "mssql", and the three-argument constructor replaces it
    ''' with the entry named by svn. The schema read in the constructor uses the default
    ''' GetDbInstance, not this string.
    ''' </summary>
    Private SingleDbString As String = System.Configuration.ConfigurationManager.AppSettings("mssql")

    Public Sub New(ByVal dbn As String, ByVal tbn As String)
        DataBaseName = dbn
        TableName = tbn
        Dim db As Global.WELVALIA.CommonClass.Db.GenericDb = Global.WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
        db.NewCommand(DataBaseName)
        db.CommandText = "SELECT * FROM " & TableName & " WHERE 1=0"
        db.CommandType = CommandType.Text
        TableColumnCollection = db.GetDataTable("").Columns
    End Sub

    Public Sub New(ByVal dbn As String, ByVal tbn As String, ByVal svn As String)
        Me.New(dbn, tbn)
        SingleDbString = System.Configuration.ConfigurationManager.AppSettings(svn)
    End Sub

    Public Function DoSelect(ByVal hs As Hashtable, ByVal ParamArray filterColumn As String()) As DataTable
        QueryString = New StringBuilder("SELECT * FROM " & TableName & " WHERE 1=1 ")
        QueryParams = New Hashtable()
        For Each strs As String In filterColumn
            If TableColumnCollection.Contains(strs) Then
                QueryString.Append("AND")
                AddTerm(strs, hs(strs).ToString())
            End If
        Next

        Dim db As Global.WELVALIA.CommonClass.Db.GenericDb = Global.WELVALIA.CommonClass.Db.GenericDb.GetDbInstance(SingleDBType, SingleDbString)
        db.NewCommand(DataBaseName)
        db.CommandText = QueryString.ToString()
        db.CommandType = CommandType.Text
        AddQueryParams(db)
        Return db.GetDataTable("")
    End Function

    Public Sub DoUpdate(ByVal hs As Hashtable, ByVal ParamArray filterColumn As String())
        ' UpdateField is Nothing until SetUpdateField runs, so calling DoUpdate first throws. An
        ' empty field set returns without touching QueryString.
        If UpdateField.Count <= 0 Then
            Return
        End If

        QueryString = New StringBuilder("UPDATE " & TableName & " SET ")
        QueryParams = New Hashtable()
        For Each s As String In UpdateField.Keys
            QueryString.Append(s & " = " & GetTermValue(s, UpdateField(s).ToString()) & " ,")
        Next
        ' Drops the trailing comma. Parameter numbering continues into the WHERE part, so SET name
        ' with filter id gives "UPDATE t SET name = @__p0 WHERE 1=1 AND id = @__p1 ".
        QueryString.Remove(QueryString.Length - 1, 1)
        QueryString.Append("WHERE 1=1 ")
        ' If no filter column matches, the statement affects every row of the table, and the same
        ' holds for DoDelete.
        For Each strs As String In filterColumn
            If TableColumnCollection.Contains(strs) Then
                QueryString.Append("AND")
                AddTerm(strs, hs(strs).ToString())
            End If
        Next

        Dim db As Global.WELVALIA.CommonClass.Db.GenericDb = Global.WELVALIA.CommonClass.Db.GenericDb.GetDbInstance(SingleDBType, SingleDbString)
        db.NewCommand(DataBaseName)
        db.CommandText = QueryString.ToString()
        db.CommandType = CommandType.Text
        AddQueryParams(db)
        db.ExecuteNonQuery_Exception()
    End Sub

    ''' <summary>
    ''' Stores values as strings and replaces any earlier field set. The set stays in place for
    ''' later DoUpdate calls.
    ''' </summary>
    Public Sub SetUpdateField(ByVal hs As Hashtable, ByVal ParamArray filterColumn As String())
        UpdateField = New Hashtable()
        For Each strs As String In filterColumn
            If TableColumnCollection.Contains(strs) Then
                UpdateField.Add(strs, hs(strs).ToString())
            End If
        Next
    End Sub

    Public Sub DoDelete(ByVal hs As Hashtable, ByVal ParamArray filterColumn As String())
        QueryString = New StringBuilder("DELETE FROM " & TableName & " WHERE 1=1 ")
        QueryParams = New Hashtable()
        For Each strs As String In filterColumn
            If TableColumnCollection.Contains(strs) Then
                QueryString.Append("AND")
                AddTerm(strs, hs(strs).ToString())
            End If
        Next

        Dim db As Global.WELVALIA.CommonClass.Db.GenericDb = Global.WELVALIA.CommonClass.Db.GenericDb.GetDbInstance(SingleDBType, SingleDbString)
        db.NewCommand(DataBaseName)
        db.CommandText = QueryString.ToString()
        db.CommandType = CommandType.Text
        AddQueryParams(db)
        db.ExecuteNonQuery_Exception()
    End Sub

    Public Sub DoInsert(ByVal hs As Hashtable)
        If hs.Count < 1 Then
            Return
        End If
        QueryParams = New Hashtable()
        Dim colName As String = ""
        Dim colValue As String = ""
        For Each tmpCol As String In hs.Keys
            If TableColumnCollection.Contains(tmpCol) Then
                colName &= tmpCol & ", "
                colValue &= GetTermValue(tmpCol, hs(tmpCol).ToString()) & ", "
            End If
        Next

        QueryString = New StringBuilder("INSERT INTO " & TableName & " ")
        QueryString.Append("(" & colName.Substring(0, colName.Length - 2) & ")")
        QueryString.Append(" VALUES ")
        QueryString.Append("(" & colValue.Substring(0, colValue.Length - 2) & ")")

        Dim db As Global.WELVALIA.CommonClass.Db.GenericDb = Global.WELVALIA.CommonClass.Db.GenericDb.GetDbInstance(SingleDBType, SingleDbString)
        db.NewCommand(DataBaseName)
        db.CommandText = QueryString.ToString()
        db.CommandType = CommandType.Text
        AddQueryParams(db)
        db.ExecuteNonQuery_Exception()
    End Sub

#Region "private use"

    Private Sub AddTerm(ByVal columnName As String, ByVal columnValue As String)
        ' Int32, Decimal and String columns are listed; other types produce the same parameterized term.
        Select Case TableColumnCollection(columnName).DataType.ToString()
            Case System.Type.GetType("System.Int32").ToString(), System.Type.GetType("System.Decimal").ToString()
                QueryString.Append(" " & columnName & " = " & AddQueryParam(columnValue) & " ")
            Case System.Type.GetType("System.String").ToString()
                QueryString.Append(" " & columnName & " = " & AddQueryParam(columnValue) & " ")
            Case Else
                QueryString.Append(" " & columnName & " = " & AddQueryParam(columnValue) & " ")
        End Select
    End Sub

    ''' <summary>
    ''' Only registers the value and returns its placeholder, and every branch does the same.
    ''' </summary>
    Private Function GetTermValue(ByVal columnName As String, ByVal columnValue As String) As String
        Select Case TableColumnCollection(columnName).DataType.ToString()
            ' Double and Single are also listed here, unlike in AddTerm.
            Case System.Type.GetType("System.Int32").ToString(), System.Type.GetType("System.Decimal").ToString(), System.Type.GetType("System.Double").ToString(), System.Type.GetType("System.Single").ToString()
                Return AddQueryParam(columnValue)
            Case System.Type.GetType("System.String").ToString()
                Return AddQueryParam(columnValue)
            Case Else : Return AddQueryParam(columnValue)
        End Select
    End Function

    ''' <summary>
    ''' Names come from the current count, so they are unique only because each operation starts
    ''' with an empty QueryParams. Values are passed as strings.
    ''' </summary>
    Private Function AddQueryParam(ByVal columnValue As String) As String
        Dim paramName As String = "@__p" & QueryParams.Count.ToString()
        QueryParams.Add(paramName, columnValue)
        Return paramName
    End Function

    Private Sub AddQueryParams(ByVal db As Global.WELVALIA.CommonClass.Db.GenericDb)
        For Each paramName As String In QueryParams.Keys
            db.ParametersAdd(paramName, QueryParams(paramName))
        Next
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns the text of the last statement built. Before any operation QueryString is Nothing,
    ''' so this throws.
    ''' </summary>
    Public ReadOnly Property GetQueryString() As String
        Get
            Return QueryString.ToString()
        End Get
    End Property

#End Region

End Class
End Namespace
