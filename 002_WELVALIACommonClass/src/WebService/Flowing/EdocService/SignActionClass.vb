' Hands out one authenticated action client per URL. Each client is created by loading a type from
' another assembly and is given its address and credentials once.
Namespace WebService.Flowing.EdocService
    Public Class SignActionBase
        Inherits WebServiceBase
        ''' <summary>
        ''' Without an override this returns the default False.
        ''' </summary>
        Public Overridable Function DoAction(ByVal index As String, ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal content As String) As Boolean
        End Function
    End Class
    Public Class SignActionClass
        Private Shared AsmDictionary As New Dictionary(Of String, SignActionBase)
        Public Shared Function GetInstance(ByVal url As String, ByVal account As String, ByVal passwd As String) As SignActionBase
            SyncLock AsmDictionary
            If Not AsmDictionary.ContainsKey(url) Then
                Dim asmName As String = "WSFlowing"
                Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.Load(asmName)
                Dim t As SignActionBase = asm.CreateInstance("WELVALIA.WebService.Flowing.WSFlowing.SignActionClass")
                t.SetUrl(url)
                ' Credentials are set only when the instance is first made, so a later call with
                ' the same URL but another account still gets the first account's client.
                t.SetAuth(account, passwd)
                AsmDictionary.Add(url, t)
            End If
            Return AsmDictionary.Item(url)
            End SyncLock
        End Function
    End Class

End Namespace
