Option Explicit On

Imports WELVALIA.CommonClass.Db.GenericDb
Imports WELVALIA.CommonClass.PeopleLdap
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.humanly.HumanlyUtility
Imports WELVALIA.CommonClass.Utility.EZFn


Namespace ApplyAccount

  ''' <summary>
  ''' Carries one applicant's personnel and login data and writes them to the database through
  ''' stored procedures in a fixed order. Callers fill the properties, may call Check to see whether
  ''' the login name is already taken, and then call InsertPeopleLdap, which creates the personnel
  ''' record and keeps the key it returns in Uid. InsertEmpAcount then creates the login row for
  ''' that Uid with an MD5-hashed password. If that step fails, it calls DeleteUid to remove the
  ''' personnel record it was attached to. The two insert methods log database exceptions and turn
  ''' them into return codes, while Check, DeleteUid and UpdateEmpCode let exceptions propagate.
  ''' </summary>
  <Serializable()> _
  Public Class AccountObj

    ''' <summary>
    ''' Outcomes of Check; CheckResult turns the stored outcome into a message.
    ''' </summary>
    Public Enum AccountCheckResults
      OK
      AccountExist
    End Enum

    Private PrivInsSRC As String = Param.Current.Application("DB.InstanceName")


#Region " Member "

    ''' <summary>
    ''' Stays 0 until InsertPeopleLdap succeeds. InsertEmpAcount and DeleteUid both use whatever
    ''' value it holds at the time they run.
    ''' </summary>
    Private UidValue As Integer

#End Region

#Region " Properties "

    Public Property Uid() As Integer
      Get
        Return UidValue
      End Get
      Set(ByVal Value As Integer)
        UidValue = Value
      End Set
    End Property

    Public Property [InsSRC]() As String
      Get
        Return PrivInsSRC
      End Get
      Set(ByVal value As String)
        PrivInsSRC = value
      End Set
    End Property

    Protected Property [DBInstanceName]() As String
      Get
        Return PrivInsSRC
      End Get
      Set(ByVal value As String)
        PrivInsSRC = value
      End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Fills every parameter of the personnel stored procedure, taking some values from the
    ''' properties and fixing the rest to constants. It returns the new key, or -1 if the call
    ''' throws.
    ''' </summary>
    Public Overridable Function InsertPeopleLdap() As Integer

      Dim SP_Name = "[WELVALIA.humanly.personnel_edit_3]"
      With GetDbInstance()
        .NewCommand("WELVALIA")
        .CommandType = CommandType.StoredProcedure
        .CommandText = SP_Name

        .ParametersAdd("@__depid", Me.Depid)
        .ParametersAdd("@__depidRestday", Me.DepidRestday)
        .ParametersAdd("@__depidOrigin", Me.DepidOrigin)
        ' The parent node is the same department id as @__depid, so the record is placed directly
        ' under its own department.
        .ParametersAdd("@__parent_node", Me.Depid)
        Dim dn = GetDnByDepid(Me.Depid)
        .ParametersAdd("@__dn", dn)
        ' The level is the number of "ou=" occurrences in the looked-up DN, so
        ' "ou=Sales,ou=Head,dc=corp" gives 2.
        .ParametersAdd("@__sysdnlevel", Matches(dn, "ou=").Count)

        ' VB array bounds are inclusive, so this is a one-element array holding a single zero
        ' byte.
        Dim tmpImg(0) As Byte
        .ParametersAdd("@__photo", tmpImg)
        .ParametersAdd("@__id", Me.Id)
        .ParametersAdd("@__workid", "")
        .ParametersAdd("@__name", Me.Name)
        .ParametersAdd("@__engname", "")
        .ParametersAdd("@__roleclassid", "-1")
        .ParametersAdd("@__crkcod", "5")
        .ParametersAdd("@__empcode", Me.EmpCode)
        .ParametersAdd("@__postid", Me.PostId)
        .ParametersAdd("@__classset", "0")
        .ParametersAdd("@__overtimeset", "0")
        .ParametersAdd("@__ifcardfree", 0)
        .ParametersAdd("@__reduceTime", 0)
        .ParametersAdd("@__phoneExt", "")
        .ParametersAdd("@__avdaytype", 1)
        .ParametersAdd("@__worktime", 0)
        .ParametersAdd("@__emptime", 0)
        .ParametersAdd("@__militarytime", 0)
        ' Both the initial employment date and the birth date are set to the moment of insertion,
        ' not to caller data.
        .ParametersAdd("@__initialempdate", Now)
        .ParametersAdd("@__arrdate", Me.Arrdate)

        .ParametersAdd("@__quitdate", Me.Quitdate)
        .ParametersAdd("@__email", Me.Email)
        .ParametersAdd("@__tel", Me.Tel)
        .ParametersAdd("@__birth", Now)
        .ParametersAdd("@__gender", "M")
        .ParametersAdd("@__marriage", "")
        .ParametersAdd("@__baddresscode", "")
        .ParametersAdd("@__baddress", "")
        .ParametersAdd("@__addresscode", "")
        .ParametersAdd("@__address", "")
        .ParametersAdd("@__emgname", "")
        .ParametersAdd("@__emgtel", Me.EmgTel)
        .ParametersAdd("@__sid", "")
        .ParametersAdd("@__admin", Me.Creater)
        .ParametersAdd("@__haveinterrupt", "0")
        .ParametersAdd("@__isSchedule", "0")
        .ParametersAdd("@__isOvertimefree", "0")

        ' Sends an XML document that has only the "root" element; InterruptPeriodList is not used
        ' here.
        Dim XmlP = New XmlParameter("root")
        .ParametersAddNtext("@__xml", XmlP.InnerXml)


        .ParametersAdd("@__bankCode", 0)
        .ParametersAdd("@__bankAccount", "0")
        .ParametersAdd("@__interruptBack", TimeCalculate.NullDateTime)

        .ParametersAdd("@__insSRC", Me.DBInstanceName)
        .ParametersAdd("@__portalGuid", Me.PortalGuid)
        .ParametersAdd("@__salary", Me.Salary)
        .ParametersAdd("@__addProfession", Me.AddProfession)
        .ParametersAdd("@__addManage", Me.AddManage)
        .ParametersAdd("@__monthlySalary", Me.MonthlySalary)
        .ParametersAdd("@__recurrentPay", Me.RecurrentPay)

        .ParametersAdd("@__militarytimeXml", "")
        .ParametersAdd("@__reduceTimeXml", "")
        .ParametersAdd("@__careerXml", "")
        .ParametersAdd("@__cellPhone", Me.CellPhone)
        .ParametersAdd("@__memo", "")
        Try
          ' The scalar is converted implicitly to Integer. If the call or the conversion throws,
          ' Uid keeps its earlier value and the Catch returns -1.
          Me.Uid = .ExecuteScalar

        Catch ex As Exception
          Cron.CronUtility.Log("AccountObj.InsertPeopleLdap Fail", "exception:" & ex.ToString)
          Return -1
        End Try

      End With
      Return Me.Uid
    End Function

    ''' <summary>
    ''' Must run after InsertPeopleLdap has set Uid. Returns 1 when the procedure's scalar is
    ''' positive. Otherwise it returns 0 and deletes the personnel record for Uid.
    ''' </summary>
    Public Function InsertEmpAcount() As Integer
      Try


        With GetDbInstance()
          .NewCommand("WELVALIA")
          .CommandType = CommandType.StoredProcedure
          .CommandText = "[WELVALIA.CommonClass.ApplyAccount.AccountObj_2]"

          .ParametersAdd("@__eipea_uid", Me.Uid)
          ' Account and Password have no defaults, so if either is unset, Trim throws. The Catch
          ' below then logs the error, deletes the Uid and returns 0.
          .ParametersAdd("@__eipea_account", Me.Account.Trim)
          ' Only the MD5 hash of the trimmed password is stored, so surrounding spaces typed at
          ' registration are ignored.
          .ParametersAdd("@__eipea_password", Encrypt.MD5hash(Me.Password.Trim))
          .ParametersAdd("@__eipea_state", Me.State)
          .ParametersAdd("@__eipea_admin", Me.Creater)

          ' A zero or negative scalar is treated as a failed insert, the same as an exception.
          If .ExecuteScalar > 0 Then
            Return 1
          Else
            ' Removes the personnel row created by InsertPeopleLdap for this Uid.
            DeleteUid()
            Return 0
          End If
        End With
      Catch ex As Exception
        Cron.CronUtility.Log("AccountObj.InsertEmpAccount Fail", "Account:" & Me.Account & " exception:" & ex.ToString)
        DeleteUid()
        Return 0
      End Try
    End Function

    ''' <summary>
    ''' Runs the delete procedure for the current Uid without checking how many rows it affected;
    ''' exceptions are not caught here.
    ''' </summary>
    Public Sub DeleteUid()
      With GetDbInstance()
        .NewCommand("WELVALIA")
        .CommandType = CommandType.StoredProcedure
        .CommandText = "[WELVALIA.CommonClass.ApplyAccount.AccountObj_3]"

        .ParametersAdd("@__eipea_uid", Me.Uid)

        .ExecuteNonQuery()
      End With
    End Sub

    ''' <summary>
    ''' Both dates start as the shared null date, so InsertPeopleLdap sends that value unless the
    ''' caller sets real dates.
    ''' </summary>
    Public Sub New()
      Me.Arrdate = Utility.TimeCalculate.NullDateTime
      Me.Quitdate = Utility.TimeCalculate.NullDateTime
    End Sub
#End Region

#Region " Log Function "
    ''' <summary>
    ''' Holds the outcome of the last Check call, so CheckResult reflects that call and reports OK
    ''' before Check has run.
    ''' </summary>
    Dim CheckResultValue As AccountCheckResults = AccountCheckResults.OK

    ''' <summary>
    ''' Resets to OK on each call before querying, so a result left over from an earlier call does
    ''' not carry over.
    ''' </summary>
    Public Function Check() As AccountCheckResults
      CheckResultValue = AccountCheckResults.OK
      If IsAccountExist() Then
        CheckResultValue = AccountCheckResults.AccountExist
      End If
      Return CheckResultValue
    End Function

    ''' <summary>
    ''' Call after Check. Any value other than AccountExist, including OK, falls to the second
    ''' branch, which appends the enum's numeric value (0 for OK).
    ''' </summary>
    Public Function CheckResult() As String
      Select Case CheckResultValue
        Case AccountCheckResults.AccountExist
          Return "帳號已存在!"
        Case Else
          Return "無此種選項→" & CheckResultValue
      End Select
    End Function

    Private Function IsAccountExist() As Boolean
      ' An unset account counts as not existing, and no query is made.
      If Account Is Nothing Then Return False
      With GetDbInstance()
        .NewCommand("WELVALIA")
        .CommandType = CommandType.StoredProcedure
        .CommandText = "[WELVALIA.CommonClass.ApplyAccount.AccountObj_1]"

        .ParametersAdd("@__account", Account)

        ' The procedure's scalar is read as a count, and any positive value means the name is
        ' taken.
        If .ExecuteScalar > 0 Then
          Return True
        Else
          Return False
        End If

      End With
    End Function
#End Region

#Region " Properties "
    Private PrivName As String = ""
    Private PrivId As String = ""
    Private PrivTel As String = ""
    Private PrivCellPhone As String = ""
    Private PrivEmpTel As String = ""
    Private PrivDepid As String = ""
    Private PrivDepidRestday As String = ""
    Private PrivDepidOrigin As String = ""
    Private PrivEmail As String = ""
    Private PrivArrdate As DateTime
    Private PrivQuitdate As DateTime
    Private PrivCreator As Integer = 1
    Private PrivEmpCode As Integer = -1
    ''' <summary>
    ''' Parsed from application configuration whenever an instance is created, so a missing or
    ''' non-numeric setting makes construction throw.
    ''' </summary>
    Private PrivPostId As Integer = Integer.Parse(CStr(Param.Current.Application("ApplyAccount.DefaultPostId")))
    Private PrivPoint As Integer = 0
    Private PrivAccount As String
    Private PrivPassword As String
    ''' <summary>
    ''' InsertEmpAcount sends this value as the login state unless the caller changes it.
    ''' </summary>
    Private PrivState As String = "1"
    Private PrivPortalGuid As Integer = 0
    Private PrivSalary As Integer = 0
    Private PrivAddProfession As Integer = 0
    Private PrivAddManage As Integer = 0
    Private PrivMonthlySalary As Integer = 0
    Private PrivRecurrentPay As Integer = 0
    Public Property Name() As String
      Get
        Return PrivName
      End Get
      Set(ByVal Value As String)
        PrivName = Value
      End Set
    End Property

    Public Property Id() As String
      Get
        Return PrivId
      End Get
      Set(ByVal Value As String)
        PrivId = Value
      End Set
    End Property

    Public Property Tel() As String
      Get
        Return PrivTel
      End Get
      Set(ByVal Value As String)
        PrivTel = Value
      End Set
    End Property

    Public Property CellPhone() As String
      Get
        Return PrivCellPhone
      End Get
      Set(ByVal Value As String)
        PrivCellPhone = Value
      End Set
    End Property

    Public Property EmgTel() As String
      Get
        Return PrivEmpTel
      End Get
      Set(ByVal Value As String)
        PrivEmpTel = Value
      End Set
    End Property

    Public Property Depid() As String
      Get
        Return PrivDepid
      End Get
      Set(ByVal Value As String)
        PrivDepid = Value
      End Set
    End Property

    Public Property DepidRestday() As String
      Get
        Return PrivDepidRestday
      End Get
      Set(ByVal Value As String)
        PrivDepidRestday = Value
      End Set
    End Property

    Public Property DepidOrigin() As String
      Get
        Return PrivDepidOrigin
      End Get
      Set(ByVal Value As String)
        PrivDepidOrigin = Value
      End Set
    End Property


    Public Property Email() As String
      Get
        Return PrivEmail
      End Get
      Set(ByVal Value As String)
        PrivEmail = Value
      End Set
    End Property

    Public Property Arrdate() As DateTime
      Get
        Return PrivArrdate
      End Get
      Set(ByVal Value As DateTime)
        PrivArrdate = Value
      End Set
    End Property

    Public Property Quitdate() As DateTime
      Get
        Return PrivQuitdate
      End Get
      Set(ByVal Value As DateTime)
        PrivQuitdate = Value
      End Set
    End Property

    Public Property Creater() As Integer
      Get
        Return PrivCreator
      End Get
      Set(ByVal Value As Integer)
        PrivCreator = Value
      End Set
    End Property

    Public Property EmpCode() As Integer
      Get
        Return PrivEmpCode
      End Get
      Set(ByVal Value As Integer)
        PrivEmpCode = Value
      End Set
    End Property

    Public Property PostId() As Integer
      Get
        Return PrivPostId
      End Get
      Set(ByVal Value As Integer)
        PrivPostId = Value
      End Set
    End Property

    Public Property Point() As Integer
      Get
        Return PrivPoint
      End Get
      Set(ByVal Value As Integer)
        PrivPoint = Value
      End Set
    End Property


    Public Property Account() As String
      Get
        Return PrivAccount
      End Get
      Set(ByVal Value As String)
        PrivAccount = Value
      End Set
    End Property

    Public Property Password() As String
      Get
        Return PrivPassword
      End Get
      Set(ByVal Value As String)
        PrivPassword = Value
      End Set
    End Property

    Public Property State() As String
      Get
        Return PrivState
      End Get
      Set(ByVal Value As String)
        PrivState = Value
      End Set
    End Property

    Public Property PortalGuid() As Integer
      Get
        Return PrivPortalGuid
      End Get
      Set(ByVal value As Integer)
        PrivPortalGuid = value
      End Set
    End Property

    Public Property Salary() As Integer
      Get
        Return PrivSalary
      End Get
      Set(ByVal value As Integer)
        PrivSalary = value
      End Set
    End Property

    Public Property AddProfession() As Integer
      Get
        Return PrivAddProfession
      End Get
      Set(ByVal value As Integer)
        PrivAddProfession = value
      End Set
    End Property

    Public Property AddManage() As Integer
      Get
        Return PrivAddManage
      End Get
      Set(ByVal value As Integer)
        PrivAddManage = value
      End Set
    End Property


    Public Property MonthlySalary() As Integer
      Get
        Return PrivMonthlySalary
      End Get
      Set(ByVal value As Integer)
        PrivMonthlySalary = value
      End Set
    End Property


    Public Property RecurrentPay() As Integer
      Get
        Return PrivRecurrentPay
      End Get
      Set(ByVal value As Integer)
        PrivRecurrentPay = value
      End Set
    End Property

    ''' <summary>
    ''' Shared helper that needs no instance. It returns True only when the procedure's scalar is
    ''' positive, and database exceptions reach the caller.
    ''' </summary>
    Public Shared Function UpdateEmpCode(ByVal uid As Integer, ByVal empcode As Integer) As Boolean

      With GetDbInstance()
        .NewCommand("WELVALIA")
        .CommandType = CommandType.StoredProcedure
        .CommandText = "[WELVALIA.CommonClass.ApplyAccount.AccountObj_5]"

        .ParametersAdd("@__uid", uid)
        .ParametersAdd("@__empcode", empcode)

        If (.ExecuteScalar > 0) Then
          Return True
        Else
          Return False
        End If
      End With
    End Function

    ''' <summary>
    ''' Public list that callers fill. Only InterruptPeriodListXml reads it.
    ''' </summary>
    Public InterruptPeriodList As New System.Collections.Generic.List(Of InterruptPeriodStruct)
    Public ReadOnly Property InterruptPeriodListXml() As String
      Get
        ' A fresh struct is created only to call its converters for the type and leave-without-pay
        ' values.
        Dim [type] As New PeopleLdap.InterruptPeriodStruct
        Dim xnp As New XmlParameter("root")
        ' Each item adds one parameter element, and every field is written as an attribute.
        For Each item As InterruptPeriodStruct In Me.InterruptPeriodList
          xnp.AddParam()
          xnp.AddParamValue("eipit_uid", item.UidValue, XmlParameterElementMode.Attribute)
          xnp.AddParamValue("eipit_type", [type].GetInterruptTypeValue(item.TypeValue), XmlParameterElementMode.Attribute)
          xnp.AddParamValue("eipit_group", item.GroupValue, XmlParameterElementMode.Attribute)
          xnp.AddParamValue("eipit_sdate", item.SdateValue, XmlParameterElementMode.Attribute)
          xnp.AddParamValue("eipit_edate", item.EdateValue, XmlParameterElementMode.Attribute)
          xnp.AddParamValue("eipit_memo", item.MemoValue, XmlParameterElementMode.Attribute)
          xnp.AddParamValue("eipit_leavewithoutpay", [type].GetLeaveWithoutPaysValue(item.LeaveWithoutPayValue), XmlParameterElementMode.Attribute)
        Next
        ' An empty list gives a document with only the "root" element.
        Return xnp.InnerXml
      End Get
    End Property

#End Region

  End Class


End Namespace
