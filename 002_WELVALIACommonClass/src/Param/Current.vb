' Reads configuration values for the web application. Application serves keyname.varname pairs
' from a table that is loaded once per database setting and cached in a shared Hashtable, while
' ApplicationDB queries the database on every call. IsDebug, ClientName, SystemUrl and the other
' named properties all read through Application, so one stored procedure result feeds every one of
' them. Values come back as strings and a missing key comes back as the Integer 0, so callers
' depend on Visual Basic late-bound conversion and comparison.
Imports Microsoft.VisualBasic
Imports System.Web
Imports WELVALIA.CommonClass.Db
Imports System.Data
Imports System.Configuration
Imports WELVALIA.CommonClass.Utility

Namespace Param
Public Class Current
    Public Shared Read As Object

    ''' <summary>
    ''' Gives the parent folder of the physical file behind the current request. For example, a
    ''' request mapped to C:\site\app\page.aspx gives C:\site\app. It needs a live HttpContext.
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


    ''' <summary>
    ''' Cache of loaded parameter tables, keyed by GetInstanceKeyName, so configurations with
    ''' different mssql settings in one process keep separate tables. Both Application and
    ''' InitApplicationParam touch it only inside a SyncLock on its SyncRoot.
    ''' </summary>
    Private Shared CurrentObjValue As Hashtable = New Hashtable

    Public Shared ReadOnly Property Application(ByVal key As String) As Object

        Get
            ' A load failure is only logged, and the value reads as 0. When nothing was stored,
            ' the next access tries the load again.
            Dim table As Hashtable
            SyncLock CurrentObjValue.SyncRoot
            Try
                ' Monitor locks are reentrant, so InitApplicationParam can take the same SyncRoot
                ' again while this thread holds it. The whole load runs under the lock, so
                ' concurrent first readers wait instead of loading twice.
                If Not CurrentObjValue.ContainsKey(GetInstanceKeyName) Then
                    CurrentObjValue.Add(GetInstanceKeyName, InitApplicationParam)
                End If

            Catch ex As Exception
                WELVALIA.CommonClass.Cron.CronUtility.Log("WELVALIA.CommonClass.Param.Current", ex.ToString() & ex.StackTrace.ToString)

            End Try
            ' Hashtable returns Nothing for an absent key, which is the case after a failed load.
            table = CType(CurrentObjValue(GetInstanceKeyName()), Hashtable)
            End SyncLock

            If table Is Nothing Then
                Return 0
            End If

            If table.ContainsKey(key) Then

                Return table(key)
            Else
                Return 0
            End If

        End Get
    End Property
    ''' <summary>
    ''' Unlike Application, this is not cached. Each read runs the query against the WELVALIA
    ''' connection and returns the first row's eipsc_varvalue, or 0 when no row matches.
    ''' </summary>
    Public Shared ReadOnly Property ApplicationDB(ByVal key As String) As Object


        Get
            Dim app_keyName As String = ""
            Dim key_varName As String = ""
            ' Splits at the dots and keeps the first two parts: "WELVALIA.debug" gives keyName "WELVALIA"
            ' and varName "debug", and "A.B.C" gives varName "B". Without a dot, keyName is empty.
            If InStr(key, ".") > 0 Then
                Dim arytmp() As String = key.Split(".")
                app_keyName = arytmp(0)
                key_varName = arytmp(1)
            Else
                key_varName = key
            End If
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.Param.Current_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__keyName", app_keyName)
            db.ParametersAdd("@__varName", key_varName)
            Dim dt As DataTable = db.GetDataTable("")
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("eipsc_varvalue")
            End If
            Return 0
        End Get

    End Property

    ''' <summary>
    ''' Takes the first 30 characters of the mssql app setting, and a shorter value is used whole.
    ''' Settings that share their first 30 characters share one cache entry.
    ''' </summary>
    Public Shared Function GetInstanceKeyName() As String
        Return Left(ConfigurationManager.AppSettings("mssql"), 30)
    End Function

    ''' <summary>
    ''' Drops this setting's cached table and returns a freshly loaded one without storing it. When
    ''' Application calls this, Application stores the result; when anything else calls it, the only
    ''' effect is that the next Application read loads again. Rows with the same key overwrite
    ''' earlier ones, so the last row wins, and every value is kept as a string.
    ''' </summary>
    Public Shared Function InitApplicationParam() As Hashtable


        SyncLock CurrentObjValue.SyncRoot
        If CurrentObjValue.ContainsKey(GetInstanceKeyName) Then
            CurrentObjValue.Remove(GetInstanceKeyName)
        End If
        End SyncLock

        WELVALIA.CommonClass.Cron.CronUtility.Log("Current", "InitApplicationParam key=" & GetInstanceKeyName)

        Dim m_Current As Hashtable = New Hashtable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand()
        db.CommandText = "[WELVALIA.CommonClass.Param.Current_1]"
        db.CommandType = CommandType.StoredProcedure
        Dim dt As DataTable = db.GetDataTable("")
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim k As String
            ' An empty keyname gives just the varname. Otherwise the key is "keyname.varname",
            ' such as "WELVALIA.debug".
            If dt.Rows(i).Item("eipsc_keyname").ToString() = "" Then
                k = dt.Rows(i).Item("eipsc_varname").ToString()
            Else
                k = dt.Rows(i).Item("eipsc_keyname").ToString() & "." & _
                        dt.Rows(i).Item("eipsc_varname").ToString()
            End If
            If m_Current.ContainsKey(k) Then
                m_Current.Item(k) = dt.Rows(i).Item("eipsc_varvalue").ToString()
            Else
                m_Current.Add(k, dt.Rows(i).Item("eipsc_varvalue").ToString())
            End If
        Next
        Return m_Current
    End Function
    ''' <summary>
    ''' True when the web.config debug is "1", when "WELVALIA.debug" is "1", or when the session's
    ''' login_uid appears in the "|"-separated "WELVALIA.DebugUidList". Any exception returns False.
    ''' </summary>
    Public Shared ReadOnly Property IsDebug() As Boolean
        Get
            Try

           
            If ConfigurationManager.AppSettings("debug") = "1" _
            Or Application("WELVALIA.debug") = "1" Then
                Return True
            End If

            ' A stored value of "-1" turns off the per-user check.
            If Application("WELVALIA.DebugUidList") <> "-1" Then

                Dim aryUid() As String = CType(Application("WELVALIA.DebugUidList"), String).Split("|")

                For Each uid In aryUid
                    Dim pg As New System.Web.UI.Page
                    If Not pg.Session("login_uid") Is Nothing Then
                        If pg.Session("login_uid").ToString() = uid Then
                            Return True
                        End If
                    End If
                Next
            End If
            Catch ex2 As Exception

            End Try
            Return False
        End Get
    End Property

    ''' <summary>
    ''' This and the following string properties turn a missing key's 0 into the string "0".
    ''' </summary>
    Public Shared ReadOnly Property ClientName() As String
        Get
            Return Application("Lorvilix.ClientName")
        End Get
    End Property
    Public Shared ReadOnly Property SystemUrl() As String
        Get
            Return Application("SystemUrl")
        End Get
    End Property
    Public Shared ReadOnly Property SystemName() As String
        Get
            Return Application("SystemName")
        End Get
    End Property

    ''' <summary>
    ''' 個人資料管理人員 E-Mail
    ''' </summary>
    ''' <value></value>
    Public Shared ReadOnly Property PersonnelEmail() As String
        Get
            Return Application("Personnel.Email")
        End Get
    End Property

    ''' <summary>
    ''' 個人資料管理人員 姓名
    ''' </summary>
    ''' <value></value>
    Public Shared ReadOnly Property PersonnelName() As String
        Get
            Return Application("Personnel.Name")
        End Get
    End Property

    ''' <summary>
    ''' SMS smtp
    ''' </summary>
    ''' <value></value>
    Public Shared ReadOnly Property SmsSmtp() As String
        Get
            Return Application("sms_smtp")
        End Get
    End Property


    ''' <summary>
    ''' A missing key gives 0. A stored value that is not a whole number fails the conversion to
    ''' Integer.
    ''' </summary>
    Public Shared ReadOnly Property MaxUploadSize() As Integer
        Get
            Return Application("MaxUploadSize")
        End Get
    End Property
    Public Shared ReadOnly Property MaxRequestSize() As Integer
        Get
            ' Falls back to 20480 when the key is absent (Application gives 0) or when it is
            ' stored as "0".
            Dim maxSize As Integer = Application("Request.MaxRequestLength")
            If maxSize = 0 Then
                maxSize = 20480
            End If
            Return maxSize
        End Get
    End Property



End Class
End Namespace
