' Stand-in for IronPython.Hosting.PythonEngine, the embedding engine of IronPython 1.x, which no
' registry serves. It hands on to the IronPython 3.4 package: one engine with one scope that holds
' the globals, so a value set through Globals is seen by every script that Execute runs, and names a
' script defines stay for the next script. The engine binds to members of non-public types too
' (IronPython's PrivateBinding option), so a script can set a field of a private class put into Globals.
' The scripts run as Python 3 (IronPython 3.4), not as the Python 2 that IronPython 1.x ran.
Imports Microsoft.Scripting.Hosting

Namespace IronPython.Hosting
    Public Class PythonEngine
        Private ReadOnly m_Engine As ScriptEngine
        Private ReadOnly m_Scope As ScriptScope
        Private ReadOnly m_Globals As PythonGlobals

        Public Sub New()
            Dim options As New Dictionary(Of String, Object)
            options("PrivateBinding") = True
            m_Engine = Global.IronPython.Hosting.Python.CreateEngine(options)
            m_Scope = m_Engine.CreateScope()
            m_Globals = New PythonGlobals(m_Scope)
        End Sub

        ''' <summary>The variables of the scope the scripts run in, by name.</summary>
        Public ReadOnly Property Globals() As PythonGlobals
            Get
                Return m_Globals
            End Get
        End Property

        ''' <summary>Runs the script in the engine's scope. Python errors are thrown.</summary>
        Public Sub Execute(ByVal script As String)
            m_Engine.Execute(script, m_Scope)
        End Sub
    End Class

    ''' <summary>The global variables of a PythonEngine, read and set by name.</summary>
    Public NotInheritable Class PythonGlobals
        Private ReadOnly m_Scope As ScriptScope

        Friend Sub New(ByVal scope As ScriptScope)
            m_Scope = scope
        End Sub

        Default Public Property Item(ByVal name As String) As Object
            Get
                Return m_Scope.GetVariable(name)
            End Get
            Set(ByVal value As Object)
                m_Scope.SetVariable(name, value)
            End Set
        End Property
    End Class
End Namespace
