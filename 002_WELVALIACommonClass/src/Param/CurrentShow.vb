' Holds display strings in three languages, loaded from the WELVALIA database into a shared
' Hashtable on first use and looked up by key plus locale. Each database row yields three entries,
' one per locale. Application builds the lookup key the same way and returns 0 when the
' combination is absent.
Imports Microsoft.VisualBasic
Imports WELVALIA.CommonClass.Db
Imports System.Data
Imports System.Configuration
Imports WELVALIA.CommonClass.Utility
Namespace Param
Public Class CurrentShow
    Private Shared ht As Hashtable
    ''' <summary>
    ''' Looks up key &amp; "." &amp; locale. For example, key "Menu.Title" with locale "en-US" reads
    ''' "Menu.Title.en-US". Only zh-TW, zh-CN and en-US are ever loaded, so any other locale returns
    ''' 0.
    ''' </summary>
    Public Shared ReadOnly Property Application(ByVal key As String, ByVal locale As String) As Object


        Get
            If ht Is Nothing Then
                InitApplicationParam()
            End If
            If ht.ContainsKey(key & "." & locale) Then
                Return ht.Item(key & "." & locale)
            Else
                Return 0
            End If

        End Get
    End Property

    ''' <summary>
    ''' The local ht shadows the shared field, and the shared field is set only at the end. Readers
    ''' therefore see either the old table or the complete new one, and a failed query leaves the
    ''' field unchanged.
    ''' </summary>
    Public Shared Sub InitApplicationParam()

        '重建ht
        Dim ht As New Hashtable
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "[WELVALIA.CommonClass.Param.CurrentShow_1]"
        db.CommandType = CommandType.StoredProcedure

        Dim dt As DataTable = db.GetDataTable("")
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim k1 As String
            Dim k2 As String
            Dim k3 As String
            ' A row with keyname "Menu" and varname "Title" gives Menu.Title.zh-TW,
            ' Menu.Title.zh-CN and Menu.Title.en-US. With an empty keyname, the prefix is just
            ' "Title".
            If dt.Rows(i).Item("eipss_keyname").ToString() = "" Then
                k1 = dt.Rows(i).Item("eipss_varname").ToString() & ".zh-TW"
                k2 = dt.Rows(i).Item("eipss_varname").ToString() & ".zh-CN"
                k3 = dt.Rows(i).Item("eipss_varname").ToString() & ".en-US"
            Else
                k1 = dt.Rows(i).Item("eipss_keyname").ToString() & "." & _
                        dt.Rows(i).Item("eipss_varname").ToString() & ".zh-TW"
                k2 = dt.Rows(i).Item("eipss_keyname").ToString() & "." & _
                        dt.Rows(i).Item("eipss_varname").ToString() & ".zh-CN"
                k3 = dt.Rows(i).Item("eipss_keyname").ToString() & "." & _
                        dt.Rows(i).Item("eipss_varname").ToString() & ".en-US"
            End If

            '----------------------------------------------------------
            If ht.ContainsKey(k1) Then
                ht.Item(k1) = dt.Rows(i).Item("eipss_zh-TW_value").ToString()
            Else
                ht.Add(k1, dt.Rows(i).Item("eipss_zh-TW_value").ToString())
            End If

            If ht.ContainsKey(k2) Then
                ht.Item(k2) = dt.Rows(i).Item("eipss_zh-CN_value").ToString()
            Else
                ht.Add(k2, dt.Rows(i).Item("eipss_zh-CN_value").ToString())
            End If

            If ht.ContainsKey(k3) Then
                ht.Item(k3) = dt.Rows(i).Item("eipss_en_value").ToString()
            Else
                ht.Add(k3, dt.Rows(i).Item("eipss_en_value").ToString())
            End If

            '----------------------------------------------------------

            If IsDebug Then
                ' Only the zh-TW value is passed to EZFn.Write.
                EZFn.Write(k1 & "=" & dt.Rows(i).Item("eipss_zh-TW_value").ToString())
            End If
        Next
        CurrentShow.ht = ht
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
