' Defines a service base class whose overridable methods stand for the operations of a process
' engine, plus the XML-serializable classes those methods take and return. The methods are
' starting and terminating a process, checking work out and in, finding instances and work, adding
' users to tasks, and unclaiming work. A subclass overrides the methods it serves; the base bodies
' only return Nothing or do nothing. WorkInfo is the central record: DoCheckOut returns one and
' DoCheckIn takes one back. It nests TaskEntryInfo, NameValue and [Option] values, while
' DynamicTaskInfo, ProcessInstanceInfo and the two request classes carry the other calls. Every
' optional value-type member is paired with an XmlIgnore'd "Specified" flag that XmlSerializer
' reads to decide whether the element exists.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml

Namespace WebService.PowerProcess

''' <summary>
''' Derives from WebServiceBase and holds no state of its own. Each operation is Overridable with a
''' do-nothing or Nothing-returning body, so a subclass can override only the operations it needs
''' and inherit harmless defaults for the rest. The parameter names, including eingine_host, are
''' kept exactly as they appear.
''' </summary>
Public Class PowerProcessServiceBase
    Inherits WebServiceBase

    ''' <summary>
    ''' Takes the process definition, instance name and description, document, priority and user
    ''' identifiers, plus process data as NameValue pairs. It returns a String result. priority is
    ''' an Integer value type that cannot be Nothing, so prioritySpecified travels beside it to say
    ''' whether a priority was actually supplied; treat priority as meaningful only when
    ''' prioritySpecified is True.
    ''' </summary>
    Public Overridable Function DoStartProcess(ByVal eingine_host As String, ByVal defName As String, ByVal iName As String, ByVal iDesc As String, ByVal documentID As String, ByVal priority As Integer, ByVal prioritySpecified As Boolean, ByVal userID As String, ByVal userRoleID As String, ByVal agentUserID As String, ByVal piData() As NameValue) As String
        ' As written, c is never assigned, so the base body yields Nothing to its caller.
        Dim c As String
        Return c
    End Function

    ''' <summary>
    ''' Receives the whole terminateProcess request object, which holds engine_host, pid and userID,
    ''' instead of separate parameters. The base body has no effect.
    ''' </summary>
    Public Overridable Sub DoTerminateProcess(ByVal terminateProcess1 As terminateProcess)

    End Sub

    ''' <summary>
    ''' Identifies one piece of work by host, work ID and task ID, along with the owner and executor
    ''' user IDs. It returns the WorkInfo that a caller is expected to edit and later pass to
    ''' DoCheckIn. In the base, c is never assigned, so Nothing is returned.
    ''' </summary>
    Public Overridable Function DoCheckOut(ByVal engine_host As String, ByVal workID As String, ByVal taskID As String, ByVal ownerID As String, ByVal executorID As String) As WorkInfo
        Dim c As WorkInfo
        Return c
    End Function

    ''' <summary>
    ''' Results come back through the ByRef parameters [return] and returnSpecified rather than
    ''' through a function result; the brackets let the VB keyword Return serve as a parameter name.
    ''' The base body never writes to them, so a caller sees whatever values it passed in. An
    ''' override should set returnSpecified to True whenever it sets [return].
    ''' </summary>
    Public Overridable Sub DoCheckIn(ByVal info As WorkInfo, ByRef [return] As Boolean, ByRef returnSpecified As Boolean)

    End Sub

    ''' <summary>
    ''' Takes both an instanceID and a documentID, so an override can locate the instance from
    ''' either one. The base returns Nothing, which callers must be ready to handle as "not found".
    ''' </summary>
    Public Overridable Function DoFindTopInstance(ByVal engine_host As String, ByVal instanceID As String, ByVal documentID As String) As ProcessInstanceInfo
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up a single WorkInfo by host and work ID. The base returns Nothing, so callers must
    ''' check for Nothing before reading any member.
    ''' </summary>
    Public Overridable Function DoFindWorkInfo(ByVal engine_host As String, ByVal workID As String) As WorkInfo
        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts an array of DynamicTaskInfo requests and returns an array of the same type. An
    ''' override can therefore report status and errorMessage for each entry. The base returns
    ''' Nothing rather than an empty array, so callers must test for Nothing before looping.
    ''' </summary>
    Public Overridable Function DoAddUserToTask(ByVal eingine_host As String, ByVal tasks() As DynamicTaskInfo) As DynamicTaskInfo()
        Return Nothing
    End Function

    ''' <summary>
    ''' Like DoTerminateProcess, this takes a single request object (unclaim) holding engine_host,
    ''' workID and userID. The base body has no effect.
    ''' </summary>
    Public Overridable Sub DoUnclaim(ByVal unclaim1 As unclaim)

    End Sub

End Class

''' <summary>
''' Describes one request to add users to a task: the target workID, the users in simpleUsers, and
''' the authorization and comment to apply. status and errorMessage hold the outcome. The attributes
''' give XML mapping in the data-type namespace, mark the class [Serializable] for runtime
''' serialization, make the debugger step over its accessors, and open it in code view.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"), System.SerializableAttribute(), System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code"), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webService.powerProcess.aboveE.com/xsd")> _
Public Class DynamicTaskInfo

    Private commentForAddedUserField As String

    Private errorMessageField As String

    Private executorInfoField As String

    Private newUserAuthField As String

    ''' <summary>
    ''' Backing array for simpleUsers. It stays Nothing until it is assigned, so readers must test
    ''' it before taking its Length.
    ''' </summary>
    Private simpleUsersField() As SimpleUserInfo

    Private statusField As Boolean

    ''' <summary>
    ''' Presence flag for statusField. A Boolean cannot be Nothing, so this flag is the only record
    ''' of whether a status element was actually received or should be sent.
    ''' </summary>
    Private statusFieldSpecified As Boolean

    Private workIDField As String

    ''' <summary>
    ''' IsNullable:=True makes XmlSerializer write a Nothing value as an element marked nil rather
    ''' than dropping the element, so the receiver can tell an explicit nil from an absent element.
    ''' The same rule applies to every String property in this file that carries this attribute.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property commentForAddedUser() As String
        Get
            Return Me.commentForAddedUserField
        End Get
        Set(ByVal value As String)
            Me.commentForAddedUserField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property errorMessage() As String
        Get
            Return Me.errorMessageField
        End Get
        Set(ByVal value As String)
            Me.errorMessageField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property executorInfo() As String
        Get
            Return Me.executorInfoField
        End Get
        Set(ByVal value As String)
            Me.executorInfoField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property newUserAuth() As String
        Get
            Return Me.newUserAuthField
        End Get
        Set(ByVal value As String)
            Me.newUserAuthField = value
        End Set
    End Property

    ''' <summary>
    ''' Because this is XmlElement rather than XmlArray, the array is written as repeated sibling
    ''' elements named simpleUsers with no wrapping parent element. For example, two users produce
    ''' two simpleUsers elements, one after the other.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("simpleUsers", IsNullable:=True)> _
    Public Property simpleUsers() As SimpleUserInfo()
        Get
            Return Me.simpleUsersField
        End Get
        Set(ByVal value As SimpleUserInfo())
            Me.simpleUsersField = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized only when statusSpecified is True. Setting status = True while leaving
    ''' statusSpecified False writes no status element at all.
    ''' </summary>
    Public Property status() As Boolean
        Get
            Return Me.statusField
        End Get
        Set(ByVal value As Boolean)
            Me.statusField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps this flag out of the XML itself. XmlSerializer sets it to True on reading
    ''' when a status element was present, and reads it on writing to decide whether to emit status.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property statusSpecified() As Boolean
        Get
            Return Me.statusFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.statusFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Names the work item that the requested users are added to.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property workID() As String
        Get
            Return Me.workIDField
        End Get
        Set(ByVal value As String)
            Me.workIDField = value
        End Set
    End Property
End Class

''' <summary>
''' One named, typed value of process or work data, used in DoStartProcess's piData and in the data
''' arrays of ProcessInstanceInfo and WorkInfo. The value is always a String. dataType and the four
''' Boolean classification flags describe how to read it, and each flag carries its own Specified
''' partner.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"), System.SerializableAttribute(), System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code"), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webService.powerProcess.aboveE.com/xsd")> _
Public Class NameValue

    Private dataTypeField As String

    Private descriptionField As String

    Private nameField As String

    Private sequenceTypeField As Boolean

    ''' <summary>
    ''' Records whether sequenceTypeField was received or should be sent. Without it, False and
    ''' "absent" look identical.
    ''' </summary>
    Private sequenceTypeFieldSpecified As Boolean

    Private simpleTypeField As Boolean

    Private simpleTypeFieldSpecified As Boolean

    Private systemVarField As Boolean

    Private systemVarFieldSpecified As Boolean

    Private userVarField As Boolean

    Private userVarFieldSpecified As Boolean

    Private valueField As String

    ''' <summary>
    ''' Holds the declared type of value as text. The code applies no conversion, so any
    ''' interpretation of value according to dataType is left to the code that reads it.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property dataType() As String
        Get
            Return Me.dataTypeField
        End Get
        Set(ByVal value As String)
            Me.dataTypeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property description() As String
        Get
            Return Me.descriptionField
        End Get
        Set(ByVal value As String)
            Me.descriptionField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property name() As String
        Get
            Return Me.nameField
        End Get
        Set(ByVal value As String)
            Me.nameField = value
        End Set
    End Property

    ''' <summary>
    ''' Written only when sequenceTypeSpecified is True. After reading a message that lacks the
    ''' element, this property is False and sequenceTypeSpecified is also False.
    ''' </summary>
    Public Property sequenceType() As Boolean
        Get
            Return Me.sequenceTypeField
        End Get
        Set(ByVal value As Boolean)
            Me.sequenceTypeField = value
        End Set
    End Property

    ''' <summary>
    ''' Kept out of the XML by XmlIgnore. The serializer itself reads and writes it to track whether
    ''' sequenceType is present.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property sequenceTypeSpecified() As Boolean
        Get
            Return Me.sequenceTypeFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.sequenceTypeFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same rule: emitted only when simpleTypeSpecified is True.
    ''' </summary>
    Public Property simpleType() As Boolean
        Get
            Return Me.simpleTypeField
        End Get
        Set(ByVal value As Boolean)
            Me.simpleTypeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property simpleTypeSpecified() As Boolean
        Get
            Return Me.simpleTypeFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.simpleTypeFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same rule: emitted only when systemVarSpecified is True. Setting this property
    ''' alone does not set the flag.
    ''' </summary>
    Public Property systemVar() As Boolean
        Get
            Return Me.systemVarField
        End Get
        Set(ByVal value As Boolean)
            Me.systemVarField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property systemVarSpecified() As Boolean
        Get
            Return Me.systemVarFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.systemVarFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same rule: emitted only when userVarSpecified is True.
    ''' </summary>
    Public Property userVar() As Boolean
        Get
            Return Me.userVarField
        End Get
        Set(ByVal value As Boolean)
            Me.userVarField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property userVarSpecified() As Boolean
        Get
            Return Me.userVarFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.userVarFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' The payload itself, always held as a String whatever dataType says. A Nothing value is
    ''' written as a nil element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property value() As String
        Get
            Return Me.valueField
        End Get
        Set(ByVal value As String)
            Me.valueField = value
        End Set
    End Property
End Class

''' <summary>
''' Snapshot of a process instance as returned by DoFindTopInstance. It carries identity (instanceID
''' and definitionID), names, executor, whether the instance is alive, when it started, and its data
''' as NameValue pairs.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"), System.SerializableAttribute(), System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code"), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webService.powerProcess.aboveE.com/xsd")> _
Public Class ProcessInstanceInfo

    Private aliveField As Boolean

    ''' <summary>
    ''' Presence flag for aliveField. When it is False, a reader cannot tell whether the instance is
    ''' alive; the value False alone does not mean the instance has ended.
    ''' </summary>
    Private aliveFieldSpecified As Boolean

    ''' <summary>
    ''' Backing array for data. It is Nothing until assigned or until at least one data element is
    ''' deserialized.
    ''' </summary>
    Private dataField() As NameValue

    Private definitionIDField As String

    Private definitionNameField As String

    Private descriptionField As String

    Private executorIDField As String

    Private executorRoleIDField As String

    Private instanceIDField As String

    Private instanceNameField As String

    ''' <summary>
    ''' Nullable(Of Date), so a start time can be missing in two ways: the field is Nothing, or
    ''' startTimeFieldSpecified is False.
    ''' </summary>
    Private startTimeField As System.Nullable(Of Date)

    Private startTimeFieldSpecified As Boolean

    ''' <summary>
    ''' Emitted only when aliveSpecified is True.
    ''' </summary>
    Public Property alive() As Boolean
        Get
            Return Me.aliveField
        End Get
        Set(ByVal value As Boolean)
            Me.aliveField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore'd presence flag. It is set on reading when an alive element appeared.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property aliveSpecified() As Boolean
        Get
            Return Me.aliveFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.aliveFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Written as repeated data elements with no wrapper, each serialized through NameValue's own
    ''' rules.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("data", IsNullable:=True)> _
    Public Property data() As NameValue()
        Get
            Return Me.dataField
        End Get
        Set(ByVal value As NameValue())
            Me.dataField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property definitionID() As String
        Get
            Return Me.definitionIDField
        End Get
        Set(ByVal value As String)
            Me.definitionIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property definitionName() As String
        Get
            Return Me.definitionNameField
        End Get
        Set(ByVal value As String)
            Me.definitionNameField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property description() As String
        Get
            Return Me.descriptionField
        End Get
        Set(ByVal value As String)
            Me.descriptionField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property executorID() As String
        Get
            Return Me.executorIDField
        End Get
        Set(ByVal value As String)
            Me.executorIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property executorRoleID() As String
        Get
            Return Me.executorRoleIDField
        End Get
        Set(ByVal value As String)
            Me.executorRoleIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property instanceID() As String
        Get
            Return Me.instanceIDField
        End Get
        Set(ByVal value As String)
            Me.instanceIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property instanceName() As String
        Get
            Return Me.instanceNameField
        End Get
        Set(ByVal value As String)
            Me.instanceNameField = value
        End Set
    End Property

    ''' <summary>
    ''' startTimeSpecified decides whether the element is written at all. When the element is
    ''' written, IsNullable lets a Nothing value appear as a nil element instead of a date.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property startTime() As System.Nullable(Of Date)
        Get
            Return Me.startTimeField
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            Me.startTimeField = value
        End Set
    End Property

    ''' <summary>
    ''' Must be set to True for startTime to be sent, even when startTime already holds a date.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property startTimeSpecified() As Boolean
        Get
            Return Me.startTimeFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.startTimeFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' Minimal user reference, holding three strings and no value-type members, so it needs no
''' Specified flags. It appears as the list elements of DynamicTaskInfo.simpleUsers and
''' TaskEntryInfo.assignInfo.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"), System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webService.powerProcess.aboveE.com/xsd"), System.ComponentModel.DesignerCategoryAttribute("code"), System.Diagnostics.DebuggerStepThroughAttribute()> _
Public Class SimpleUserInfo

    Private associateIDField As String

    Private userIDField As String

    Private userTypeField As String

    ''' <summary>
    ''' Every member is a nullable string, so a missing value is either Nothing or a nil element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property associateID() As String
        Get
            Return Me.associateIDField
        End Get
        Set(ByVal value As String)
            Me.associateIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property userID() As String
        Get
            Return Me.userIDField
        End Get
        Set(ByVal value As String)
            Me.userIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property userType() As String
        Get
            Return Me.userTypeField
        End Get
        Set(ByVal value As String)
            Me.userTypeField = value
        End Set
    End Property
End Class

''' <summary>
''' One selectable choice with a name and a value and three Boolean states, used in WorkInfo's
''' decisionOptions and addDynamicTaskOptions. The brackets around Option let a VB keyword be used
''' as the class name; code that refers to the type must keep them.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"), System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webService.powerProcess.aboveE.com/xsd"), System.ComponentModel.DesignerCategoryAttribute("code"), System.Diagnostics.DebuggerStepThroughAttribute()> _
Public Class [Option]

    Private checkedField As Boolean

    ''' <summary>
    ''' Presence flag for checkedField. Each of the three Booleans in this class has one.
    ''' </summary>
    Private checkedFieldSpecified As Boolean

    Private completeField As Boolean

    Private completeFieldSpecified As Boolean

    Private defaultField As Boolean

    Private defaultFieldSpecified As Boolean

    Private nameField As String

    Private valueField As String

    ''' <summary>
    ''' Emitted only when checkedSpecified is True. The brackets around the name are harmless here,
    ''' and the member is used as checked.
    ''' </summary>
    Public Property [checked]() As Boolean
        Get
            Return Me.checkedField
        End Get
        Set(ByVal value As Boolean)
            Me.checkedField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore'd flag that tracks whether checked appears in the XML.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property checkedSpecified() As Boolean
        Get
            Return Me.checkedFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.checkedFieldSpecified = value
        End Set
    End Property

    Public Property complete() As Boolean
        Get
            Return Me.completeField
        End Get
        Set(ByVal value As Boolean)
            Me.completeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property completeSpecified() As Boolean
        Get
            Return Me.completeFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.completeFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Default is a VB keyword, so the property needs brackets both where it is declared and
    ''' wherever it is accessed as a plain name.
    ''' </summary>
    Public Property [default]() As Boolean
        Get
            Return Me.defaultField
        End Get
        Set(ByVal value As Boolean)
            Me.defaultField = value
        End Set
    End Property

    ''' <summary>
    ''' Controls whether the default element is written. It defaults to False, so the element is
    ''' omitted unless this flag is set.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property defaultSpecified() As Boolean
        Get
            Return Me.defaultFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.defaultFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Label of the option, paired with value. A Nothing value is written as nil.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property name() As String
        Get
            Return Me.nameField
        End Get
        Set(ByVal value As String)
            Me.nameField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property value() As String
        Get
            Return Me.valueField
        End Get
        Set(ByVal value As String)
            Me.valueField = value
        End Set
    End Property
End Class

''' <summary>
''' Detailed description of a task entry: its applicant, its assigned users (assignInfo), its
''' authorization level and state, check-out and start dates, run state, and a set of Boolean flags
''' about verification, approval, notification and check-in behavior. Each of the eleven Boolean and
''' two date members has a Specified partner, so a reader can tell "not sent" apart from False or
''' Nothing.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"), System.SerializableAttribute(), System.ComponentModel.DesignerCategoryAttribute("code"), System.Diagnostics.DebuggerStepThroughAttribute(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webService.powerProcess.aboveE.com/xsd")> _
Public Class TaskEntryInfo

    Private applicantAgentIDField As String

    Private applicantIDField As String

    ''' <summary>
    ''' approvalField and every later Boolean field in this class mean something only together with
    ''' their matching ...FieldSpecified flag.
    ''' </summary>
    Private approvalField As Boolean

    Private approvalFieldSpecified As Boolean

    ''' <summary>
    ''' Backing array for assignInfo, serialized as bare repeated assignInfo elements.
    ''' </summary>
    Private assignInfoField() As SimpleUserInfo

    Private authLvlField As String

    Private authStateField As String

    Private bystanderField As Boolean

    Private bystanderFieldSpecified As Boolean

    ''' <summary>
    ''' Nullable date with its own presence flag in checkOutDateFieldSpecified.
    ''' </summary>
    Private checkOutDateField As System.Nullable(Of Date)

    Private checkOutDateFieldSpecified As Boolean

    Private confIDField As String

    Private earlyVerificationField As Boolean

    Private earlyVerificationFieldSpecified As Boolean

    Private finalVerificationField As Boolean

    Private finalVerificationFieldSpecified As Boolean

    Private midVerificationField As Boolean

    Private midVerificationFieldSpecified As Boolean

    Private nameField As String

    Private normalCheckInField As Boolean

    Private normalCheckInFieldSpecified As Boolean

    Private notifyField As Boolean

    Private notifyFieldSpecified As Boolean

    Private preApprovalField As Boolean

    Private preApprovalFieldSpecified As Boolean

    Private processNameField As String

    Private runStateField As String

    Private startDateField As System.Nullable(Of Date)

    Private startDateFieldSpecified As Boolean

    Private traceableBystanderField As Boolean

    Private traceableBystanderFieldSpecified As Boolean

    Private userAuthField As String

    Private willDoCheckInField As Boolean

    Private willDoCheckInFieldSpecified As Boolean

    ''' <summary>
    ''' Both applicant fields are plain nullable strings with no Specified partner; an absent value
    ''' shows up as Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property applicantAgentID() As String
        Get
            Return Me.applicantAgentIDField
        End Get
        Set(ByVal value As String)
            Me.applicantAgentIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property applicantID() As String
        Get
            Return Me.applicantIDField
        End Get
        Set(ByVal value As String)
            Me.applicantIDField = value
        End Set
    End Property

    Public Property approval() As Boolean
        Get
            Return Me.approvalField
        End Get
        Set(ByVal value As Boolean)
            Me.approvalField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property approvalSpecified() As Boolean
        Get
            Return Me.approvalFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.approvalFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Has no wrapper element. For example, three assigned users serialize as three assignInfo
    ''' elements in a row.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("assignInfo", IsNullable:=True)> _
    Public Property assignInfo() As SimpleUserInfo()
        Get
            Return Me.assignInfoField
        End Get
        Set(ByVal value As SimpleUserInfo())
            Me.assignInfoField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property authLvl() As String
        Get
            Return Me.authLvlField
        End Get
        Set(ByVal value As String)
            Me.authLvlField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property authState() As String
        Get
            Return Me.authStateField
        End Get
        Set(ByVal value As String)
            Me.authStateField = value
        End Set
    End Property

    Public Property bystander() As Boolean
        Get
            Return Me.bystanderField
        End Get
        Set(ByVal value As Boolean)
            Me.bystanderField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property bystanderSpecified() As Boolean
        Get
            Return Me.bystanderFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.bystanderFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Written only when checkOutDateSpecified is True. In that case a Nothing value appears as a
    ''' nil element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property checkOutDate() As System.Nullable(Of Date)
        Get
            Return Me.checkOutDateField
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            Me.checkOutDateField = value
        End Set
    End Property

    ''' <summary>
    ''' Set this flag when assigning checkOutDate, or the date is silently left out of the XML.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property checkOutDateSpecified() As Boolean
        Get
            Return Me.checkOutDateFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.checkOutDateFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property confID() As String
        Get
            Return Me.confIDField
        End Get
        Set(ByVal value As String)
            Me.confIDField = value
        End Set
    End Property

    ''' <summary>
    ''' The three verification flags (early, mid and final) are independent Booleans. The code puts
    ''' no constraint on how they combine.
    ''' </summary>
    Public Property earlyVerification() As Boolean
        Get
            Return Me.earlyVerificationField
        End Get
        Set(ByVal value As Boolean)
            Me.earlyVerificationField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property earlyVerificationSpecified() As Boolean
        Get
            Return Me.earlyVerificationFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.earlyVerificationFieldSpecified = value
        End Set
    End Property

    Public Property finalVerification() As Boolean
        Get
            Return Me.finalVerificationField
        End Get
        Set(ByVal value As Boolean)
            Me.finalVerificationField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property finalVerificationSpecified() As Boolean
        Get
            Return Me.finalVerificationFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.finalVerificationFieldSpecified = value
        End Set
    End Property

    Public Property midVerification() As Boolean
        Get
            Return Me.midVerificationField
        End Get
        Set(ByVal value As Boolean)
            Me.midVerificationField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property midVerificationSpecified() As Boolean
        Get
            Return Me.midVerificationFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.midVerificationFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property name() As String
        Get
            Return Me.nameField
        End Get
        Set(ByVal value As String)
            Me.nameField = value
        End Set
    End Property

    ''' <summary>
    ''' Emitted only when normalCheckInSpecified is True, like every Boolean property in this class.
    ''' </summary>
    Public Property normalCheckIn() As Boolean
        Get
            Return Me.normalCheckInField
        End Get
        Set(ByVal value As Boolean)
            Me.normalCheckInField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property normalCheckInSpecified() As Boolean
        Get
            Return Me.normalCheckInFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.normalCheckInFieldSpecified = value
        End Set
    End Property

    Public Property notify() As Boolean
        Get
            Return Me.notifyField
        End Get
        Set(ByVal value As Boolean)
            Me.notifyField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property notifySpecified() As Boolean
        Get
            Return Me.notifyFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.notifyFieldSpecified = value
        End Set
    End Property

    Public Property preApproval() As Boolean
        Get
            Return Me.preApprovalField
        End Get
        Set(ByVal value As Boolean)
            Me.preApprovalField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property preApprovalSpecified() As Boolean
        Get
            Return Me.preApprovalFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.preApprovalFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property processName() As String
        Get
            Return Me.processNameField
        End Get
        Set(ByVal value As String)
            Me.processNameField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property runState() As String
        Get
            Return Me.runStateField
        End Get
        Set(ByVal value As String)
            Me.runStateField = value
        End Set
    End Property

    ''' <summary>
    ''' Same rule as checkOutDate: startDateSpecified gates whether the element appears, and
    ''' IsNullable lets a Nothing value be sent as nil.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property startDate() As System.Nullable(Of Date)
        Get
            Return Me.startDateField
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            Me.startDateField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore'd flag. On reading it becomes True only when a startDate element was present.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property startDateSpecified() As Boolean
        Get
            Return Me.startDateFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.startDateFieldSpecified = value
        End Set
    End Property

    Public Property traceableBystander() As Boolean
        Get
            Return Me.traceableBystanderField
        End Get
        Set(ByVal value As Boolean)
            Me.traceableBystanderField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property traceableBystanderSpecified() As Boolean
        Get
            Return Me.traceableBystanderFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.traceableBystanderFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property userAuth() As String
        Get
            Return Me.userAuthField
        End Get
        Set(ByVal value As String)
            Me.userAuthField = value
        End Set
    End Property

    ''' <summary>
    ''' Emitted only when willDoCheckInSpecified is True.
    ''' </summary>
    Public Property willDoCheckIn() As Boolean
        Get
            Return Me.willDoCheckInField
        End Get
        Set(ByVal value As Boolean)
            Me.willDoCheckInField = value
        End Set
    End Property

    ''' <summary>
    ''' Last of the Specified flags in this class. Together they hold the class's invariant that
    ''' each Boolean is meaningful only when its flag is True.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property willDoCheckInSpecified() As Boolean
        Get
            Return Me.willDoCheckInFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.willDoCheckInFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' The unit of work passed between check-out and check-in: DoCheckOut returns one, and DoCheckIn
''' takes one back along with any edits. It carries identifiers (work, task, item, document and
''' host), the action and decision made, the choices available in two [Option] arrays, process data
''' as NameValue pairs, comments, forwarding details, and two TaskEntryInfo records.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"), System.SerializableAttribute(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webService.powerProcess.aboveE.com/xsd"), System.ComponentModel.DesignerCategoryAttribute("code"), System.Diagnostics.DebuggerStepThroughAttribute()> _
Public Class WorkInfo

    Private actionField As String

    Private activityNameField As String

    ''' <summary>
    ''' Choices for adding dynamic tasks. They are kept separate from decisionOptionsField although
    ''' both use the same [Option] type.
    ''' </summary>
    Private addDynamicTaskOptionsField() As [Option]

    Private commentField As String

    Private dataField() As NameValue

    Private decisionField As String

    ''' <summary>
    ''' Choices offered for the decision. The chosen one is recorded as a string in decisionField.
    ''' </summary>
    Private decisionOptionsField() As [Option]

    Private definitionNameField As String

    ''' <summary>
    ''' Delivery time, nullable, with its own Specified flag.
    ''' </summary>
    Private deliverTimeField As System.Nullable(Of Date)

    Private deliverTimeFieldSpecified As Boolean

    Private descriptionField As String

    Private documentIDField As String

    Private engineHostField As String

    Private executorIDField As String

    Private forwardCommentField As String

    Private forwardExecutorField As String

    Private ownerIDField As String

    ''' <summary>
    ''' taskEntryInfoField and taskInfoField are separate references of the same type. Setting one
    ''' does not change the other.
    ''' </summary>
    Private taskEntryInfoField As TaskEntryInfo

    Private taskIDField As String

    Private taskInfoField As TaskEntryInfo

    ''' <summary>
    ''' Integer value type, so workEntryIDFieldSpecified is the only way to tell a real entry ID of
    ''' 0 from one that was never supplied.
    ''' </summary>
    Private workEntryIDField As Integer

    Private workEntryIDFieldSpecified As Boolean

    Private workIDField As String

    Private workItemIDField As String

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property action() As String
        Get
            Return Me.actionField
        End Get
        Set(ByVal value As String)
            Me.actionField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property activityName() As String
        Get
            Return Me.activityNameField
        End Get
        Set(ByVal value As String)
            Me.activityNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as repeated addDynamicTaskOptions elements with no wrapper.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("addDynamicTaskOptions", IsNullable:=True)> _
    Public Property addDynamicTaskOptions() As [Option]()
        Get
            Return Me.addDynamicTaskOptionsField
        End Get
        Set(ByVal value As [Option]())
            Me.addDynamicTaskOptionsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property comment() As String
        Get
            Return Me.commentField
        End Get
        Set(ByVal value As String)
            Me.commentField = value
        End Set
    End Property

    ''' <summary>
    ''' The data of this work item as NameValue pairs, written as repeated data elements.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("data", IsNullable:=True)> _
    Public Property data() As NameValue()
        Get
            Return Me.dataField
        End Get
        Set(ByVal value As NameValue())
            Me.dataField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property decision() As String
        Get
            Return Me.decisionField
        End Get
        Set(ByVal value As String)
            Me.decisionField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as repeated decisionOptions elements. It is independent of the decision string,
    ''' which the code never checks against these options.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("decisionOptions", IsNullable:=True)> _
    Public Property decisionOptions() As [Option]()
        Get
            Return Me.decisionOptionsField
        End Get
        Set(ByVal value As [Option]())
            Me.decisionOptionsField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property definitionName() As String
        Get
            Return Me.definitionNameField
        End Get
        Set(ByVal value As String)
            Me.definitionNameField = value
        End Set
    End Property

    ''' <summary>
    ''' Emitted only when deliverTimeSpecified is True. In that case a Nothing value is written as
    ''' nil.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property deliverTime() As System.Nullable(Of Date)
        Get
            Return Me.deliverTimeField
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            Me.deliverTimeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property deliverTimeSpecified() As Boolean
        Get
            Return Me.deliverTimeFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.deliverTimeFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property description() As String
        Get
            Return Me.descriptionField
        End Get
        Set(ByVal value As String)
            Me.descriptionField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property documentID() As String
        Get
            Return Me.documentIDField
        End Get
        Set(ByVal value As String)
            Me.documentIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property engineHost() As String
        Get
            Return Me.engineHostField
        End Get
        Set(ByVal value As String)
            Me.engineHostField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property executorID() As String
        Get
            Return Me.executorIDField
        End Get
        Set(ByVal value As String)
            Me.executorIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property forwardComment() As String
        Get
            Return Me.forwardCommentField
        End Get
        Set(ByVal value As String)
            Me.forwardCommentField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property forwardExecutor() As String
        Get
            Return Me.forwardExecutorField
        End Get
        Set(ByVal value As String)
            Me.forwardExecutorField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property ownerID() As String
        Get
            Return Me.ownerIDField
        End Get
        Set(ByVal value As String)
            Me.ownerIDField = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized as a nested element using TaskEntryInfo's own rules, or as nil when it is
    ''' Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property taskEntryInfo() As TaskEntryInfo
        Get
            Return Me.taskEntryInfoField
        End Get
        Set(ByVal value As TaskEntryInfo)
            Me.taskEntryInfoField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property taskID() As String
        Get
            Return Me.taskIDField
        End Get
        Set(ByVal value As String)
            Me.taskIDField = value
        End Set
    End Property

    ''' <summary>
    ''' A second TaskEntryInfo, under the element name taskInfo. Readers should check which of the
    ''' two the sender filled in, because neither is copied into the other.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property taskInfo() As TaskEntryInfo
        Get
            Return Me.taskInfoField
        End Get
        Set(ByVal value As TaskEntryInfo)
            Me.taskInfoField = value
        End Set
    End Property

    ''' <summary>
    ''' Emitted only when workEntryIDSpecified is True. For example, workEntryID = 5 with the flag
    ''' left False sends no workEntryID element, and the receiver reads it as 0 with the flag False.
    ''' </summary>
    Public Property workEntryID() As Integer
        Get
            Return Me.workEntryIDField
        End Get
        Set(ByVal value As Integer)
            Me.workEntryIDField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore'd presence flag for workEntryID. Set it whenever you set the ID.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property workEntryIDSpecified() As Boolean
        Get
            Return Me.workEntryIDFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.workEntryIDFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property workID() As String
        Get
            Return Me.workIDField
        End Get
        Set(ByVal value As String)
            Me.workIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property workItemID() As String
        Get
            Return Me.workItemIDField
        End Get
        Set(ByVal value As String)
            Me.workItemIDField = value
        End Set
    End Property
End Class


''' <summary>
''' Request object for DoUnclaim, holding the engine host, the work ID and the user.
''' AnonymousType:=True maps it to an element's inline type rather than a named schema type. Its
''' namespace differs from that of the data classes above, so its elements are qualified in the
''' other namespace.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"), System.SerializableAttribute(), System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code"), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.abovee.com")> _
Public Class unclaim

    Private engine_hostField As String

    Private workIDField As String

    Private userIDField As String

    ''' <summary>
    ''' The property name keeps the underscore, so the XML element is named engine_host.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property engine_host() As String
        Get
            Return Me.engine_hostField
        End Get
        Set(ByVal value As String)
            Me.engine_hostField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property workID() As String
        Get
            Return Me.workIDField
        End Get
        Set(ByVal value As String)
            Me.workIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property userID() As String
        Get
            Return Me.userIDField
        End Get
        Set(ByVal value As String)
            Me.userIDField = value
        End Set
    End Property
End Class

''' <summary>
''' Request object for DoTerminateProcess, holding the engine host, pid and user. It uses the same
''' anonymous-type mapping and namespace as unclaim.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"), System.SerializableAttribute(), System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code"), System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.abovee.com")> _
Public Class terminateProcess

    Private engine_hostField As String

    ''' <summary>
    ''' Backing field for pid. It is held as a String and never parsed here.
    ''' </summary>
    Private pidField As String

    Private userIDField As String

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property engine_host() As String
        Get
            Return Me.engine_hostField
        End Get
        Set(ByVal value As String)
            Me.engine_hostField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property pid() As String
        Get
            Return Me.pidField
        End Get
        Set(ByVal value As String)
            Me.pidField = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable string. A Nothing value is sent as a nil element, like the other members of this
    ''' class.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public Property userID() As String
        Get
            Return Me.userIDField
        End Get
        Set(ByVal value As String)
            Me.userIDField = value
        End Set
    End Property
End Class

End Namespace
