Imports WELVALIA.CommonClass.WebService.YM

Namespace Integrations
    ' A mail account's leave state, through Registration.dll loaded from the Registration module's folder.
    Public Class MailAccountTests
        Public Sub New()
            StandIn.Reset()
            Remote.MailAccounts("mailbox|A123456789|A")
        End Sub

        ' Leaving sends "Y", working again "A"; an unknown person fails.
        <Fact>
        Public Sub UpdateEmpcodeMarksTheMailbox()
            Assert.True(WSUtility_YM.UpdateEmpcode("A123456789", WSUtility_YM.EmpcodeTypes.Left))
            Assert.Equal("mailbox|A123456789|Y", Remote.Rows("ym.tsv", "mailbox").Last())
            Assert.True(WSUtility_YM.UpdateEmpcode("A123456789", WSUtility_YM.EmpcodeTypes.Working))
            Assert.Equal("mailbox|A123456789|A", Remote.Rows("ym.tsv", "mailbox").Last())
            Assert.False(WSUtility_YM.UpdateEmpcode("B987654321", WSUtility_YM.EmpcodeTypes.Left))
            Assert.Equal(3, Remote.Rows("ym.tsv", "mailbox").Length)
        End Sub
    End Class
End Namespace
