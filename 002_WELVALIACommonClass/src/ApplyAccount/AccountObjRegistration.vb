' Holds one employee account's profile and writes it to the database through stored procedures. A
' new object starts with placeholder dates and fixed defaults. InsertPeopleLdap sends the profile
' on the "WELVALIA" command and stores the scalar that comes back in Uid. For an edit,
' InitializeUpdateData copies an existing user's data in, the caller changes properties, and
' UpdatePeopleLdap writes them back keyed on Uid. The card, disable and delete methods key on Uid
' or Id, so those must be set first; the card methods build the card id from Id through GetCardid.
Imports System.Text
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility

Namespace ApplyAccount
    ''' <summary>
    ''' Serializable lets the runtime formatters copy every private field below, the photo bytes
    ''' included, along with the state inherited from AccountObj.
    ''' </summary>
    <Serializable()> _
    Public Class AccountObjRegistration
        Inherits AccountObj
        ''' <summary>
        ''' Starts as True and is changed only through IsUpdateDepid; no method in this class reads
        ''' it.
        ''' </summary>
        Private PrivIsUpdateDepid As Boolean = True
        Private PrivGender As String
        Private PrivCrdcaId As String
        ''' <summary>
        ''' A new object sends 5 for CrkCode unless the caller changes it. Likewise OverTimeSet and
        ''' AvdayType send 1, and the zero-initialised integers send 0.
        ''' </summary>
        Private PrivCrkCode As Integer = 5
        Private PrivOverTimeSet As Integer = 1
        ''' <summary>
        ''' The constructor sets this to TimeCalculate.NullDateTime, so a fresh object never carries
        ''' the Date default here.
        ''' </summary>
        Private PrivInitialempDate As Date
        ''' <summary>
        ''' Kept as a string, not a Date, and passed to both procedures exactly as held. An edit
        ''' replaces it with cud.InterruptBack.
        ''' </summary>
        Private PrivInterruptBack As String = "1900-01-01"
        ''' <summary>
        ''' IsSchedule and Haveinterrupt are strings holding "0" by default, not booleans, and reach
        ''' the procedures in that form.
        ''' </summary>
        Private PrivIsSchedule As String = "0"
        Private PrivHaveinterrupt As String = "0"
        Private PrivInterruptPeriod As String = "<root></root>"
        Private PrivMilitarytime As Integer = 0
        Private PrivEmpTime As Integer = 0
        Private PrivWorktime As Integer = 0
        Private PrivAvdaytype As Integer = 1
        Private PrivReduceTime As Integer = 0
        Private PrivIfCardFree As Integer = 0
        Private PrivClassset As Integer = 0
        ''' <summary>
        ''' HasUpload and HasInterruptPeriod have no initializer, so they start at 0. Only
        ''' UpdatePeopleLdap sends them, and InitializeUpdateData resets both to 0.
        ''' </summary>
        Private PrivHasUpload As Integer
        Private PrivHasInterruptPeriod As Integer
        Private PrivMonthlySalary As Integer = 0
        ''' <summary>
        ''' May stay Nothing. The Photo getter turns that case into a one-byte array, so callers and
        ''' parameters never see Nothing.
        ''' </summary>
        Private PrivPhoto As Byte()
        Private PrivRoleClassId As Integer
        Private PrivBankCode As Integer
        Private PrivBankAccount As String = ""
        Private PrivWorkid As String = ""
        Private PrivMarriage As String = ""
        Private PrivEngname As String = ""
        Private PrivPhoneExt As String = ""
        Private PrivPoint As Integer = 0
        Private PrivPointUnit As Integer = 0
        Private PrivSalary As Integer = 0
        Private PrivAddress As String = ""
        Private PrivAddressCode As String = ""
        Private PrivBAddress As String = ""
        Private PrivBAddressCode As String = ""
        Private PrivEmgname As String = ""
        ''' <summary>
        ''' Birth gets its placeholder from this initializer, while Arrdate, Quitdate and
        ''' InitialempDate get theirs in the constructor.
        ''' </summary>
        Private PriBirth As DateTime = TimeCalculate.NullDateTime
        Private PrivAddProfession As Integer = 0
        Private PrivIfOvertimeFormFree As Integer = 0
        ''' <summary>
        ''' Creates the account through procedure AccountObjRegistration_1 and returns the new Uid.
        ''' Every value comes from the current properties, so set them before calling. A fresh
        ''' object sends its defaults and placeholder dates for anything left unset.
        ''' </summary>
        Public Overrides Function InsertPeopleLdap() As Integer
            Dim strword As New StringBuilder
            strword.Append("set @__birth=" & Birth.ToString("yyyy-MM-dd HH:mm"))
            strword.Append("set @__arrdate=" & Arrdate.ToString("yyyy-MM-dd HH:mm"))
            strword.Append("set @__quitdate=" & Quitdate.ToString("yyyy-MM-dd HH:mm"))
            strword.Append("set @__initialempdate = " & InitialempDate.ToString("yyyy-MM-dd HH:mm"))
            strword.Append("set @__interruptBack = " & InterruptBack)
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.ApplyAccount.AccountObjRegistration_1]"
            ' The department id fills both @__depid and @__parent_node, so the new entry sits
            ' directly under its department.
            db.ParametersAdd("@__depid", Depid)
            db.ParametersAdd("@__parent_node", Depid)
            ' The insert passes the department's own dn as @__dn. UpdatePeopleLdap instead
            ' prefixes it with "cn=" and the Uid, which does not exist yet at this point.
            Dim _dn As String = humanly.HumanlyUtility.GetDnByDepid(Depid)
            db.ParametersAdd("@__dn", _dn)
            ' The level is how many times EZFn.Matches finds "ou=" in the department dn. For
            ' "ou=Sales,ou=HQ,dc=corp" that is 2.
            db.ParametersAdd("@__sysdnlevel", Utility.EZFn.Matches(_dn, "ou=").Count)
            ' Goes through the Photo getter, so an object with no photo sends a single zero byte
            ' rather than Nothing.
            db.ParametersAdd("@__photo", Photo)
            db.ParametersAdd("@__id", Id)
            db.ParametersAdd("@__workid", Workid)
            db.ParametersAdd("@__name", Name)
            db.ParametersAdd("@__engname", EngName)
            db.ParametersAdd("@__roleclassid", RoleClassId)
            db.ParametersAdd("@__crkcod", CrkCode)
            db.ParametersAdd("@__empcode", EmpCode)
            db.ParametersAdd("@__postid", PostId)
            db.ParametersAdd("@__classset", Classset)
            db.ParametersAdd("@__overtimeset", OverTimeSet)
            db.ParametersAdd("@__ifcardfree", IfCardFree)
            db.ParametersAdd("@__reduceTime", ReduceTime)
            db.ParametersAdd("@__phoneExt", PhoneExt)
            db.ParametersAdd("@__avdaytype", AvdayType)
            db.ParametersAdd("@__worktime", WorkTime)
            db.ParametersAdd("@__emptime", EmpTime)
            db.ParametersAdd("@__militarytime", Militarytime)
            db.ParametersAdd("@__initialempdate", InitialempDate)
            db.ParametersAdd("@__arrdate", Arrdate)
            db.ParametersAdd("@__quitdate", Quitdate)
            db.ParametersAdd("@__email", Email)
            db.ParametersAdd("@__tel", Tel)
            db.ParametersAdd("@__birth", Birth)
            db.ParametersAdd("@__gender", Gender)
            db.ParametersAdd("@__marriage", Marriage)
            db.ParametersAdd("@__baddresscode", BAddressCode)
            db.ParametersAdd("@__baddress", BAddress)
            db.ParametersAdd("@__addresscode", AddressCode)
            db.ParametersAdd("@__address", Address)
            db.ParametersAdd("@__emgname", Emgname)
            db.ParametersAdd("@__emgtel", EmgTel)
            ' The Creater property is sent as @__admin; InitializeUpdateData fills it from
            ' cud.Admin.
            db.ParametersAdd("@__admin", Creater)
            db.ParametersAdd("@__haveinterrupt", Haveinterrupt)
            db.ParametersAdd("@__isSchedule", IsSchedule)
            db.ParametersAdd("@__monthlySalary", MonthlySalary)
            ' The insert sends the interruption XML through ParametersAddNtext, while
            ' UpdatePeopleLdap adds the same value with plain ParametersAdd.
            db.ParametersAddNtext("@__xml", InterruptPeriod)
            db.ParametersAdd("@__bankCode", BankCode)
            db.ParametersAdd("@__bankAccount", BankAccount)
            db.ParametersAdd("@__interruptBack", InterruptBack)
            ' DBInstanceName is sent as @__insSRC, the same name cud.InsSRC is read from when
            ' editing.
            db.ParametersAdd("@__insSRC", DBInstanceName)
            db.ParametersAdd("@__addProfession", AddProfession)
            db.ParametersAdd("@__point", Point)
            ' PortalGuid and MonthlySalary go only to the insert; UpdatePeopleLdap sends neither.
            db.ParametersAdd("@__portalGuid", PortalGuid)
            db.ParametersAdd("@__salary", Salary)
            db.ParametersAdd("@__cellPhone", CellPhone)

            db.ParametersAdd("@__pointUnit", PointUnit)
            ' The scalar result becomes Uid, so later calls on the same object (UpdatePeopleLdap,
            ' the card and delete methods) key on the new record without a reload.
            Uid = db.ExecuteScalar()
            Return Uid
        End Function

        ''' <summary>
        ''' Sets the three employment dates to TimeCalculate.NullDateTime so an unset date sends
        ''' that placeholder. Birth already has it from its field initializer.
        ''' </summary>
        Public Sub New()
            Arrdate = TimeCalculate.NullDateTime
            Quitdate = TimeCalculate.NullDateTime
            InitialempDate = TimeCalculate.NullDateTime
        End Sub

        ''' <summary>
        ''' Loads this object from an existing user's data before UpdatePeopleLdap. MonthlySalary
        ''' and InterruptPeriod are not copied, so they keep whatever this object already held.
        ''' </summary>
        Public Sub InitializeUpdateData(ByVal cud As dayoff.ClassUserData)
            ' Copying Uid is what lets UpdatePeopleLdap find the existing record; the other fields
            ' supply the values it writes back.
            Me.Uid = cud.Uid
            Me.Id = cud.Id
            Me.Workid = cud.WorkId
            Me.Depid = cud.Depid
            Me.Name = cud.Name
            Me.EngName = cud.EngName
            Me.RoleClassId = cud.RoleClassid
            Me.CrkCode = cud.CrkCode
            Me.EmpCode = cud.EmpCode
            Me.PostId = cud.Postid
            Me.Classset = cud.Classset
            Me.OverTimeSet = cud.OverTimeSet
            Me.IfCardFree = cud.IfCardFree
            Me.AvdayType = cud.AvdayType
            Me.WorkTime = cud.WorkTime
            Me.EmpTime = cud.Emptime
            Me.Militarytime = cud.Militarytime
            Me.ReduceTime = cud.ReduceTime
            Me.InitialempDate = cud.InitialempDate
            Me.Arrdate = cud.Arrdate
            Me.Quitdate = cud.Quitdate
            Me.Email = cud.Email
            Me.Tel = cud.Tel
            Me.PhoneExt = cud.PhoneExt
            Me.Birth = cud.Birth
            Me.Gender = cud.Gender
            Me.Marriage = cud.Marriage
            Me.BAddressCode = cud.BAddressCode
            Me.BAddress = cud.BAddress
            Me.AddressCode = cud.AddressCode
            Me.Address = cud.Address
            Me.Emgname = cud.EmgName
            Me.EmgTel = cud.EmgTel
            Me.Photo = cud.Photo
            ' The stored admin goes into Creater, which both write methods send as @__admin.
            Me.Creater = cud.Admin
            ' Forced to 0 whatever the source holds, like HasInterruptPeriod below. A caller that
            ' sets either flag must do so after this call.
            Me.HasUpload = 0
            Me.Haveinterrupt = cud.HaveinterruptValue
            Me.IsSchedule = cud.IsSchedule
            Me.HasInterruptPeriod = 0
            Me.BankCode = cud.BankCode
            Me.BankAccount = cud.BankAccount
            Me.InterruptBack = cud.InterruptBack
            ' InsSRC maps to DBInstanceName, which both write methods send back as @__insSRC.
            Me.DBInstanceName = cud.InsSRC
            Me.Point = cud.Point
            Me.PointUnit = cud.PointUnit
            Me.Salary = cud.Salary
            Me.CellPhone = cud.CellPhone
            Me.AddProfession = cud.AddProfession
            Me.Account = cud.Account
        End Sub

        ''' <summary>
        ''' Writes the current properties over the record identified by Uid with procedure
        ''' AccountObjRegistration_2. Uid must already be set, normally by InitializeUpdateData or
        ''' by InsertPeopleLdap on the same object. Besides the insert's fields it sends HasUpload,
        ''' HasInterruptPeriod and InterruptPeriodListXml.
        ''' </summary>
        Public Function UpdatePeopleLdap() As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.ApplyAccount.AccountObjRegistration_2]"
            db.ParametersAdd("@__uid", Uid)
            db.ParametersAdd("@__id", Id)
            db.ParametersAdd("@__workid", Workid)
            ' As in the insert, the department id goes to both @__parent_node and @__depid.
            db.ParametersAdd("@__parent_node", Depid)
            db.ParametersAdd("@__depid", Depid)
            Dim _dn As String = WELVALIA.CommonClass.humanly.HumanlyUtility.GetDnByDepid(Depid)
            ' For Uid 42 and department dn "ou=Sales,ou=HQ", @__dn becomes "cn=42,ou=Sales,ou=HQ".
            ' @__sysdnlevel is still counted on the department dn alone, giving 2.
            db.ParametersAdd("@__dn", "cn=" & Uid & "," & _dn)
            db.ParametersAdd("@__sysdnlevel", Utility.EZFn.Matches(_dn, "ou=").Count)
            db.ParametersAdd("@__name", Name)
            db.ParametersAdd("@__engname", EngName)
            db.ParametersAdd("@__roleclassid", RoleClassId)
            db.ParametersAdd("@__crkcod", CrkCode)
            db.ParametersAdd("@__empcode", EmpCode)
            db.ParametersAdd("@__postid", PostId)
            db.ParametersAdd("@__classset", Classset)
            db.ParametersAdd("@__overtimeset", OverTimeSet)
            db.ParametersAdd("@__ifcardfree", IfCardFree)
            db.ParametersAdd("@__avdaytype", AvdayType)
            db.ParametersAdd("@__worktime", WorkTime)
            db.ParametersAdd("@__emptime", EmpTime)
            db.ParametersAdd("@__militarytime", Militarytime)
            db.ParametersAdd("@__reduceTime", ReduceTime)
            db.ParametersAdd("@__initialempdate", InitialempDate)
            db.ParametersAdd("@__arrdate", Arrdate)
            db.ParametersAdd("@__quitdate", Quitdate)
            db.ParametersAdd("@__email", Email)
            db.ParametersAdd("@__tel", Tel)
            db.ParametersAdd("@__phoneExt", PhoneExt)
            db.ParametersAdd("@__birth", Birth)
            db.ParametersAdd("@__gender", Gender)
            db.ParametersAdd("@__marriage", Marriage)
            db.ParametersAdd("@__baddresscode", BAddressCode)
            db.ParametersAdd("@__baddress", BAddress)
            db.ParametersAdd("@__addresscode", AddressCode)
            db.ParametersAdd("@__address", Address)
            db.ParametersAdd("@__emgname", Emgname)
            db.ParametersAdd("@__emgtel", EmgTel)
            ' The getter supplies a one-byte array when no photo is held, just as in the insert.
            db.ParametersAdd("@__photo", Photo)
            db.ParametersAdd("@__admin", Creater)
            db.ParametersAdd("@__haveUpload", HasUpload)
            db.ParametersAdd("@__haveinterrupt", Haveinterrupt)
            db.ParametersAdd("@__isSchedule", IsSchedule)
            db.ParametersAdd("@__hasInterruptPeriod", HasInterruptPeriod)
            ' The interruption XML goes here as a plain parameter, unlike the ntext parameter in
            ' the insert.
            db.ParametersAdd("@__xml", InterruptPeriod)
            db.ParametersAdd("@__bankCode", BankCode)
            db.ParametersAdd("@__bankAccount", BankAccount)
            db.ParametersAdd("@__interruptBack", InterruptBack)
            db.ParametersAdd("@__insSRC", DBInstanceName)
            db.ParametersAdd("@__point", Point)
            db.ParametersAdd("@__addProfession", AddProfession)
            db.ParametersAdd("@__salary", Salary)
            db.ParametersAdd("@__cellPhone", CellPhone)
            ' InterruptPeriodListXml is read from the base object and is sent only by this method.
            db.ParametersAdd("@__xmlInterruptPeriodList", InterruptPeriodListXml)
            db.ParametersAdd("@__pointUnit", PointUnit)
            ' The trace lines repeat the parameters as "set @name=value" text for EZFn.DeBugWrite.
            ' Only some parameters are written, and it makes no database call.
            Utility.EZFn.DeBugWrite("set @__uid=" & Uid.ToString)
            Utility.EZFn.DeBugWrite("set @__id=" & Id)
            Utility.EZFn.DeBugWrite("set @__workid=" & Workid)
            Utility.EZFn.DeBugWrite("set @__parent_node=" & Depid.ToString)
            Utility.EZFn.DeBugWrite("set @__depid=" & Depid)
            Utility.EZFn.DeBugWrite("set @__dn=cn=" & Uid & "," & _dn)
            Utility.EZFn.DeBugWrite("set @__sysdnlevel=" & Utility.EZFn.Matches(_dn, "ou=").Count)
            Utility.EZFn.DeBugWrite("set @__name=" & Name)
            Utility.EZFn.DeBugWrite("set @__engname=" & EngName)
            Utility.EZFn.DeBugWrite("set @__roleclassid=" & RoleClassId)
            Utility.EZFn.DeBugWrite("set @__crkcod=" & CrkCode)
            Utility.EZFn.DeBugWrite("set @__empcode=" & EmpCode)
            Utility.EZFn.DeBugWrite("set @__postid=" & PostId)
            Utility.EZFn.DeBugWrite("set @__classset=" & Classset)
            Utility.EZFn.DeBugWrite("set @__overtimeset=" & OverTimeSet)
            Utility.EZFn.DeBugWrite("set @__ifcardfree=" & IfCardFree)
            Utility.EZFn.DeBugWrite("set @__avdaytype=" & AvdayType)
            Utility.EZFn.DeBugWrite("set @__worktime=" & WorkTime)
            Utility.EZFn.DeBugWrite("set @__militarytime=" & Militarytime)
            Utility.EZFn.DeBugWrite("set @__reduceTime=" & ReduceTime)
            Utility.EZFn.DeBugWrite("set @__initialempdate=" & InitialempDate)
            Utility.EZFn.DeBugWrite("set @__arrdate=" & Arrdate)
            Utility.EZFn.DeBugWrite("set @__quitdate=" & Quitdate)
            Utility.EZFn.DeBugWrite("set @__email=" & Email)
            Utility.EZFn.DeBugWrite("set @__tel=" & Tel)
            Utility.EZFn.DeBugWrite("set @__phoneExt=" & PhoneExt)
            Utility.EZFn.DeBugWrite("set @__birth=" & Birth)
            Utility.EZFn.DeBugWrite("set @__gender=" & Gender)
            Utility.EZFn.DeBugWrite("set @__marriage=" & Marriage)
            Utility.EZFn.DeBugWrite("set @__baddresscode=" & BAddressCode)
            Utility.EZFn.DeBugWrite("set @__baddress=" & BAddress)
            Utility.EZFn.DeBugWrite("set @__addresscode=" & AddressCode)
            Utility.EZFn.DeBugWrite("set @__address=" & Address)
            Utility.EZFn.DeBugWrite("set @__emgname=" & Emgname)
            Utility.EZFn.DeBugWrite("set @__emgtel=" & EmgTel)
            ' The photo is traced as the fixed word "photo" rather than its bytes.
            Utility.EZFn.DeBugWrite("set @__photo=photo")
            Utility.EZFn.DeBugWrite("set @__admin=" & Creater)
            Utility.EZFn.DeBugWrite("set @__haveUpload=" & HasUpload)
            Utility.EZFn.DeBugWrite("set @__haveinterrupt=" & Haveinterrupt)
            Utility.EZFn.DeBugWrite("set @__isSchedule=" & IsSchedule)
            Utility.EZFn.DeBugWrite("set @__hasInterruptPeriod=" & HasInterruptPeriod)
            Utility.EZFn.DeBugWrite("set @__xml=" & InterruptPeriod)
            Utility.EZFn.DeBugWrite("set @__bankCode=" & BankCode)
            Utility.EZFn.DeBugWrite("set @__bankAccount=" & BankAccount)
            Utility.EZFn.DeBugWrite("set @__interruptBack=" & InterruptBack)
            Utility.EZFn.DeBugWrite("set @__insSRC=" & DBInstanceName)
            Utility.EZFn.DeBugWrite("set @__point=" & Point)
            Utility.EZFn.DeBugWrite("set @__addProfession=" & AddProfession)
            ' ExecuteNonQuery is used because no result is read back. The Uid returned is the one
            ' the caller set, unchanged.
            db.ExecuteNonQuery()
            Return Uid
        End Function

        Public Function DeleteCardAccount() As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.humanly.emp_account_retrieve_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__eipea_uid", Uid)
            db.ExecuteNonQuery()
        End Function

        ''' <summary>
        ''' Works through the "WELVALIA" command and keys on Uid. Uid must be set before the call.
        ''' </summary>
        Public Sub DisableEmpAccount()
            Dim db As GenericDb = GenericDb.GetDbInstance
            db = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.registration.InsertRegister_15]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", Uid)
            db.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Keys on Uid through the "WELVALIA" command. The overload below keys on the id number through
        ''' a different command.
        ''' </summary>
        Public Sub DeleteEmpAccount()
            Dim db As GenericDb = GenericDb.GetDbInstance
            db = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.registration.InsertRegister_16]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", Uid)
            db.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' This overload keys on the id number passed in, not on Uid, and opens its command with
        ''' the name "Registration" rather than "WELVALIA". No property of the object is read.
        ''' </summary>
        Public Sub DeleteEmpAccount(ByVal Idno As String)
            Dim db As GenericDb = GenericDb.GetDbInstance
            db = GenericDb.GetDbInstance()
            db.NewCommand("Registration")
            db.CommandText = "[WELVALIA.registration.InsertRegister_12]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__id", Idno)
            db.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Creates a card account on the "dcard" command from Id, Uid, Name and Arrdate. User type,
        ''' active and admin are sent as the fixed value 1.
        ''' </summary>
        Public Function InsertCardAccount() As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("dcard")
            db.CommandText = "[WELVALIA.humanly.CardAccount.CardAccount_edit_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__crdca_idno", Id)
            db.ParametersAdd("@__crdca_uid", Uid)
            ' The card id comes from GetCardid, as in InsertBatchCardAccount. An Id shorter than
            ' two characters throws ArgumentOutOfRangeException.
            db.ParametersAdd("@__crdca_cardid", GetCardid(Id))
            db.ParametersAdd("@__crdca_name", Name)
            ' Department name, title and phone are sent empty here; InsertBatchCardAccount sends
            ' Tel as the phone.
            db.ParametersAdd("@__crdca_depname", "")
            db.ParametersAdd("@__crdca_title", "")
            db.ParametersAdd("@__crdca_phone", "")
            db.ParametersAdd("@__crdca_usertype", 1)
            db.ParametersAdd("@__crdca_sdate", Arrdate)
            ' The card's validity starts on Arrdate and ends 20 years later by AddYears. A
            ' February 29 start ends on February 28 when the end year is not a leap year.
            db.ParametersAdd("@__crdca_edate", Arrdate.AddYears(20))
            db.ParametersAdd("@__crdca_active", 1)
            db.ParametersAdd("@__crdca_admin", 1)
            db.ExecuteScalar()
        End Function

        ''' <summary>
        ''' Creates or replaces a card account for batch loading. Unlike InsertCardAccount, it sends
        ''' PostId and Tel.
        ''' </summary>
        Public Function InsertBatchCardAccount() As Integer
            ' Uses the "dcard" command like InsertCardAccount. It has the same 20-year window from
            ' Arrdate and no usertype or active parameter.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("dcard")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.humanly.CardAccount.CardAccount_batch_2]"
            db.ParametersAdd("@__crdca_idno", Id)
            db.ParametersAdd("@__crdca_uid", Uid)
            ' Like InsertCardAccount, this throws ArgumentOutOfRangeException when Id is too short
            ' for the branch GetCardid takes.
            db.ParametersAdd("@__crdca_cardid", GetCardid(Id))
            db.ParametersAdd("@__crdca_name", Name)
            db.ParametersAdd("@__crdca_depname", "")
            db.ParametersAdd("@__crdca_title", "")
            db.ParametersAdd("@__crdca_postid", PostId)
            db.ParametersAdd("@__crdca_phone", Tel)
            db.ParametersAdd("@__crdca_sdate", Arrdate)
            db.ParametersAdd("@__crdca_edate", Arrdate.AddYears(20))
            db.ParametersAdd("@__crdca_admin", 1)
            ' @__repeat and @__exit always get the fixed strings "replace" and "disable"; no
            ' property feeds them.
            db.ParametersAdd("@__repeat", "replace")
            db.ParametersAdd("@__exit", "disable")
            db.ExecuteScalar()
        End Function

        ''' <summary>
        ''' Builds a card id from an id number by checking its second character. A Nothing id throws
        ''' NullReferenceException.
        ''' </summary>
        Public Function GetCardid(ByVal id As String) As String
            ' A digit in the second character keeps everything after the first character. For
            ' "A123456789" the result is "123456789".
            If IsNumeric(id.Substring(1, 1)) Then
                Return id.Substring(1)
            Else
                ' Otherwise it takes the 8 characters from the third onward and pads them to 9
                ' with "0". For "AB12345678" that is "12345678", then "123456780". An id shorter
                ' than 10 characters throws here.
                Return id.Substring(2, 8).PadRight(9, "0"c)
            End If
        End Function

        ''' <summary>
        ''' Reads and writes PrivIsUpdateDepid, which starts as True.
        ''' </summary>
        Public Property IsUpdateDepid As Boolean
            Get
                Return PrivIsUpdateDepid
            End Get
            Set(ByVal value As Boolean)
                PrivIsUpdateDepid = value
            End Set
        End Property

        Public Property Gender() As String
            Get
                Return PrivGender
            End Get
            Set(ByVal value As String)
                PrivGender = value
            End Set
        End Property

        Public Property CrdCaId() As String
            Get
                Return PrivCrdcaId
            End Get
            Set(ByVal value As String)
                PrivCrdcaId = value
            End Set
        End Property

        Public Property CrkCode() As Integer
            Get
                Return PrivCrkCode
            End Get
            Set(ByVal value As Integer)
                PrivCrkCode = value
            End Set
        End Property

        Public Property OverTimeSet() As Integer
            Get
                Return PrivOverTimeSet
            End Get
            Set(ByVal value As Integer)
                PrivOverTimeSet = value
            End Set
        End Property

        Public Property InitialempDate() As Date
            Get
                Return PrivInitialempDate
            End Get
            Set(ByVal value As Date)
                PrivInitialempDate = value
            End Set
        End Property

        Public Property InterruptBack() As String
            Get
                Return PrivInterruptBack
            End Get
            Set(ByVal value As String)
                PrivInterruptBack = value
            End Set
        End Property

        Public Property IsSchedule() As String
            Get
                Return PrivIsSchedule
            End Get
            Set(ByVal value As String)
                PrivIsSchedule = value
            End Set
        End Property

        Public Property Haveinterrupt() As String
            Get
                Return PrivHaveinterrupt
            End Get
            Set(ByVal value As String)
                PrivHaveinterrupt = value
            End Set
        End Property

        ''' <summary>
        ''' Set this to the XML to store; the default "&lt;root&gt;&lt;/root&gt;" stands for no
        ''' periods.
        ''' </summary>
        Public Property InterruptPeriod() As String
            Get
                Return PrivInterruptPeriod
            End Get
            Set(ByVal value As String)
                PrivInterruptPeriod = value
            End Set
        End Property

        Public Property Militarytime() As Integer
            Get
                Return PrivMilitarytime
            End Get
            Set(ByVal value As Integer)
                PrivMilitarytime = value
            End Set
        End Property

        Public Property EmpTime() As Integer
            Get
                Return PrivEmpTime
            End Get
            Set(ByVal value As Integer)
                PrivEmpTime = value
            End Set
        End Property

        Public Property WorkTime() As Integer
            Get
                Return PrivWorktime
            End Get
            Set(ByVal value As Integer)
                PrivWorktime = value
            End Set
        End Property

        Public Property AvdayType() As Integer
            Get
                Return PrivAvdaytype
            End Get
            Set(ByVal value As Integer)
                PrivAvdaytype = value
            End Set
        End Property

        Public Property ReduceTime() As Integer
            Get
                Return PrivReduceTime
            End Get
            Set(ByVal value As Integer)
                PrivReduceTime = value
            End Set
        End Property

        Public Property IfCardFree() As Integer
            Get
                Return PrivIfCardFree
            End Get
            Set(ByVal value As Integer)
                PrivIfCardFree = value
            End Set
        End Property

        Public Property Classset() As Integer
            Get
                Return PrivClassset
            End Get
            Set(ByVal value As Integer)
                PrivClassset = value
            End Set
        End Property

        Public Property HasUpload() As Integer
            Get
                Return PrivHasUpload
            End Get
            Set(ByVal value As Integer)
                PrivHasUpload = value
            End Set
        End Property

        Public Property HasInterruptPeriod() As Integer
            Get
                Return PrivHasInterruptPeriod
            End Get
            Set(ByVal value As Integer)
                PrivHasInterruptPeriod = value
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

        ''' <summary>
        ''' Never returns Nothing. When no photo is held, each get returns a new one-element array
        ''' holding 0, since Dim emptyPhoto(0) declares an upper bound of 0. Setting Nothing is
        ''' allowed and reads back as that one-byte array.
        ''' </summary>
        Public Property Photo() As Byte()
            Get
                If PrivPhoto IsNot Nothing Then
                    Return PrivPhoto
                Else
                    Dim emptyPhoto(0) As Byte
                    Return emptyPhoto
                End If
            End Get
            Set(ByVal value As Byte())
                PrivPhoto = value
            End Set
        End Property

        Public Property RoleClassId() As Integer
            Get
                Return PrivRoleClassId
            End Get
            Set(ByVal value As Integer)
                PrivRoleClassId = value
            End Set
        End Property

        Public Property BankCode() As Integer
            Get
                Return PrivBankCode
            End Get
            Set(ByVal value As Integer)
                PrivBankCode = value
            End Set
        End Property

        Public Property BankAccount() As String
            Get
                Return PrivBankAccount
            End Get
            Set(ByVal value As String)
                PrivBankAccount = value
            End Set
        End Property

        Public Property Workid() As String
            Get
                Return PrivWorkid
            End Get
            Set(ByVal value As String)
                PrivWorkid = value
            End Set
        End Property

        Public Property Marriage() As String
            Get
                Return PrivMarriage
            End Get
            Set(ByVal value As String)
                PrivMarriage = value
            End Set
        End Property

        Public Property EngName() As String
            Get
                Return PrivEngname
            End Get
            Set(ByVal value As String)
                PrivEngname = value
            End Set
        End Property

        Public Property PhoneExt() As String
            Get
                Return PrivPhoneExt
            End Get
            Set(ByVal value As String)
                PrivPhoneExt = value
            End Set
        End Property

        Public Property Point() As Integer
            Get
                Return PrivPoint
            End Get
            Set(ByVal value As Integer)
                PrivPoint = value
            End Set
        End Property

        Public Property PointUnit() As Integer
            Get
                Return PrivPointUnit
            End Get
            Set(ByVal value As Integer)
                PrivPointUnit = value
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

        Public Property Address() As String
            Get
                Return PrivAddress
            End Get
            Set(ByVal value As String)
                PrivAddress = value
            End Set
        End Property

        Public Property AddressCode() As String
            Get
                Return PrivAddressCode
            End Get
            Set(ByVal value As String)
                PrivAddressCode = value
            End Set
        End Property

        Public Property BAddress() As String
            Get
                Return PrivBAddress
            End Get
            Set(ByVal value As String)
                PrivBAddress = value
            End Set
        End Property

        Public Property BAddressCode() As String
            Get
                Return PrivBAddressCode
            End Get
            Set(ByVal value As String)
                PrivBAddressCode = value
            End Set
        End Property

        Public Property Emgname() As String
            Get
                Return PrivEmgname
            End Get
            Set(ByVal value As String)
                PrivEmgname = value
            End Set
        End Property

        ''' <summary>
        ''' Starts at TimeCalculate.NullDateTime through PriBirth. Note the field is spelled
        ''' PriBirth, not PrivBirth like the others.
        ''' </summary>
        Public Property Birth() As DateTime
            Get
                Return PriBirth
            End Get
            Set(ByVal value As DateTime)
                PriBirth = value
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
        ''' <summary>
        ''' Starts at 0 from PrivIfOvertimeFormFree.
        ''' </summary>
        Public Property IfOvertimeFormFree() As Integer
            Get
                Return PrivIfOvertimeFormFree
            End Get
            Set(ByVal value As Integer)
                PrivIfOvertimeFormFree = value
            End Set
        End Property

    End Class
End Namespace
