' Wraps one verify record, looked up by id on the "humanly" connection. Getters read the loaded
' row and otherwise fall back to the id or an empty string, and setters only write backing fields.
Imports WELVALIA.CommonClass.Db

Namespace dayoff
Public Class HumVerifyClass

    Private RowValue As DataRow
    Private VerifyValue As Integer
    Private CodeValue As String
    Private NameValue As String

    Public Sub New()
    End Sub
    ''' <summary>
    ''' The id is stored before Initialize so the lookup sends it through Verify, which returns
    ''' VerifyValue until a row exists.
    ''' </summary>
    Public Sub New(ByVal verify As Integer)
        Me.VerifyValue = verify
        Initialize()
    End Sub

    Private Sub Initialize()
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("humanly")
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.HumVerifyClass_1]"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.ParametersAdd("@__verify", Me.Verify)

        Dim dt As DataTable = cmd.GetDataTable("")
        ' With no match, RowVal stays Nothing: Verify keeps returning the requested id, and Code
        ' and Name return empty strings.
        If dt.Rows.Count > 0 Then RowVal = dt.Rows(0)
    End Sub

    Public Property RowVal() As DataRow
        Get
            Return RowValue
        End Get
        Set(ByVal value As DataRow)
            RowValue = value
        End Set
    End Property

    Public Property Verify() As Integer
        Get
            If RowValue IsNot Nothing Then Return RowValue("humvf_id") Else Return VerifyValue
        End Get
        Set(ByVal value As Integer)
            VerifyValue = value
        End Set
    End Property
    Public Property Code() As String
        Get
            If RowValue IsNot Nothing Then Return RowValue("humvf_code") Else Return ""
        End Get
        Set(ByVal value As String)
            CodeValue = value
        End Set
    End Property
    Public Property Name() As String
        Get
            If RowValue IsNot Nothing Then Return RowValue("humvf_name") Else Return ""
        End Get
        Set(ByVal value As String)
            NameValue = value
        End Set
    End Property
End Class
End Namespace
