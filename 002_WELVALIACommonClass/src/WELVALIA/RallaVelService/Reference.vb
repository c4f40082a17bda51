' Client proxy for a SOAP RPC web service with four operations: user info by session, extra user
' info by field, sending an instant message, and updating a flow status. Each operation has a
' blocking method that returns element 0 of the Invoke results, cast to its reply type. It also
' has an async pair that starts InvokeAsync with a cached callback; on completion, the callback
' wraps the outcome in a typed event args object and raises the matching Completed event. The
' reply types userInfo, flow_result and im_result are property holders filled by SOAP
' deserialization. Unless the caller sets UseDefaultCredentials explicitly, the client keeps it
' tied to whether Url points at a local server.
Option Strict Off
Option Explicit On

Imports WELVALIA.CommonClass
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Global.WELVALIA.RallaVelService

    ''' <summary>
    ''' The binding name and namespace must match the service description; the base
    ''' SoapHttpClientProtocol does the HTTP transport and the SOAP serialization.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="UserBinding", [Namespace]:="http://10.4.1.198/")>  _
    Public Class User
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Each completion delegate is created on the first async call of its operation and reused
        ''' afterward, so it is allocated once per instance.
        ''' </summary>
        Private getUserInfoOperationCompleted As System.Threading.SendOrPostCallback

        Private callImMsgOperationCompleted As System.Threading.SendOrPostCallback

        Private getUserInfoExtraOperationCompleted As System.Threading.SendOrPostCallback

        Private updateFlowStatOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' Becomes True once the credential mode counts as chosen, by a caller or by the
        ''' constructor for a non-local URL; while it is False, moving Url away from a local server
        ''' turns default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean

        Public Sub New()
            MyBase.New
            ' The address comes from application settings. It is assigned through the shadowed Url
            ' setter, but MyBase.Url is still unset at this point, so the local check on the old
            ' value is False and credentials are not touched.
            Me.Url = Global.WELVALIA.MySettings.Default.CommonClass_RallaVelService_User
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment goes through the shadowed setter, which sets the flag to True,
                ' so the next line must come after it to mark the choice as automatic rather than
                ' explicit.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local address the credential mode counts as explicit, so later Url
                ' changes never alter UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub

        ''' <summary>
        ''' Hides the base Url so that a switch from an automatically credentialed local URL to a
        ''' non-local one drops default credentials.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Trace: the old Url has host localhost on port 8080, the flag is False, and the
                ' new Url is on another host, so all three tests are True and credentials are
                ' turned off before the new address is stored. If any test fails, credentials are
                ' left as they are.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so that the explicit flag stays False.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property

        ''' <summary>
        ''' Any assignment here, even of the current value, marks the mode explicit and stops Url
        ''' changes from overriding it.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property

        Public Event getUserInfoCompleted As getUserInfoCompletedEventHandler

        Public Event callImMsgCompleted As callImMsgCompletedEventHandler

        Public Event getUserInfoExtraCompleted As getUserInfoExtraCompletedEventHandler

        Public Event updateFlowStatCompleted As updateFlowStatCompletedEventHandler

        ''' <summary>
        ''' In RPC style, arguments go out in the order of the object array, and the reply element
        ''' named "return" is deserialized into userInfo.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://10.4.1.198/portal_server.php/getUserInfo", RequestNamespace:="http://10.4.1.198/", ResponseNamespace:="http://10.4.1.198/")>  _
        Public Function getUserInfo(ByVal session_id As String, ByVal type As String) As <System.Xml.Serialization.SoapElementAttribute("return")> userInfo
            ' Invoke blocks until the reply arrives and throws on SOAP faults or transport errors;
            ' results(0) holds the return value.
            Dim results() As Object = Me.Invoke("getUserInfo", New Object() {session_id, type})
            Return CType(results(0),userInfo)
        End Function

        Public Overloads Sub getUserInfoAsync(ByVal session_id As String, ByVal type As String)
            Me.getUserInfoAsync(session_id, type, Nothing)
        End Sub

        ''' <summary>
        ''' userState is handed back in the event args and identifies this call to CancelAsync; the
        ''' shorter overload passes Nothing.
        ''' </summary>
        Public Overloads Sub getUserInfoAsync(ByVal session_id As String, ByVal type As String, ByVal userState As Object)
            If (Me.getUserInfoOperationCompleted Is Nothing) Then
                Me.getUserInfoOperationCompleted = AddressOf Me.OngetUserInfoOperationCompleted
            End If
            Me.InvokeAsync("getUserInfo", New Object() {session_id, type}, Me.getUserInfoOperationCompleted, userState)
        End Sub

        Private Sub OngetUserInfoOperationCompleted(ByVal arg As Object)
            ' getUserInfoCompletedEvent is the event's implicit backing field and is Nothing when
            ' no handler is attached, in which case the outcome, including any error, is dropped.
            If (Not (Me.getUserInfoCompletedEvent) Is Nothing) Then
                ' Results, Error, Cancelled and UserState are copied into the typed args; reading
                ' Result later rethrows if Error or Cancelled is set.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getUserInfoCompleted(Me, New getUserInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Follows the same pattern as getUserInfo with four string arguments; [to] is bracketed
        ''' because To is a keyword, and the reply is an im_result.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://10.4.1.198/portal_server.php/callImMsg", RequestNamespace:="http://10.4.1.198/", ResponseNamespace:="http://10.4.1.198/")>  _
        Public Function callImMsg(ByVal type As String, ByVal from As String, ByVal [to] As String, ByVal msg As String) As <System.Xml.Serialization.SoapElementAttribute("return")> im_result
            Dim results() As Object = Me.Invoke("callImMsg", New Object() {type, from, [to], msg})
            Return CType(results(0),im_result)
        End Function

        Public Overloads Sub callImMsgAsync(ByVal type As String, ByVal from As String, ByVal [to] As String, ByVal msg As String)
            Me.callImMsgAsync(type, from, [to], msg, Nothing)
        End Sub

        Public Overloads Sub callImMsgAsync(ByVal type As String, ByVal from As String, ByVal [to] As String, ByVal msg As String, ByVal userState As Object)
            If (Me.callImMsgOperationCompleted Is Nothing) Then
                Me.callImMsgOperationCompleted = AddressOf Me.OncallImMsgOperationCompleted
            End If
            Me.InvokeAsync("callImMsg", New Object() {type, from, [to], msg}, Me.callImMsgOperationCompleted, userState)
        End Sub

        Private Sub OncallImMsgOperationCompleted(ByVal arg As Object)
            If (Not (Me.callImMsgCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent callImMsgCompleted(Me, New callImMsgCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Returns the same userInfo type as getUserInfo, taking a field name in place of a type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://10.4.1.198/portal_server.php/getUserInfoExtra", RequestNamespace:="http://10.4.1.198/", ResponseNamespace:="http://10.4.1.198/")>  _
        Public Function getUserInfoExtra(ByVal session_id As String, ByVal field As String) As <System.Xml.Serialization.SoapElementAttribute("return")> userInfo
            Dim results() As Object = Me.Invoke("getUserInfoExtra", New Object() {session_id, field})
            Return CType(results(0),userInfo)
        End Function

        Public Overloads Sub getUserInfoExtraAsync(ByVal session_id As String, ByVal field As String)
            Me.getUserInfoExtraAsync(session_id, field, Nothing)
        End Sub

        Public Overloads Sub getUserInfoExtraAsync(ByVal session_id As String, ByVal field As String, ByVal userState As Object)
            If (Me.getUserInfoExtraOperationCompleted Is Nothing) Then
                Me.getUserInfoExtraOperationCompleted = AddressOf Me.OngetUserInfoExtraOperationCompleted
            End If
            Me.InvokeAsync("getUserInfoExtra", New Object() {session_id, field}, Me.getUserInfoExtraOperationCompleted, userState)
        End Sub

        Private Sub OngetUserInfoExtraOperationCompleted(ByVal arg As Object)
            If (Not (Me.getUserInfoExtraCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getUserInfoExtraCompleted(Me, New getUserInfoExtraCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The reply is a flow_result whose single string is read from flow_result1.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://10.4.1.198/portal_server.php/updateFlowStat", RequestNamespace:="http://10.4.1.198/", ResponseNamespace:="http://10.4.1.198/")>  _
        Public Function updateFlowStat(ByVal flow_closeType As String, ByVal flow_id As String) As <System.Xml.Serialization.SoapElementAttribute("return")> flow_result
            Dim results() As Object = Me.Invoke("updateFlowStat", New Object() {flow_closeType, flow_id})
            Return CType(results(0),flow_result)
        End Function

        Public Overloads Sub updateFlowStatAsync(ByVal flow_closeType As String, ByVal flow_id As String)
            Me.updateFlowStatAsync(flow_closeType, flow_id, Nothing)
        End Sub

        Public Overloads Sub updateFlowStatAsync(ByVal flow_closeType As String, ByVal flow_id As String, ByVal userState As Object)
            If (Me.updateFlowStatOperationCompleted Is Nothing) Then
                Me.updateFlowStatOperationCompleted = AddressOf Me.OnupdateFlowStatOperationCompleted
            End If
            Me.InvokeAsync("updateFlowStat", New Object() {flow_closeType, flow_id}, Me.updateFlowStatOperationCompleted, userState)
        End Sub

        Private Sub OnupdateFlowStatOperationCompleted(ByVal arg As Object)
            ' As with the other operations, nothing is raised when no handler is attached.
            If (Not (Me.updateFlowStatCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent updateFlowStatCompleted(Me, New updateFlowStatCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Cancels the pending call that was started with the same userState object; its Completed
        ''' event then reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub

        ''' <summary>
        ''' Returns True only for host localhost, compared without case, on a port of 1024 or
        ''' higher: host LOCALHOST on port 8080 gives True, while localhost on the default HTTP port
        ''' 80 gives False. Nothing gives False before parsing; text that is not an absolute URI
        ''' makes the Uri constructor throw UriFormatException.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal serviceUrl As String) As Boolean
            If ((serviceUrl Is Nothing)  _
                        OrElse (serviceUrl Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(serviceUrl)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class

    ''' <summary>
    ''' Serialized as a SOAP encoded type in the service namespace; each element in the reply is
    ''' matched to the property of the same name below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5473"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://10.4.1.198/")>  _
    Public Class userInfo

        Private validUserField As Integer

        Private emailField As String

        Private accountField As String

        Private idnumberField As String

        Private domainField As String

        Private extraDataField As String

        Public Property validUser() As Integer
            Get
                Return Me.validUserField
            End Get
            Set
                Me.validUserField = value
            End Set
        End Property

        Public Property Email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property

        Public Property Account() As String
            Get
                Return Me.accountField
            End Get
            Set
                Me.accountField = value
            End Set
        End Property

        Public Property Idnumber() As String
            Get
                Return Me.idnumberField
            End Get
            Set
                Me.idnumberField = value
            End Set
        End Property

        Public Property Domain() As String
            Get
                Return Me.domainField
            End Get
            Set
                Me.domainField = value
            End Set
        End Property

        Public Property ExtraData() As String
            Get
                Return Me.extraDataField
            End Get
            Set
                Me.extraDataField = value
            End Set
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5473"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://10.4.1.198/")>  _
    Public Class flow_result

        Private flow_result1Field As String

        ''' <summary>
        ''' The element is named "flow_result" on the wire while the property is flow_result1, so
        ''' keep the attribute if the property is renamed.
        ''' </summary>
        <System.Xml.Serialization.SoapElementAttribute("flow_result")>  _
        Public Property flow_result1() As String
            Get
                Return Me.flow_result1Field
            End Get
            Set
                Me.flow_result1Field = value
            End Set
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5473"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://10.4.1.198/")>  _
    Public Class im_result

        Private im_result1Field As Integer

        ''' <summary>
        ''' The Integer reply travels in an element named "im_result" even though the property is
        ''' im_result1.
        ''' </summary>
        <System.Xml.Serialization.SoapElementAttribute("im_result")>  _
        Public Property im_result1() As Integer
            Get
                Return Me.im_result1Field
            End Get
            Set
                Me.im_result1Field = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Carries the outcome of getUserInfoAsync to getUserInfoCompleted handlers.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getUserInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Holds the raw Invoke results array, in which index 0 is the return value.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As userInfo
            Get
                ' Throws TargetInvocationException wrapping Error if the call failed, or
                ' InvalidOperationException if it was cancelled, before the results are read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),userInfo)
            End Get
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class callImMsgCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As im_result
            Get
                Me.RaiseExceptionIfNecessary
                ' Guarded by the same RaiseExceptionIfNecessary check, so a failed or cancelled
                ' callImMsg call throws here instead of returning an im_result.
                Return CType(Me.results(0),im_result)
            End Get
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getUserInfoExtraCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As userInfo
            Get
                Me.RaiseExceptionIfNecessary
                ' getUserInfoExtra replies are cast to userInfo, the same type that
                ' getUserInfoCompletedEventArgs returns.
                Return CType(Me.results(0),userInfo)
            End Get
        End Property
    End Class

End Namespace
