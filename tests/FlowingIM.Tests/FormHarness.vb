''' <summary>Drives FormMain as its user would: the ini beside the program, the handlers of its controls.</summary>
Public Class FormHarness
    Implements IDisposable

    Public ReadOnly Form As FormMain
    Public Shared ReadOnly IniPath As String = Path.Combine(Application.StartupPath, "ini", "Test.ini")

    Public Sub New(ini As String)
        Directory.CreateDirectory(Path.GetDirectoryName(IniPath))
        File.WriteAllText(IniPath, ini)
        Form = New FormMain()
    End Sub

    Public Shared Function Ini(portal As String, Optional account As String = "", Optional password As String = "",
                               Optional idletime As String = "60", Optional getPersonID As String = "0") As String
        Return "[info]" & vbLf & "formmaintext=Flowing IM" & vbLf & "isUrlVisible=1" & vbLf & "isAccountVisible=1" & vbLf &
            "isPasswordVisible=1" & vbLf & "isIdleTimeVisible=1" & vbLf & "portalurl=" & portal & vbLf &
            "account=" & account & vbLf & "password=" & password & vbLf & "idletime=" & idletime & vbLf &
            "getPersonID=" & getPersonID & vbLf
    End Function

    ''' <summary>Calls a handler or method of FormMain by name.</summary>
    Public Function [Call](name As String, ParamArray args As Object()) As Object
        Dim m = GetType(FormMain).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        Return m.Invoke(Form, args)
    End Function

    Public Sub Handler(name As String)
        [Call](name, Form, EventArgs.Empty)
    End Sub

    ''' <summary>A control of the designer (Friend WithEvents) by name.</summary>
    Public Function Control(name As String) As Object
        Return GetType(FormMain).GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Form)
    End Function

    Public Function Text(name As String) As String
        Return Control(name).Text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
    End Sub
End Class
