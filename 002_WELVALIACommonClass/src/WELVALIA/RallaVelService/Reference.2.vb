' Declares the handler signatures used when asynchronous calls to the RallaVelService web service
' finish. Each delegate takes the sending object and an event-args type specific to one operation
' (updateFlowStat, getUserInfo, getUserInfoExtra, callImMsg).
Option Strict On
Option Explicit On


Imports WELVALIA.CommonClass
Namespace Global.WELVALIA.RallaVelService

    ''' <summary>
    ''' The four delegates have the same sender-plus-args shape and differ only in the event-args
    ''' type, which identifies the completed operation.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")> _
    Public Delegate Sub updateFlowStatCompletedEventHandler(ByVal sender As Object, ByVal e As updateFlowStatCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")> _
    Public Delegate Sub getUserInfoCompletedEventHandler(ByVal sender As Object, ByVal e As getUserInfoCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")> _
    Public Delegate Sub getUserInfoExtraCompletedEventHandler(ByVal sender As Object, ByVal e As getUserInfoExtraCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")> _
    Public Delegate Sub callImMsgCompletedEventHandler(ByVal sender As Object, ByVal e As callImMsgCompletedEventArgs)

End Namespace
