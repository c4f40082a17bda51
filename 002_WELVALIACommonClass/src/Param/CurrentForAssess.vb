' Reads assessment settings from the Assess database into a shared Hashtable on first use and
' answers key lookups from it, returning 0 for a missing key. Loading and lookup share htLock, and
' the new table replaces the old one only after every row is read. IsDebug reads this table, but
' the client, system, personnel, SMS and upload properties read Current.Application instead, so
' those values come from the WELVALIA parameters, not from the assessment rows.
Imports Microsoft.VisualBasic
Imports System.Data
Imports WELVALIA.CommonClass.Db
Imports System.Web
Imports System.Configuration
Imports WELVALIA.CommonClass.Utility

Namespace Param
Public Class CurrentForAssess
    Public Shared Read As Object

    ''' <summary>
    ''' Gives the parent folder of the physical file behind the current request, and needs a live
    ''' HttpContext.
    ''' </summary>
    Public Shared ReadOnly Property CurrentAspxDirectory() As String
        Get
            Return IO.Directory.GetParent(HttpContext.Current.Request.PhysicalPath).FullName
        End Get
    End Property
    Public Shared ReadOnly Property Response() As HttpResponse
        Get
            Return CurrentHttpContext.Response
        End Get
    End Property
    Public Shared ReadOnly Property CurrentHttpContext() As HttpContext
        Get
            Return HttpContext.Current
        End Get
    End Property


    Private Shared ht As Hashtable
    ''' <summary>
    ''' Guards both the lazy load and every read of ht. SyncLock is reentrant, so Application can
    ''' call InitApplicationParam while it already holds the lock.
    ''' </summary>
    Private Shared ReadOnly htLock As New Object

    Public Shared ReadOnly Property Application(ByVal key As String) As Object


        Get
            SyncLock htLock
            If ht Is Nothing Then
                InitApplicationParam()
            End If
            If ht.ContainsKey(key) Then
                Return ht.Item(key)
            Else
                Return 0
            End If
            End SyncLock

        End Get
    End Property

    ''' <summary>
    ''' Can be called at any time to reload, and readers block until the reload finishes and then
    ''' see the new table. A failing query throws before ht changes, so the old table stays in
    ''' place, or ht stays Nothing and the next read tries again.
    ''' </summary>
    Public Shared Sub InitApplicationParam()

        SyncLock htLock
        '重建ht
        Dim t As New Hashtable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("Assess")
        db.CommandText = "[Assess.CommonClass.Param.CurrentForAssess_1]"
        db.CommandType = CommandType.StoredProcedure

        Dim dt As DataTable = db.GetDataTable("")
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim k As String = dt.Rows(i).Item("assscf_key").ToString()
            ' A repeated key keeps the value from its last row.
            If t.ContainsKey(k) Then
                t.Item(k) = dt.Rows(i).Item("assscf_value").ToString()
            Else
                t.Add(k, dt.Rows(i).Item("assscf_value").ToString())
            End If
            ' While loading, "WELVALIA.debug" only counts from its own row on.
            If ConfigurationManager.AppSettings("debug") = "1" _
                       Or "1".Equals(t.Item("WELVALIA.debug")) Then
                EZFn.Write(k & "=" & dt.Rows(i).Item("assscf_value").ToString())
            End If
        Next
        ht = t
        End SyncLock
    End Sub
    Public Shared ReadOnly Property IsDebug() As Boolean
        Get
            ' Application yields either a stored string or the Integer 0. The late-bound
            ' comparison with "1" is True only for a stored "1".
            If ConfigurationManager.AppSettings("debug") = "1" _
                       Or Application("WELVALIA.debug") = "1" Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public Shared ReadOnly Property ClientName() As String
        Get
            ' Reads the WELVALIA parameter table through Current, not this class's table.
            Return Current.Application("Lorvilix.ClientName")
        End Get
    End Property
    Public Shared ReadOnly Property SystemUrl() As String
        Get
            Return Current.Application("SystemUrl")
        End Get
    End Property
    Public Shared ReadOnly Property SystemName() As String
        Get
            Return Current.Application("SystemName")
        End Get
    End Property

    ''' <summary>
    ''' 個人資料管理人員 E-Mail
    ''' </summary>
    ''' <value></value>
    Public Shared ReadOnly Property PersonnelEmail() As String
        Get
            Return Current.Application("Personnel.Email")
        End Get
    End Property

    ''' <summary>
    ''' 個人資料管理人員 姓名
    ''' </summary>
    ''' <value></value>
    Public Shared ReadOnly Property PersonnelName() As String
        Get
            Return Current.Application("Personnel.Name")
        End Get
    End Property

    ''' <summary>
    ''' SMS smtp
    ''' </summary>
    ''' <value></value>
    Public Shared ReadOnly Property SmsSmtp() As String
        Get
            Return Current.Application("sms_smtp")
        End Get
    End Property


    Public Shared ReadOnly Property MaxUploadSize() As Integer
        Get
            Return Current.Application("MaxUploadSize")
        End Get
    End Property

End Class
End Namespace
