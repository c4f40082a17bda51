' Runs IronPython script text on one engine whose global obj exposes a Pass flag; ExecuteScript
' clears the flag, runs the script, and returns the Pass value the script left.
Imports IronPython.Hosting

Namespace Python
    Public Class PythonExecute
        Private Class ResultHolder
            Public Pass As Boolean
            Public Sub New()
                Pass = False
            End Sub
        End Class

        Private m_Obj As New ResultHolder
        Private m_Engine As New PythonEngine

        Public Sub New()
            m_Engine.Globals.Item("obj") = m_Obj
        End Sub

        Public Sub Reset()
            m_Obj.Pass = False
        End Sub

        Public Function ExecuteScript(ByVal script As String) As Boolean
            Reset()
            m_Engine.Execute(script)
            Return m_Obj.Pass
        End Function
    End Class
End Namespace
