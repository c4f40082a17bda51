' Wraps one vacation-type row, looked up by id on the "humanly" connection, and exposes its
' columns as properties. When a row is loaded, getters read it; otherwise they fall back to a
' backing field or a fixed default. Setters only write backing fields, so they have no visible
' effect once a row is present.
Imports WELVALIA.CommonClass.Db

Namespace dayoff
Public Class HumVacationClass

    Private RowValue As DataRow
    Private VaidValue As Integer
    Private NameValue As String
    Private SpecialValue As String
    Private StillValue As String
    Private NeedAgentValue As Integer
    Private IsdayoffValue As String
    Private FontColorValue As String

    Public Sub New()
    End Sub
    ''' <summary>
    ''' The id is stored first because Initialize sends Me.Vaid, which returns VaidValue while no
    ''' row is loaded.
    ''' </summary>
    Public Sub New(ByVal vaid As Integer)
        Me.VaidValue = vaid
        Initialize()
    End Sub

    Private Sub Initialize()
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("humanly")
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.HumVacationClass_1]"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.ParametersAdd("@__vaid", Me.Vaid)

        Dim dt As DataTable = cmd.GetDataTable("")
        ' With no matching row, RowVal stays Nothing. Name and Special then return empty strings,
        ' while Vaid, NeedAgent, Isdayoff and FontColor return the requested id.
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

    ''' <summary>
    ''' NeedAgent, Isdayoff and FontColor fall back to VaidValue, while their setters write
    ''' their own fields, so setting them does not change what Vaid returns.
    ''' </summary>
    Public Property NeedAgent() As Integer
        Get
            If RowValue IsNot Nothing Then Return RowValue("humva_needAgent") Else Return VaidValue
        End Get
        Set(ByVal value As Integer)
            NeedAgentValue = value
        End Set
    End Property
    ''' <summary>
    ''' Setting Vaid does not reload anything. It changes only what Vaid, and the other getters that
    ''' fall back to VaidValue, return while no row is loaded.
    ''' </summary>
    Public Property Vaid() As Integer
        Get
            If RowValue IsNot Nothing Then Return RowValue("humva_id") Else Return VaidValue
        End Get
        Set(ByVal value As Integer)
            VaidValue = value
        End Set
    End Property
    Public Property Isdayoff() As String
        Get
            If RowValue IsNot Nothing Then Return RowValue("humva_isdayoff") Else Return VaidValue
        End Get
        Set(ByVal value As String)
            IsdayoffValue = value
        End Set
    End Property
    Public Property Name() As String
        Get
            If RowValue IsNot Nothing Then Return RowValue("humva_name") Else Return ""
        End Get
        Set(ByVal value As String)
            NameValue = value
        End Set
    End Property
    Public Property Special() As String
        Get
            If RowValue IsNot Nothing Then Return RowValue("humva_special") Else Return ""
        End Get
        Set(ByVal value As String)
            SpecialValue = value
        End Set
    End Property
    Public Property FontColor() As String
        Get
            If RowValue IsNot Nothing Then Return RowValue("humva_fontColor") Else Return VaidValue
        End Get
        Set(ByVal value As String)
            FontColorValue = value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to StillValue, which the setter writes.
    ''' </summary>
    Public Property Still() As String
        Get
            If RowValue IsNot Nothing Then Return RowValue("humva_still") Else Return StillValue
        End Get
        Set(ByVal value As String)
            StillValue = value
        End Set
    End Property
End Class
End Namespace
