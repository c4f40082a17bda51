' Carries the outcome of an asynchronous updateFlowStat call: the raw result array goes in this
' class, while the error, the cancel flag and the caller's state go to the base class. Result
' unwraps the first slot as a flow_result.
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class updateFlowStatCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw reply values. Only element 0 is read, and only by Result.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As flow_result
            Get
                ' Rethrows the stored error, wrapped, or reports cancellation before the array is
                ' read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),flow_result)
            End Get
        End Property
    End Class
End Namespace
