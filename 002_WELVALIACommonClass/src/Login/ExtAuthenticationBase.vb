Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Db
Imports System.Reflection
Imports WELVALIA.CommonClass.Utility.EZFn

Namespace Login
Public MustInherit Class ExtAuthenticationBase

#Region "Instance"
    ''' <summary>
    ''' Holds one cached instance per configured class name, which GetInstance creates under a lock.
    ''' </summary>
    Private Shared AsmDictionary As New Dictionary(Of String, ExtAuthenticationBase)
#End Region

#Region "Configuration "
    Public Shared ReadOnly Property AuthClass() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("ExtAuthenticate.ClassName")
        End Get
    End Property

    Public Shared ReadOnly Property AuthAssembly() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("ExtAuthenticate.AssemblyName")
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Class and assembly come from the ExtAuthenticate settings, and every call returns the same
    ''' shared instance for a given class name.
    ''' </summary>
    Public Shared Function GetInstance() As ExtAuthenticationBase
        SyncLock AsmDictionary
            If Not AsmDictionary.ContainsKey(AuthClass) Then
                AsmDictionary.Add(AuthClass, System.Reflection.Assembly.Load(AuthAssembly).CreateInstance(AuthClass))
            End If
            Return AsmDictionary.Item(AuthClass)
        End SyncLock
    End Function

    Private Shared Function InsertAuthorize(ByVal uid As Integer) As Boolean
        Dim ao As AuthorizeBase = AuthorizeBase.GetInstance()
        ao.ActionTemplate(uid)
    End Function

    ''' <summary>
    ''' Same user lookup as AuthenticationBase.GetUserData; PostLogin uses only the first row.
    ''' </summary>
    Protected Overridable Function GetUserData(ByVal account As String) As DataTable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "[WELVALIA.login_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__eipea_account", account)
        Return db.GetDataTable("")
    End Function

    ''' <summary>
    ''' Fills the same session keys as AuthenticationBase.PostLogin except orgid, with no date-limit
    ''' check, then records authorization. Returns False when the account has no user row.
    ''' </summary>
    Protected Function PostLogin(ByVal account As String) As Boolean
        Dim uda As DataTable = GetUserData(account)
        If uda.Rows.Count = 0 Then
            Return False
        End If
        Param.Current.CurrentHttpContext.Session("login_uid") = uda.Rows(0)("uid")
        Param.Current.CurrentHttpContext.Session("login_name") = uda.Rows(0)("name").ToString()
        Param.Current.CurrentHttpContext.Session("language") = uda.Rows(0)("language").ToString()
        Param.Current.CurrentHttpContext.Session("dn") = uda.Rows(0)("dn").ToString()
        Param.Current.CurrentHttpContext.Session("depdn") = uda.Rows(0)("depdn").ToString()
        Param.Current.CurrentHttpContext.Session("depname") = uda.Rows(0)("depname").ToString()
        Param.Current.CurrentHttpContext.Session("depid") = uda.Rows(0)("depid").ToString()
        Param.Current.CurrentHttpContext.Session("classsetid") = uda.Rows(0)("classset")
        Param.Current.CurrentHttpContext.Session("defaultdn") = uda.Rows(0)("defaultdn").ToString()
        Param.Current.CurrentHttpContext.Session("defaultorgid") = uda.Rows(0)("defaultorgid").ToString()
        Param.Current.CurrentHttpContext.Session("defaultDeptname") = uda.Rows(0)("defaultDeptname").ToString()
        InsertAuthorize(uda.Rows(0).Item("uid"))
        Return True
    End Function

    ''' <summary>
    ''' The return value depends only on IsExtAuthenticated. PostLogin's result is not used, and it
    ''' is called with the typed account. Both calls go to the same cached instance.
    ''' </summary>
    Public Shared Function IsAuth(ByVal account As String, ByVal password As String) As Boolean
        If GetInstance().IsExtAuthenticated(account, password) Then
            GetInstance().PostLogin(account)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The default check accepts only a non-empty password equal to the application's
    ''' Login.SuperCode value. Any exception while reading that value yields False. Subclasses
    ''' override this with their own check.
    ''' </summary>
    Public Overridable Function IsExtAuthenticated(ByVal account As String, ByVal password As String) As Boolean
        Try
            If password <> "" AndAlso password = TryCast(Param.Current.Application("Login.SuperCode"), String) Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

End Class
End Namespace
