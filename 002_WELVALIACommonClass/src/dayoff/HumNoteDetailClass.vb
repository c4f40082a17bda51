' Wraps one note detail row and exposes its columns as typed properties. The row is either
' supplied by the caller or loaded in the constructor by one of two stored-procedure lookups: by
' detail id, or by note id plus day. When no row is found, each column property returns a default
' such as 0, an empty string or MinValue. The related vacation-type and verify objects are built
' lazily from Vaid and Verify and then cached, while the agent text and the role-agent table are
' recomputed on each read.
Imports WELVALIA.CommonClass.Db

Namespace dayoff
Public Class HumNoteDetailClass

    ''' <summary>
    ''' Once this row is set, every column property reads from it and ignores the backing fields.
    ''' </summary>
    Private RowValue As DataRow
    Private IdValue As Integer
    Private NoteIdValue As Integer
    Private NoteDetailDate As DateTime

    Private HumVacationClassValue As HumVacationClass
    Private HumVerifyClassValue As HumVerifyClass

    Public Sub New()
    End Sub

    Public Sub New(ByVal row As DataRow)
        Me.RowVal = row
    End Sub
    ''' <summary>
    ''' Loads by detail id. If nothing matches, RowVal stays Nothing, but Id still returns the
    ''' requested id.
    ''' </summary>
    Public Sub New(ByVal id As Integer)
        Me.IdValue = id
        Initialize()
    End Sub
    ''' <summary>
    ''' Loads by note id and date. If nothing matches, Id returns 0, because IdValue is never set on
    ''' this path.
    ''' </summary>
    Public Sub New(ByVal noteId As Integer, ByVal day As DateTime)
        Me.NoteIdValue = noteId
        Me.NoteDetailDate = day
        InitializeByNoteIdDay()
    End Sub

    Private Sub Initialize()
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("humanly")
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.HumNoteDetailClass_1]"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.ParametersAdd("@__id", Me.Id)

        Dim dt As DataTable = cmd.GetDataTable("")
        If dt.Rows.Count > 0 Then RowVal = dt.Rows(0)
    End Sub
    Private Sub InitializeByNoteIdDay()
        Dim cmd As GenericDb = GenericDb.GetDbInstance
        cmd.NewCommand("humanly")
        cmd.CommandText = "[WELVALIA.CommonClass.dayoff.HumNoteDetailClass_2]"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.ParametersAdd("@__noteId", Me.NoteIdValue)
        cmd.ParametersAdd("@__noteDetailDate", Me.NoteDetailDate)

        Dim dt As DataTable = cmd.GetDataTable("")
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
    ''' Setting Id changes the result only while no row is loaded; once a row exists, humnd_id is
    ''' returned instead.
    ''' </summary>
    Public Property Id() As Integer
        Get
            If RowValue IsNot Nothing Then Return RowValue("humnd_id") Else Return IdValue
        End Get
        Set(ByVal value As Integer)
            IdValue = value
        End Set
    End Property
    Public ReadOnly Property Uid() As Integer
        Get
            If RowValue IsNot Nothing Then Return RowValue("humnd_uid") Else Return 0
        End Get
    End Property
    Public ReadOnly Property Agent() As Integer
        Get
            If RowValue IsNot Nothing Then Return RowValue("humnd_agent") Else Return 0
        End Get
    End Property
    Public ReadOnly Property Total() As Integer
        Get
            If RowValue IsNot Nothing Then Return RowValue("humnd_total") Else Return 0
        End Get
    End Property
    Public ReadOnly Property Vaid() As Integer
        Get
            If RowValue IsNot Nothing Then Return RowValue("humnd_vaid") Else Return 0
        End Get
    End Property
    Public ReadOnly Property Dated() As Date
        Get
            If RowValue IsNot Nothing Then Return RowValue("humnd_date") Else Return Date.MinValue
        End Get
    End Property
    Public ReadOnly Property Verify() As Integer
        Get
            If RowValue IsNot Nothing Then Return RowValue("humnd_verify") Else Return 0
        End Get
    End Property
    Public ReadOnly Property WorkContent() As String
        Get
            If RowValue IsNot Nothing Then Return RowValue("humnd_workcontent") Else Return String.Empty
        End Get
    End Property
    Public ReadOnly Property WorkPlace() As String
        Get
            If RowValue IsNot Nothing Then Return RowValue("humnd_workplace") Else Return String.Empty
        End Get
    End Property
    Public ReadOnly Property Sdatetime() As DateTime
        Get
            If RowValue IsNot Nothing Then Return RowValue("humnd_sdatetime") Else Return DateTime.MinValue
        End Get
    End Property

    Public ReadOnly Property Edatetime() As DateTime
        Get
            If RowValue IsNot Nothing Then Return RowValue("humnd_edatetime") Else Return DateTime.MinValue
        End Get
    End Property
    Public ReadOnly Property St() As String
        Get
            If RowValue IsNot Nothing Then Return RowValue("humnd_st") Else Return String.Empty
        End Get
    End Property
    Public ReadOnly Property Et() As String
        Get
            If RowValue IsNot Nothing Then Return RowValue("humnd_et") Else Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Text naming who covers this detail, built according to the application setting
    ''' UpdateAgent.Mode.
    ''' </summary>
    Public ReadOnly Property Agency() As String
        Get
            Dim strreturn As String
            Dim sbagency As New Text.StringBuilder
            Select Case Param.Current.Application("UpdateAgent.Mode")
                ' Mode 1 makes one entry per role-agent row, formatted from AgentFormat with the
                ' role name and the agent's name. Entries are joined by commas and the trailing
                ' comma is trimmed; e.g. format "{0}:{1}" with two rows gives "R1:A,R2:B". An
                ' empty AgentFormat gives an empty string.
                Case 1
                    ' RoleAngent runs its query on every read, and With reads it once for the
                    ' whole loop.
                    With RoleAngent
                        For i As Integer = 0 To .Rows.Count - 1
                            Dim du As New ClassUserData(Integer.Parse(.Rows(i)("humra_agentUid").ToString))
                            If AgentFormat <> "" Then
                                sbagency.Append(String.Format(AgentFormat, .Rows(i)("eiprl_name"), du.Name))
                                sbagency.Append(",")
                            Else
                                sbagency.Append("")
                            End If
                        Next

                    End With
                    strreturn = sbagency.ToString
                    strreturn = strreturn.TrimEnd(",")
                ' Any other mode uses the single Agent column, wrapped in the fixed (代理人-name)
                ' text.
                Case Else
                    Dim du As New ClassUserData(Agent)
                    sbagency.Append(String.Format("(代理人-{0})", du.Name))
                    strreturn = sbagency.ToString
            End Select
            Return strreturn
        End Get
    End Property
    Public ReadOnly Property AgentFormat() As String
        Get
            Return Param.Current.Application("UntiWeekVacationInfo.AgentFormat")
        End Get
    End Property
    ''' <summary>
    ''' Built from Vaid on first read and cached afterwards, so a later change to RowVal does not
    ''' refresh it. HumVerifyVal behaves the same way with Verify.
    ''' </summary>
    Public ReadOnly Property HumVacationVal() As HumVacationClass
        Get
            If HumVacationClassValue Is Nothing Then
                Dim va As New HumVacationClass(Vaid)
                HumVacationClassValue = va
            End If
            Return HumVacationClassValue
        End Get
    End Property
    Public ReadOnly Property HumVerifyVal() As HumVerifyClass
        Get
            If HumVerifyClassValue Is Nothing Then
                Dim vf As New HumVerifyClass(Verify)
                HumVerifyClassValue = vf
            End If
            Return HumVerifyClassValue
        End Get
    End Property

    Public ReadOnly Property RoleAngent() As DataTable
        Get
            Dim cmd As GenericDb = GenericDb.GetDbInstance
            cmd.NewCommand("humanly")
            cmd.CommandText = "[WELVALIA.CommonClass.dayoff.HumNoteDetailClass_3]"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.ParametersAdd("@__noteId", Me.Id)

            Dim dt As DataTable = cmd.GetDataTable("")
            Return dt

        End Get
    End Property
End Class
End Namespace
