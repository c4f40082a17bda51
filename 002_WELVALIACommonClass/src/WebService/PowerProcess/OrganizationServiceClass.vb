' Declares the XML-serializable records the organization service returns for users, roles and
' units, plus a factory that hands out the service client. The three records are plain
' field-and-property bags whose attributes steer XmlSerializer: strings are nillable, arrays
' repeat as sibling elements, and each value-type member has a Specified companion.
' OrganizationServiceClass loads the concrete OrganizationServiceBase from another assembly by
' type name, points it at the URL from application settings and caches it per URL. Callers then
' invoke the Do methods on that shared instance.
Imports System.Web.Services
Imports System.Web.Services.WebService
Namespace WebService.PowerProcess

#Region "Helper"
    ''' <summary>
    ''' XmlType puts the type and its elements in the service's xsd namespace, and XmlSerializer
    ''' matches incoming elements by both name and namespace.
    ''' </summary>
    <Serializable(), System.ComponentModel.DesignerCategory("code"), _
     Xml.Serialization.XmlType(Namespace:="http://webService.powerProcess.aboveE.com/xsd"), _
     System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.5420"), _
     System.Diagnostics.DebuggerStepThrough()> _
    Public Class UserInfo

        ''' <summary>
        ''' Backing fields hold the values XmlSerializer reads and writes through the public
        ''' properties below, and the properties add no checks.
        ''' </summary>
        Private activeField As Boolean

        ''' <summary>
        ''' Starts False, so a UserInfo built in code sends no active element until activeSpecified
        ''' is set.
        ''' </summary>
        Private activeFieldSpecified As Boolean

        Private customAttributesField() As NameValue

        Private delegatedAgentField() As String

        Private emailField As String

        Private idField As String

        Private loginIdField As String

        Private mobilePhoneField As String

        Private nameField As String

        Private primaryRoleField As String

        Private primaryRoleNameField As String

        Private unitField As String

        Private unitNameField As String

        Private workZoneField As String

        ''' <summary>
        ''' A Boolean cannot be Nothing, so absence is tracked in activeSpecified instead. When
        ''' serializing, active is written only while that flag is True.
        ''' </summary>
        Public Property active() As Boolean
            Get
                Return Me.activeField
            End Get
            Set(ByVal value As Boolean)
                Me.activeField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps the flag itself out of the XML. XmlSerializer still links it to active
        ''' by the xxxSpecified naming rule and sets it True when it reads an active element.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> _
        Public Property activeSpecified() As Boolean
            Get
                Return Me.activeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.activeFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' With no array wrapper, each NameValue is written as its own customAttributes element
        ''' beside the other members, and repeated elements are gathered back into the array on
        ''' read.
        ''' </summary>
        <Xml.Serialization.XmlElement("customAttributes", IsNullable:=True)> _
        Public Property customAttributes() As NameValue()
            Get
                Return Me.customAttributesField
            End Get
            Set(ByVal value As NameValue())
                Me.customAttributesField = value
            End Set
        End Property

        ''' <summary>
        ''' The same flattening applies to strings: three agents become three delegatedAgent
        ''' elements, and IsNullable lets a Nothing item be written as a nil element.
        ''' </summary>
        <Xml.Serialization.XmlElement("delegatedAgent", IsNullable:=True)> _
        Public Property delegatedAgent() As String()
            Get
                Return Me.delegatedAgentField
            End Get
            Set(ByVal value As String())
                Me.delegatedAgentField = value
            End Set
        End Property

        ''' <summary>
        ''' IsNullable makes a Nothing email appear as an empty element marked xsi:nil instead of
        ''' being left out. Reading such an element gives Nothing back.
        ''' </summary>
        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property email() As String
            Get
                Return Me.emailField
            End Get
            Set(ByVal value As String)
                Me.emailField = value
            End Set
        End Property

        ''' <summary>
        ''' Like the other nillable strings, an id sent as nil comes back as Nothing, not as an
        ''' empty string.
        ''' </summary>
        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property id() As String
            Get
                Return Me.idField
            End Get
            Set(ByVal value As String)
                Me.idField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property loginId() As String
            Get
                Return Me.loginIdField
            End Get
            Set(ByVal value As String)
                Me.loginIdField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property mobilePhone() As String
            Get
                Return Me.mobilePhoneField
            End Get
            Set(ByVal value As String)
                Me.mobilePhoneField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set(ByVal value As String)
                Me.nameField = value
            End Set
        End Property

        ''' <summary>
        ''' primaryRole and primaryRoleName are separate elements, and the serializer links nothing
        ''' between them, so a reply may fill one and leave the other Nothing. The same holds for
        ''' unit and unitName.
        ''' </summary>
        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property primaryRole() As String
            Get
                Return Me.primaryRoleField
            End Get
            Set(ByVal value As String)
                Me.primaryRoleField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property primaryRoleName() As String
            Get
                Return Me.primaryRoleNameField
            End Get
            Set(ByVal value As String)
                Me.primaryRoleNameField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property unit() As String
            Get
                Return Me.unitField
            End Get
            Set(ByVal value As String)
                Me.unitField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property unitName() As String
            Get
                Return Me.unitNameField
            End Get
            Set(ByVal value As String)
                Me.unitNameField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property workZone() As String
            Get
                Return Me.workZoneField
            End Get
            Set(ByVal value As String)
                Me.workZoneField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Uses the same attribute pattern as UserInfo. Five value-type members, businessAdmin,
    ''' orgAdmin, roleLevel, superAdmin and systemAdmin, each have their own Specified flag.
    ''' </summary>
    <Serializable(), System.ComponentModel.DesignerCategory("code"), _
     Xml.Serialization.XmlType(Namespace:="http://webService.powerProcess.aboveE.com/xsd"), _
     System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.5420"), _
     System.Diagnostics.DebuggerStepThrough()> _
    Public Class RoleInfo

        Private businessAdminField As Boolean

        ''' <summary>
        ''' These Specified fields all start False, so a RoleInfo built in code leaves every admin
        ''' flag and roleLevel out of its XML until the matching flag is set.
        ''' </summary>
        Private businessAdminFieldSpecified As Boolean

        Private customAttributesField() As NameValue

        Private idField As String

        Private nameField As String

        Private orgAdminField As Boolean

        Private orgAdminFieldSpecified As Boolean

        Private parentRoleField As String

        Private positionField As String

        Private roleLevelField As Integer

        Private roleLevelFieldSpecified As Boolean

        Private superAdminField As Boolean

        Private superAdminFieldSpecified As Boolean

        Private systemAdminField As Boolean

        Private systemAdminFieldSpecified As Boolean

        Private unitField As String

        Private unitNameField As String

        Private workZoneField As String

        ''' <summary>
        ''' Each admin flag is independent, and the class enforces no link between businessAdmin,
        ''' orgAdmin, superAdmin and systemAdmin.
        ''' </summary>
        Public Property businessAdmin() As Boolean
            Get
                Return Me.businessAdminField
            End Get
            Set(ByVal value As Boolean)
                Me.businessAdminField = value
            End Set
        End Property

        <Xml.Serialization.XmlIgnore()> _
        Public Property businessAdminSpecified() As Boolean
            Get
                Return Me.businessAdminFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.businessAdminFieldSpecified = value
            End Set
        End Property

        <Xml.Serialization.XmlElement("customAttributes", IsNullable:=True)> _
        Public Property customAttributes() As NameValue()
            Get
                Return Me.customAttributesField
            End Get
            Set(ByVal value As NameValue())
                Me.customAttributesField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property id() As String
            Get
                Return Me.idField
            End Get
            Set(ByVal value As String)
                Me.idField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set(ByVal value As String)
                Me.nameField = value
            End Set
        End Property

        Public Property orgAdmin() As Boolean
            Get
                Return Me.orgAdminField
            End Get
            Set(ByVal value As Boolean)
                Me.orgAdminField = value
            End Set
        End Property

        <Xml.Serialization.XmlIgnore()> _
        Public Property orgAdminSpecified() As Boolean
            Get
                Return Me.orgAdminFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.orgAdminFieldSpecified = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property parentRole() As String
            Get
                Return Me.parentRoleField
            End Get
            Set(ByVal value As String)
                Me.parentRoleField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property position() As String
            Get
                Return Me.positionField
            End Get
            Set(ByVal value As String)
                Me.positionField = value
            End Set
        End Property

        ''' <summary>
        ''' An absent roleLevel reads as 0 with roleLevelSpecified False, while an explicit
        ''' roleLevel element holding 0 gives 0 with the flag True. Check the flag before trusting a
        ''' 0.
        ''' </summary>
        Public Property roleLevel() As Integer
            Get
                Return Me.roleLevelField
            End Get
            Set(ByVal value As Integer)
                Me.roleLevelField = value
            End Set
        End Property

        ''' <summary>
        ''' Set this False before serializing to leave roleLevel out of the request entirely.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> _
        Public Property roleLevelSpecified() As Boolean
            Get
                Return Me.roleLevelFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.roleLevelFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' Like the other flags, superAdmin is sent only when its Specified companion is True, so a
        ''' True value with the flag False is dropped from the XML.
        ''' </summary>
        Public Property superAdmin() As Boolean
            Get
                Return Me.superAdminField
            End Get
            Set(ByVal value As Boolean)
                Me.superAdminField = value
            End Set
        End Property

        <Xml.Serialization.XmlIgnore()> _
        Public Property superAdminSpecified() As Boolean
            Get
                Return Me.superAdminFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.superAdminFieldSpecified = value
            End Set
        End Property

        Public Property systemAdmin() As Boolean
            Get
                Return Me.systemAdminField
            End Get
            Set(ByVal value As Boolean)
                Me.systemAdminField = value
            End Set
        End Property

        <Xml.Serialization.XmlIgnore()> _
        Public Property systemAdminSpecified() As Boolean
            Get
                Return Me.systemAdminFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.systemAdminFieldSpecified = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property unit() As String
            Get
                Return Me.unitField
            End Get
            Set(ByVal value As String)
                Me.unitField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property unitName() As String
            Get
                Return Me.unitNameField
            End Get
            Set(ByVal value As String)
                Me.unitNameField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property workZone() As String
            Get
                Return Me.workZoneField
            End Get
            Set(ByVal value As String)
                Me.workZoneField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Describes a unit with one value-type member, unitLevel, whose presence is tracked by
    ''' unitLevelSpecified. Every string member is nillable.
    ''' </summary>
    <Serializable(), System.ComponentModel.DesignerCategory("code"), _
     Xml.Serialization.XmlType(Namespace:="http://webService.powerProcess.aboveE.com/xsd"), _
     System.CodeDom.Compiler.GeneratedCode("System.Xml", "2.0.50727.5420"), _
     System.Diagnostics.DebuggerStepThrough()> _
    Public Class UnitInfo

        Private customAttributesField() As NameValue

        Private idField As String

        Private nameField As String

        Private organizationField As String

        Private organizationNameField As String

        Private parentUnitField As String

        Private parentUnitNameField As String

        Private unitDispatcherField As String

        ''' <summary>
        ''' Stays 0 until assigned or read from XML.
        ''' </summary>
        Private unitLevelField As Integer

        ''' <summary>
        ''' Starts False, so a freshly built UnitInfo sends no unitLevel element.
        ''' </summary>
        Private unitLevelFieldSpecified As Boolean

        Private unitManagerField As String

        Private workZoneField As String

        <Xml.Serialization.XmlElement("customAttributes", IsNullable:=True)> _
        Public Property customAttributes() As NameValue()
            Get
                Return Me.customAttributesField
            End Get
            Set(ByVal value As NameValue())
                Me.customAttributesField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property id() As String
            Get
                Return Me.idField
            End Get
            Set(ByVal value As String)
                Me.idField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set(ByVal value As String)
                Me.nameField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property organization() As String
            Get
                Return Me.organizationField
            End Get
            Set(ByVal value As String)
                Me.organizationField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property organizationName() As String
            Get
                Return Me.organizationNameField
            End Get
            Set(ByVal value As String)
                Me.organizationNameField = value
            End Set
        End Property

        ''' <summary>
        ''' parentUnit and parentUnitName are filled independently, and nothing here checks that the
        ''' name matches the ID.
        ''' </summary>
        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property parentUnit() As String
            Get
                Return Me.parentUnitField
            End Get
            Set(ByVal value As String)
                Me.parentUnitField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property parentUnitName() As String
            Get
                Return Me.parentUnitNameField
            End Get
            Set(ByVal value As String)
                Me.parentUnitNameField = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property unitDispatcher() As String
            Get
                Return Me.unitDispatcherField
            End Get
            Set(ByVal value As String)
                Me.unitDispatcherField = value
            End Set
        End Property

        ''' <summary>
        ''' Written to XML only while unitLevelSpecified is True, so setting unitLevel alone is not
        ''' enough when building a UnitInfo to send.
        ''' </summary>
        Public Property unitLevel() As Integer
            Get
                Return Me.unitLevelField
            End Get
            Set(ByVal value As Integer)
                Me.unitLevelField = value
            End Set
        End Property

        <Xml.Serialization.XmlIgnore()> _
        Public Property unitLevelSpecified() As Boolean
            Get
                Return Me.unitLevelFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.unitLevelFieldSpecified = value
            End Set
        End Property

        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property unitManager() As String
            Get
                Return Me.unitManagerField
            End Get
            Set(ByVal value As String)
                Me.unitManagerField = value
            End Set
        End Property

        ''' <summary>
        ''' workZone appears on all three records as an independent nillable string, and nothing
        ''' here relates the values across them.
        ''' </summary>
        <Xml.Serialization.XmlElement(IsNullable:=True)> _
        Public Property workZone() As String
            Get
                Return Me.workZoneField
            End Get
            Set(ByVal value As String)
                Me.workZoneField = value
            End Set
        End Property
    End Class

#End Region

    Public Class OrganizationServiceClass
        ''' <summary>
        ''' Holds one client per service URL. The dictionary is also the lock object for
        ''' GetInstance.
        ''' </summary>
        Private Shared AsmDictionary As New Dictionary(Of String, OrganizationServiceBase)

        ''' <summary>
        ''' Takes no URL argument: the key is always the configured BPMOrganizationServiceURL, read
        ''' afresh at each use.
        ''' </summary>
        Public Shared Function GetInstance() As OrganizationServiceBase

            SyncLock AsmDictionary
            ' If the setting changes, the new value misses the cache and a second client is built,
            ' while the old one stays in the dictionary. A Nothing URL would make ContainsKey
            ' throw ArgumentNullException.
            If Not AsmDictionary.ContainsKey(BPMOrganizationServiceURL) Then
                Dim asmName As String = "WSPowerProcess"
                Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.Load(asmName)
                ' The created object must derive from OrganizationServiceBase. A missing type
                ' yields Nothing, and SetUrl then fails.
                Dim t As OrganizationServiceBase = asm.CreateInstance("WELVALIA.WebService.PowerProcess.WSPowerProcess.OrganizationServiceClass")
                ' SetUrl is called once, before caching, so every caller shares a client already
                ' pointed at the configured address.
                t.SetUrl(BPMOrganizationServiceURL)

                AsmDictionary.Add(BPMOrganizationServiceURL, t)
            End If

            ' Returns the cached instance, either just added or from an earlier call, while still
            ' holding the lock.
            Return AsmDictionary.Item(BPMOrganizationServiceURL)
            End SyncLock

        End Function
        ''' <summary>
        ''' Read through Param.Current.Application on every access rather than cached, so
        ''' GetInstance always sees the current value.
        ''' </summary>
        Public Shared ReadOnly Property BPMOrganizationServiceURL As String
            Get
                Return Param.Current.Application("ApplBasePage.BPMOrganizationServiceURL")
            End Get
        End Property

    End Class

End Namespace
