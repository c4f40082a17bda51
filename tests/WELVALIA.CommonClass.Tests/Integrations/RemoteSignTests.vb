Imports WELVALIA.CommonClass.WebService.Flowing.EdocService

Namespace Integrations
    ' A sign action on another Flowing server, through the WSFlowing client.
    Public Class RemoteSignTests
        Public Sub New()
            Remote.Data("flowing.tsv", "account|flowadmin|s3cret", "stage|501|2|7", "stage|502|1|7")
        End Sub

        ' The waiting stage is signed once, as the signed-in account; a stage that waits for no one fails.
        <Fact>
        Public Sub DoActionSignsTheWaitingStage()
            Dim remoteServer = SignActionClass.GetInstance(Remote.Url("/Flowing/WebService/EdocService.asmx"), "flowadmin", "s3cret")
            Assert.True(remoteServer.DoAction("1", 501, 7, 2, "同意"))
            Assert.Equal({"signed|501|2|7|1|同意|flowadmin"}, Remote.Rows("flowing.tsv", "signed"))
            Assert.False(remoteServer.DoAction("1", 501, 7, 2, "同意"))
            Assert.False(remoteServer.DoAction("1", 502, 8, 1, ""))
        End Sub

        ' A wrong password is turned away by the server.
        <Fact>
        Public Sub AWrongPasswordIsRefused()
            Dim remoteServer = SignActionClass.GetInstance(Remote.Url("/Flowing/WebService/EdocService.asmx?other"), "flowadmin", "wrong")
            Assert.Throws(Of Net.WebException)(Function() remoteServer.DoAction("1", 502, 7, 1, ""))
            Assert.Empty(Remote.Rows("flowing.tsv", "signed"))
        End Sub
    End Class
End Namespace
