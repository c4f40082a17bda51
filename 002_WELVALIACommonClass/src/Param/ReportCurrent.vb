' Loads report settings from the Report database into a shared Hashtable on the first lookup and
' serves key reads from it, giving 0 for an unknown key. Values are stored as strings, a repeated
' key keeps its last row's value, and the shared table is replaced only once the full result has
' been read.
Imports Microsoft.VisualBasic
Imports System.Web
Imports WELVALIA.CommonClass.Db
Imports System.Data
Imports System.Configuration
Imports WELVALIA.CommonClass.Utility

Namespace Param
Public Class ReportCurrent

    Private Shared ht As Hashtable

    Public Shared ReadOnly Property Application(ByVal key As String) As Object


        Get
            If ht Is Nothing Then
                InitApplicationParam()
            End If
            If ht.ContainsKey(key) Then
                Return ht.Item(key)
            Else
                Return 0
            End If

        End Get
    End Property

    Public Shared Sub InitApplicationParam()

        '重建ht
        Dim ht As Hashtable = New Hashtable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("Report")
        db.CommandText = "[WELVALIA.Report.ReportCurrent_1]"
        db.CommandType = CommandType.StoredProcedure

        Dim dt As DataTable = db.GetDataTable("")
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim k As String = dt.Rows(i).Item("repcfg_key").ToString()
            If ht.ContainsKey(k) Then
                ht.Item(k) = dt.Rows(i).Item("repcfg_value").ToString()
            Else
                ht.Add(k, dt.Rows(i).Item("repcfg_value").ToString())
            End If
            ' When the debug app setting is 1, each key=value pair is passed to EZFn.Write.
            If IsDebug Then
                EZFn.Write(k & "=" & dt.Rows(i).Item("repcfg_value").ToString())
            End If
        Next
        ' The local ht shadows the field, so the class-qualified name is needed to publish the new
        ' table.
        ReportCurrent.ht = ht
    End Sub
    Public Shared ReadOnly Property IsDebug() As Boolean
        Get
            If ConfigurationManager.AppSettings("debug") = "1" Then
                Return True
            End If
            Return False
        End Get
    End Property


End Class
End Namespace
