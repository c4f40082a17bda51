' Runs the programs configured for a flow document when it reaches a step. The constructor loads
' the document's configured items, then loads each item's assembly and creates its FlowExecBase
' object. Each object goes either to a list for the current step or to a list for closing.
' ExecProgramme calls Action on the step list, then on the close list when the document is
' closing. A failure in loading or in a single action is logged and skipped, so the remaining
' programs still run.
Imports WELVALIA.CommonClass.Db

Namespace Flow.EdocUtility
Public Class FlowExec
    Inherits FlowExecDebugBase

    Private DidValue As Integer
    Private InstordValue As Integer
    Private IsCloseValue As Integer
    Private SignerUidValue As Integer
    Public Sub New(ByVal did As Integer, ByVal instord As Integer, ByVal isClose As Integer, ByVal signerUid As Integer)
        DidValue = did
        InstordValue = instord
        IsCloseValue = isClose
        SignerUidValue = signerUid

        ' Order matters: InitializeInstanceList walks FlowExecItems, so the items must already be
        ' loaded.
        InitializeFlowExecItems()

        InitializeInstanceList()
    End Sub

    Private FlowExecItems As New Dictionary(Of Integer, FlowExecItem)

    Private Sub InitializeFlowExecItems()
        Dim gdb As GenericDb = GenericDb.GetDbInstance
        gdb.NewCommand("edoc")
        gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowExec_1]"
        gdb.CommandType = CommandType.StoredProcedure
        gdb.ParametersAdd("@__did", DidValue)
        Dim dt As DataTable = gdb.GetDataTable("")

        For Each row As DataRow In dt.Rows
            ' Keyed by exc_id; a duplicate id in the result makes Add throw and aborts
            ' construction.
            FlowExecItems.Add(row.Item("exc_id"), New FlowExecItem(row))
        Next
    End Sub

    Public Function ExecProgramme() As Boolean
        ' No configured items returns False; otherwise the result is True even when every action
        ' failed.
        If FlowExecItems.Count = 0 Then
            Return False
        Else
            For i As Integer = 0 To InstanceListInstord.Count - 1
                Try
                    InstanceListInstord.Items(i).Action(DidValue, InstordValue, SignerUidValue)
                    If IsDebug Then
                        Me.Log("Did=" & DidValue.ToString & " Exec TypeName=" & InstanceListInstord.Items(i).TypeName & " Success.")
                    End If
                Catch ex As Exception
                    Me.Log("Did=" & DidValue.ToString & " Action fail: " & vbCrLf & ex.ToString)
                End Try
            Next

            ' Close actions run after the step actions and only when isClose is exactly 1.
            If IsCloseValue = 1 Then
                For i As Integer = 0 To InstanceListClose.Count - 1
                    Try
                        InstanceListClose.Items(i).Action(DidValue, InstordValue, SignerUidValue)
                    Catch ex As Exception
                        Me.Log("Action fail: " & vbCrLf & ex.ToString)
                    End Try
                Next
            End If
            Return True
        End If
    End Function

    Private InstanceListInstord As New FlowExecBaseList
    Private InstanceListClose As New FlowExecBaseList
    Public Sub InitializeInstanceList()

        ' Items with exc_isLast 1 go to the close list whatever their step; other items are kept
        ' only when exc_instord equals the current step, so with instord 3 an item for step 2 is
        ' dropped.
        For Each ei As Integer In FlowExecItems.Keys
            Try
                ' A missing file or type, an object without a public parameterless constructor, or
                ' one that is not a FlowExecBase throws here, and that item is logged and skipped.
                Dim a As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(FlowExecItems(ei).DLLPath)
                Dim instance As Type = a.GetType(FlowExecItems(ei).ProgrammeType, True)
                If FlowExecItems(ei).IsLast = 1 Then
                    InstanceListClose.AddItem(Activator.CreateInstance(instance))
                Else
                    If FlowExecItems(ei).Instord = InstordValue Then
                        InstanceListInstord.AddItem(Activator.CreateInstance(instance))
                    End If
                End If
            Catch ex As Exception
                Me.Log(ex.ToString)
            End Try
        Next
    End Sub

End Class

''' <summary>
''' Read-only view over one configuration row; each property converts its column on access, so a
''' DBNull value throws when read.
''' </summary>
Public Class FlowExecItem
    Private RowValue As DataRow
    Sub New(ByVal row As DataRow)
        RowValue = row
    End Sub

    Public ReadOnly Property Patternid() As Integer
        Get
            Return RowValue("exc_patternid")
        End Get
    End Property

    Public ReadOnly Property Instord() As Integer
        Get
            Return RowValue("exc_instord")
        End Get
    End Property

    Public ReadOnly Property IsLast() As Integer
        Get
            Return RowValue("exc_isLast")
        End Get
    End Property

    Public ReadOnly Property SDate() As Date
        Get
            Return RowValue("exc_sdate")
        End Get
    End Property

    Public ReadOnly Property EDate() As Date
        Get
            Return RowValue("exc_edate")
        End Get
    End Property

    Public ReadOnly Property Status() As Integer
        Get
            Return RowValue("exc_status")
        End Get
    End Property

    Public ReadOnly Property DLLPath() As String
        Get
            Return RowValue("exc_dllPath")
        End Get
    End Property
    Public ReadOnly Property ProgrammeType() As String
        Get
            Return RowValue("exc_programmeType")
        End Get
    End Property
End Class

End Namespace
