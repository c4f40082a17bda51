' Defines an overridable course-query surface and a per-URL cache that loads the concrete
' implementation from another assembly by type name. Callers get a CourseServiceBase from
' GetInstance and call its Do methods, which the loaded type can override.
Imports System.Web.Services
Imports System.Web.Services.WebService
Namespace WebService.Evlalor
    Public Class CourseServiceBase
        Inherits WebServiceBase
        ''' <summary>
        ''' In the base class both subs do nothing, so the ByRef result and Specified arguments keep
        ''' whatever values the caller passed in.
        ''' </summary>
        Public Overridable Sub DoGetArrangeCourseCode(ByVal account As String, ByVal sDatetime As Date, ByVal sDatetimeSpecified As Boolean, ByVal eDatetime As Date, ByVal eDatetimeSpecified As Boolean, ByRef GetArrangeCourseCodeResult As Integer, ByRef GetArrangeCourseCodeResultSpecified As Boolean)

        End Sub

        Public Overridable Sub DoGetExchangeCourseCode(ByVal account As String, ByVal sDatetime As Date, ByVal sDatetimeSpecified As Boolean, ByVal eDatetime As Date, ByVal eDatetimeSpecified As Boolean, ByRef GetExchangeCourseCodeResult As Integer, ByRef GetExchangeCourseCodeResultSpecified As Boolean)

        End Sub

        Public Overridable Function DoGetWebHrPoint(ByVal B02IDNO As String) As String
            Return "a"
        End Function
    End Class

    Public Class CourseServiceClass
        Private Shared AsmDictionary As New Dictionary(Of String, CourseServiceBase)
        Public Shared WebServiceURL As String = "http://course-service.example/acadWCF/Tran.svc"
        Public Shared Function GetInstance(ByVal url As String) As CourseServiceBase
            ' The lock makes the check-then-add one step, so concurrent first calls for one URL
            ' build a single instance, and later calls with that URL reuse it.
            SyncLock AsmDictionary
            If Not AsmDictionary.ContainsKey(url) Then
                Dim asmName As String = "WSEvlalor"
                Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.Load(asmName)
                ' If the type is not found, CreateInstance returns Nothing and the next line fails
                ' with a NullReferenceException.
                Dim t As CourseServiceBase = asm.CreateInstance("WELVALIA.WebService.Evlalor.WSEvlalor.CourseServiceClass")
                t.SetUrl(url)
                AsmDictionary.Add(url, t)
            End If
            Return AsmDictionary.Item(url)
            End SyncLock
        End Function

        Public Shared CodeListSTAEC As New Utility.WELVALIA.CodeList("STAEC")

    End Class

End Namespace
