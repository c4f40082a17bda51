Imports WELVALIA.CommonClass.Db

Namespace Utility.WELVALIA
  ''' <summary>
  ''' 通用代碼
  ''' </summary>
  ''' <remarks></remarks>
  Public Class CodeList
    ''' <summary>
    ''' Passed to the stored procedure to select which code group is loaded.
    ''' </summary>
    Private ItemValue As String
    Private CodeListDatatableValue As DataTable
    ''' <summary>
    ''' Lazy cache: every accessor calls Initialize while this list is empty, so an item with no
    ''' rows is queried again on each access.
    ''' </summary>
    Private CodeListItemValue As List(Of CodeListStruct)
    Public Sub New(ByVal item As String)
      Me.ItemValue = item
      CodeListItemValue = New List(Of CodeListStruct)
    End Sub
    ''' <summary>
    ''' Runs the stored procedure with the item as its parameter, keeps the returned table for
    ''' CodeListDataTable and copies each row's item, code and value columns into the list.
    ''' </summary>
    Private Sub Initialize()

      Dim gdb As GenericDb = GenericDb.GetDbInstance()
      gdb.NewCommand("WELVALIA")
      gdb.CommandType = CommandType.StoredProcedure
      gdb.CommandText = "[WELVALIA.CommonClass.Utility.WELVALIA.CodeList_1]"
      gdb.ParametersAdd("@__eipcl_item", ItemValue)
      CodeListDatatableValue = gdb.GetDataTable("")

      For Each dr As DataRow In CodeListDatatableValue.Rows
        Dim codeListStruct As New CodeListStruct()
        codeListStruct.Item = dr("eipcl_item")
        codeListStruct.Code = dr("eipcl_code")
        codeListStruct.Value = dr("eipcl_value")
        Me.CodeListItemValue.Add(codeListStruct)
      Next
    End Sub
    ''' <summary>
    ''' 完整List
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property CodeListList() As List(Of CodeListStruct)
      Get
        If CodeListItemValue.Count = 0 Then
          Initialize()
        End If
        Return CodeListItemValue
      End Get
    End Property
    ''' <summary>
    ''' 取得著所定代碼的項目內容
    ''' </summary>
    ''' <value>代碼</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default ReadOnly Property CodeListItem(ByVal code As String) As String
      Get
        If CodeListItemValue.Count = 0 Then
          Initialize()
        End If
        ' Linear search returning the value of the first entry whose code matches, or String.Empty
        ' when none does.
        For Each s As CodeListStruct In CodeListItemValue
          If s.Code = code Then
            Return s.Value
          End If
        Next
        Return String.Empty
      End Get
    End Property
    ''' <summary>
    ''' DataTable
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property CodeListDataTable() As DataTable
      Get
        If CodeListItemValue.Count = 0 Then
          Initialize()
        End If
        Return CodeListDatatableValue
      End Get
    End Property
  End Class
  ''' <summary>
  ''' Holds one row; its fields start as empty strings.
  ''' </summary>
  Public Class CodeListStruct
    Public Item As String = ""
    Public Code As String = ""
    Public Value As String = ""
  End Class
End Namespace
