' Reads linked-server records from the "WELVALIA" connection. GetLinkedServerList returns the
' whole table, whose eipsls_id and eipsls_name columns SignUtility uses. LinkedServerStruct wraps
' one record and exposes its name and web-service settings. It is built either around a row the
' caller already holds, with no query, or from an id, which loads the row and throws when none
' exists.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports WELVALIA.CommonClass.Db

Namespace FlowingSync
    Public Class FlowingSyncUtility
        Public Shared Function GetLinkedServerList() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.FlowingSync.FlowingSyncUtility_1]"
            db.CommandType = CommandType.StoredProcedure
            Return db.GetDataTable()
        End Function
    End Class

    Public Class LinkedServerStruct
        Dim IdValue As Integer

        Dim dr As DataRow

        ''' <summary>
        ''' This constructor takes IdValue from the row's eipsls_id column.
        ''' </summary>
        Sub New(ByVal dr As DataRow)
            Me.dr = dr
            IdValue = dr("eipsls_id")
        End Sub

        ''' <summary>
        ''' Loads the record at once, so constructing with an unknown id fails immediately rather
        ''' than on the first property read.
        ''' </summary>
        Sub New(ByVal id As Integer)
            IdValue = id
            Initialize()
        End Sub

        Private Sub Initialize()
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.FlowingSync.LinkedServerStruct_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__id", IdValue)
            Dim dt As DataTable = db.GetDataTable()

            ' If the procedure returns several rows, only the first is kept.
            If dt.Rows.Count > 0 Then
                dr = dt.Rows(0)
            Else
                Throw New Exception("找不到SyncLinkedServer.eipsls_id: " & IdValue)
            End If
        End Sub

        ''' <summary>
        ''' Returns the Integer id converted to text, e.g. 7 becomes "7".
        ''' </summary>
        Public ReadOnly Property Id() As String
            Get
                Return IdValue
            End Get
        End Property

        ''' <summary>
        ''' Each property reads the held DataRow on every call, so later changes to that row show
        ''' through.
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                Return dr("eipsls_name")
            End Get
        End Property

        Public ReadOnly Property WebServiceUrl() As String
            Get
                Return dr("eipsls_webServiceUrl")
            End Get
        End Property

        Public ReadOnly Property WebServiceAccount() As String
            Get
                Return dr("eipsls_webServiceAccount")
            End Get
        End Property

        Public ReadOnly Property WebServicePassword() As String
            Get
                Return dr("eipsls_webServicePassword")
            End Get
        End Property
    End Class
End Namespace
