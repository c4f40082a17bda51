Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports System.Text
Imports System.Reflection
Imports System.Web
Imports WELVALIA.CommonClass.Utility.EZFn
Namespace Login
Public MustInherit Class AuthenticationBase
#Region "Property"
    ''' <summary>
    ''' Caches one authenticator per class name, so each configured class is loaded and constructed
    ''' by reflection only once. The SyncLock in GetInstance guards it.
    ''' </summary>
    Private Shared AsmDictionary As New Dictionary(Of String, AuthenticationBase)

    ''' <summary>
    ''' IsAuth sets this from the mode of the authenticator that accepted the credentials. The
    ''' three-argument IsAuth leaves it unchanged.
    ''' </summary>
    Public Shared AuthenticatedMode As AuthenticatedModes = AuthenticatedModes.AD
#End Region
#Region "Configuration "
    Public Shared ReadOnly Property AuthClass() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("Authenticate.ClassName")
        End Get
    End Property

    Public Shared ReadOnly Property AuthAssembly() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("Authenticate.AssemblyName")
        End Get
    End Property

#End Region

#Region "Instance"
    ''' <summary>
    ''' The cache is keyed by class name alone, so a later call with the same class name and another
    ''' assembly name gets the first cached instance. CreateInstance uses the parameterless
    ''' constructor. The returned object is shared by every caller, together with the isSuperCode
    ''' field it carries.
    ''' </summary>
    Public Shared Function GetInstance(ByVal authClassName As String, ByVal authAssemblyName As String) As AuthenticationBase
        SyncLock AsmDictionary
            If Not AsmDictionary.ContainsKey(authClassName) Then
                AsmDictionary.Add(authClassName, System.Reflection.Assembly.Load(authAssemblyName).CreateInstance(authClassName))
            End If
            Return AsmDictionary.Item(authClassName)
        End SyncLock
    End Function
#End Region

#Region "Cookie accunt password"
    ''' <summary>
    ''' The setters of the Cookie* properties write to these response cookies, while their getters
    ''' read the request cookies.
    ''' </summary>
    Public Shared ReadOnly Property ResponseCookieAccount() As HttpCookie
        Get
            Return Param.Current.[Response].Cookies("myaccount")
        End Get
    End Property

    Public Shared ReadOnly Property ResponseCookiePassword() As HttpCookie
        Get
            Return Param.Current.[Response].Cookies("mypassword")
        End Get
    End Property
    Public Shared ReadOnly Property ResponseCookieRemember() As HttpCookie
        Get
            Return Param.Current.[Response].Cookies("remember")
        End Get
    End Property
    Private Shared ReadOnly Property RequestCookieAccount() As HttpCookie
        Get
            Return Param.Current.CurrentHttpContext.Request.Cookies("myaccount")
        End Get
    End Property

    Private Shared ReadOnly Property RequestCookiePassword() As HttpCookie
        Get
            Return Param.Current.CurrentHttpContext.Request.Cookies("mypassword")
        End Get
    End Property
    Private Shared ReadOnly Property RequestCookieRemember() As HttpCookie
        Get
            Return Param.Current.CurrentHttpContext.Request.Cookies("remember")
        End Get
    End Property
    ''' <summary>
    ''' Returns an empty string when the request has no cookie of that name. The setter writes the
    ''' response cookie instead, so reading and writing go to different collections.
    ''' </summary>
    Public Shared Property CookieAccount() As String
        Get
            If RequestCookieAccount Is Nothing Then
                Return ""
            Else
                Return RequestCookieAccount.Value
            End If
        End Get
        Set(ByVal value As String)
            ResponseCookieAccount.Value = value
        End Set
    End Property

    Public Shared Property CookiePassword() As String
        Get
            If RequestCookiePassword Is Nothing Then
                Return ""
            Else
                Return RequestCookiePassword.Value
            End If

        End Get
        Set(ByVal value As String)
            ResponseCookiePassword.Value = value
        End Set
    End Property

    Public Shared Property CookieRemember() As String
        Get
            If RequestCookieRemember Is Nothing Then
                Return ""
            Else
                Return RequestCookieRemember.Value
            End If

        End Get
        Set(ByVal value As String)
            ResponseCookieRemember.Value = value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Hands the user id to the configured authorizer, whose ActionTemplate records that user's
    ''' authorized ids.
    ''' </summary>
    Private Shared Function InsertAuthorize(ByVal uid As Integer) As Boolean
        Dim ao As AuthorizeBase = AuthorizeBase.GetInstance()
        ao.ActionTemplate(uid)
    End Function


    ''' <summary>
    ''' Overridable lookup of the user row by account. PostLogin reads only the first row and needs
    ''' the columns uid, name, language, dn, depdn, depname, depid, classset, defaultdn,
    ''' defaultorgid and defaultDeptname.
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
    ''' Moves the first five characters of the application value to the end, Base64-decodes the
    ''' result and reorders the decoded characters into eight characters; decoded ABCDEFGH becomes
    ''' ABGHCDEF. That text is compared as a string with today's date in yyyyMMdd form. True means
    ''' today is on or after it, and PostLogin then refuses the login. A missing value, or one too
    ''' short for these substrings, throws.
    ''' </summary>
    Public Function IsDateLimit() As Boolean
        Dim strDate As String = CType(Param.Current.Application("Auth.CCmail"), String)
        strDate = strDate.Substring(5) & strDate.Substring(0, 5)
        strDate = Encrypt.Base64Decode(strDate)
        strDate = strDate.Substring(0, 2) & strDate.Substring(6, 2) & strDate.Substring(2, 2) & strDate.Substring(4, 2)
        Return Date.Today.ToString("yyyyMMdd") >= strDate
    End Function
    ''' <summary>
    ''' IsAuthenticated sets this on the same cached instance, and PostLogin reads it right after. A
    ''' super-code login therefore skips the date limit only if IsAuthenticated runs before
    ''' PostLogin.
    ''' </summary>
    Dim isSuperCode As Boolean = False
    ''' <summary>
    ''' IsAuth calls this with the account the authenticator returned. It returns False when the
    ''' date limit has passed (unless a super code was used) or when the account has no user row.
    ''' Otherwise it fills the session from the first row and records authorization.
    ''' </summary>
    Public Function PostLogin(ByVal account As String) As Boolean
        If Not isSuperCode Then
            DeBugWrite("IsDateLimit:" & IsDateLimit().ToString())
            If IsDateLimit() Then
                Return False
            End If
        End If

        Dim uda As DataTable = GetUserData(account)
        DeBugWrite("account:" & account)
        DeBugWrite("dt.Rows.Count=" & uda.Rows.Count)
        If uda.Rows.Count = 0 Then
            Return False
        End If
        ' Writes a cron log entry with uid, name and session id before the session is filled.
        WELVALIA.CommonClass.Cron.CronUtility.Log(Me.GetType.FullName, "uid:" & uda.Rows(0).Item("uid") & " name:" & uda.Rows(0).Item("name").ToString() & " SessionID:" & Param.Current.CurrentHttpContext.Session.SessionID)
        DeBugWrite("Uid:" & uda.Rows(0).Item("uid"))
        DeBugWrite("Name:" & uda.Rows(0).Item("name").ToString())
        ' These session keys are what the rest of the program reads; for example, LogWriter.Writer
        ' reads login_uid.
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
        Dim ud As New dayoff.ClassUserData(Integer.Parse(uda.Rows(0).Item("uid")))
        ' Compares the application setting with the uid as objects. When they are equal, orgid
        ' becomes 0; otherwise it comes from ClassUserData's Orgiid.
        If DirectCast(Param.Current.Application("Login.Superorg"), Object) = uda.Rows(0).Item("uid") Then
            Param.Current.CurrentHttpContext.Session("orgid") = 0
        Else
            Param.Current.CurrentHttpContext.Session("orgid") = ud.Orgiid
        End If
        DeBugWrite("Orgid:" & Param.Current.CurrentHttpContext.Session("orgid").ToString())
        ' Authorization is recorded last, only after the session holds the user's data.
        InsertAuthorize(uda.Rows(0).Item("uid"))
        Return True
    End Function

    ''' <summary>
    ''' With a non-empty sessionUid, only the uid is stored, under that session key, and login_uid
    ''' and the other keys are left alone. With null or empty it fills the session like the
    ''' one-argument overload. Both paths still record authorization for the uid.
    ''' </summary>
    Public Function PostLogin(ByVal account As String, ByVal sessionUid As String) As Boolean
        If Not isSuperCode Then


            DeBugWrite("IsDateLimit:" & IsDateLimit().ToString())
            If IsDateLimit() Then
                Return False
            End If
        End If

        Dim uda As DataTable = GetUserData(account)
        If uda.Rows.Count = 0 Then
            Return False
        End If
        If Not [String].IsNullOrEmpty(sessionUid) Then
            Param.Current.CurrentHttpContext.Session(sessionUid) = uda.Rows(0)("uid")
        Else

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

            Dim ud As New dayoff.ClassUserData(Integer.Parse(uda.Rows(0).Item("uid")))
            If DirectCast(Param.Current.Application("Login.Superorg"), Object) = uda.Rows(0).Item("uid") Then
                Param.Current.CurrentHttpContext.Session("orgid") = 0
            Else
                Param.Current.CurrentHttpContext.Session("orgid") = ud.Orgiid
            End If
            DeBugWrite("Orgid:" & Param.Current.CurrentHttpContext.Session("orgid").ToString())
        End If

        InsertAuthorize(uda.Rows(0).Item("uid"))
        Return True
    End Function


#Region "Verify os os config"
    ''' <summary>
    ''' Builds the authenticator list as "class,assembly", followed by ";" and the
    ''' ExtraAuthentication setting when that setting is present. For ClassName A, AssemblyName B
    ''' and ExtraAuthentication "C,D;E,F" the value is "A,B;C,D;E,F". In debug mode the string is
    ''' also written out.
    ''' </summary>
    Public Shared ReadOnly Property AuthenticationValue() As String
        Get
            Dim sb As New StringBuilder
            sb.Append(AuthClass + "," + AuthAssembly)
            If Not System.Configuration.ConfigurationManager.AppSettings("Authenticate.ExtraAuthentication") Is String.Empty And Not System.Configuration.ConfigurationManager.AppSettings("Authenticate.ExtraAuthentication") Is Nothing Then
                sb.Append(";")
                sb.Append(System.Configuration.ConfigurationManager.AppSettings("Authenticate.ExtraAuthentication"))
            End If
            If IsDebug() Then
                Write(sb.ToString())
            End If
            Return sb.ToString()

        End Get
    End Property

    ''' <summary>
    ''' Each element is one "class,assembly" pair, in configured order.
    ''' </summary>
    Public Shared Function GetAuthenticationList() As String()
        Return AuthenticationValue.Split(";")
    End Function

    Public Shared Function IsDebug() As Boolean
        If Param.Current.IsDebug Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tries each configured authenticator in order. The first one whose IsAuthenticated accepts
    ''' and whose PostLogin succeeds ends the loop with True. An entry that authenticates but fails
    ''' PostLogin lets the next entry try. Any exception, such as an entry without a comma or a
    ''' class that cannot be loaded, stops the loop. It then writes the exception in debug mode or a
    ''' fixed message otherwise, and returns False.
    ''' </summary>
    Public Shared Function IsAuth(ByVal account As String, ByVal password As String) As Boolean

        Dim authenList As String() = GetAuthenticationList()
        Try
            For Each authItem As String In authenList
                Dim authInstance As String() = authItem.Split(",")

                Dim result As AuthenResult = GetInstance(authInstance(0), authInstance(1)).IsAuthenticated(account, password)
                If result.IsAuth Then
                    ' Mode holds the enum's numeric text, so CInt restores the AuthenticatedModes
                    ' value.
                    AuthenticatedMode = CInt(result.Mode)
                    ' PostLogin receives result.Account, which an authenticator may set
                    ' differently from the typed account.
                    If GetInstance(authInstance(0), authInstance(1)).PostLogin(result.Account) Then
                        Return True
                    End If

                End If
            Next
        Catch ex As Exception
            If IsDebug() Then
                Write(ex.ToString())
            Else
                Write("驗證程式有誤，請聯絡研發工程師。")
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs the same loop as the two-argument IsAuth, but passes sessionUid on to PostLogin and
    ''' does not set AuthenticatedMode.
    ''' </summary>
    Public Shared Function IsAuth(ByVal account As String, ByVal password As String, ByVal sessionUid As String) As Boolean

        Dim authenList As String() = GetAuthenticationList()
        Try
            For Each authItem As String In authenList
                Dim authInstance As String() = authItem.Split(",")
                Dim result As AuthenResult = GetInstance(authInstance(0), authInstance(1)).IsAuthenticated(account, password)
                If result.IsAuth Then
                    If GetInstance(authInstance(0), authInstance(1)).PostLogin(result.Account, sessionUid) Then
                        Return True
                    End If

                End If
            Next
        Catch ex As Exception
            If IsDebug() Then
                Write(ex.ToString())
            Else
                Write("驗證程式有誤，請聯絡研發工程師。")
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The values are distinct powers of two. Authenticators store one of them in
    ''' AuthenResult.Mode.
    ''' </summary>
    Public Enum AuthenticatedModes
        AD = 1
        SuperCode = 2
        DateBase = 4
    End Enum

#End Region

    ''' <summary>
    ''' Base check shared by subclasses. It succeeds only when the password is non-empty and equals
    ''' the application's Login.SuperCode value, and then sets isSuperCode. It resets isSuperCode
    ''' first, so an earlier super-code login on this shared instance does not carry over. Mode is
    ''' left unset, and any exception leaves IsAuth False.
    ''' </summary>
    Public Overridable Function IsAuthenticated(ByVal account As String, ByVal password As String) As AuthenResult
        Dim result As New AuthenResult
        result.Account = account
        isSuperCode = False
        Try
            If password <> "" AndAlso password = TryCast(Param.Current.Application("Login.SuperCode"), String) Then
                isSuperCode = True
                result.IsAuth = True
            End If
        Catch ex As Exception
        End Try
        Return result
    End Function

End Class


''' <summary>
''' Result of IsAuthenticated: the success flag, the account passed on to PostLogin, and the mode as
''' text.
''' </summary>
Public Class AuthenResult
    Public IsAuth As Boolean = False
    Public Account As String
    Public Mode As String

End Class
End Namespace
