Imports WELVALIA.CommonClass.CardLog
Imports WELVALIA.CommonClass.CardLog.DataSync
Imports WELVALIA.CommonClass.CardLog.SignIn

Namespace Attendance
    ' Storing punches and sign-ins, moving and deleting records, the sync settings row.
    Public Class CardLogTests
        Private Const P As String = AttendanceData.Db & "CardLog."
        Private ReadOnly Swipe As New Date(2026, 3, 2, 7, 55, 0)

        Public Sub New()
            StandIn.Reset()
            AttendanceData.Settings()
        End Sub

        ' The punch goes to the dcard procedure, whose scalar (the new serial) comes back.
        ' The stand-in answers an ExecuteScalar procedure as a query, so the test gives its answer
        ' for this uid and time.
        <Fact>
        Public Sub InsertCardLogStoresThePunchAndReturnsItsSerial()
            StandIn.Rows("dcard", P & "CardLogUtility_1", "crdcl_serial INTEGER, uid INTEGER, signtime DATETIME, doorid TEXT", {41, 7, Swipe, "D1"})
            Dim punch As New CardLogStruct With {.uid = 7, .signtime = Swipe, .doorid = "D1", .cardid = "C7"}
            Assert.Equal(41, CardLogUtility.InsertCardLog(punch))
            punch.doorid = "D2"
            Assert.Equal(0, CardLogUtility.InsertCardLog(punch))
        End Sub

        ' A web sign-in writes its duty code and address.
        <Fact>
        Public Sub SigninActionWritesTheSignIn()
            Assert.True(SignInUtility.SigninAction(7, 1, Swipe, "10.0.0.5"))
            Dim row = StandIn.Exec("dcard", "select * from [" & P & "SignIn.SignInUtility_1]").Rows.Cast(Of DataRow).Single()
            Assert.Equal({"7", "1", "10.0.0.5"}, {row("uid").ToString(), row("num").ToString(), row("ip").ToString()})
            Assert.Equal(Swipe, CDate(row("signtime")))
        End Sub

        ' A day's punches move from the old uid to the new; True only when the procedure
        ' reports a moved row. Deleting records sends their XML list.
        <Fact>
        Public Sub CardLogMaintenanceMovesAndDeletes()
            StandIn.Rows("dcard", P & "CardLogUtility_3", "moved INTEGER, uidOld TEXT, uidNew INTEGER", {2, "7", 9}, {0, "8", 9})
            Assert.True(CardLogUtility.UpdateCardLogUid("7", 9, Swipe.Date))
            Assert.False(CardLogUtility.UpdateCardLogUid("8", 9, Swipe.Date))

            Dim xml As New WELVALIA.CommonClass.Utility.XmlParameter("root")
            xml.AddParam()
            xml.AddParamValue("humwr_id", "15")
            Assert.True(CardLogUtility.DeleteHumWkrecord(xml))
            Assert.Contains("humwr_id=""15""", StandIn.Exec("humanly", "select xml from [" & P & "CardLogUtility_2]").Rows(0)(0).ToString())
        End Sub

        ' The sync row is read when the object is made; Commit sends the values set since.
        <Fact>
        Public Sub CardlogSyncReadsAndCommitsItsRow()
            Assert.Throws(Of Exception)(Function() New CardlogSync().HaveData)
            StandIn.Rows("dcard", P & "DataSync.CardlogSync_1", "cls_intColumn INTEGER, cls_varColumn TEXT, cls_varColumn2 TEXT", {1200, "2026-03-01 00:00", "x"})
            Dim sync As New CardlogSync()
            Assert.True(sync.HaveData)
            Assert.Equal(1200L, sync.IntColumn)
            Assert.Equal("2026-03-01 00:00", sync.VarColumn)
            sync.IntColumn = 1300
            sync.VarColumn = "2026-03-02 00:00"
            sync.VarColumn2 = "y"
            Assert.Equal(1, sync.Commit())
            Dim row = StandIn.Exec("dcard", "select * from [" & P & "DataSync.CardlogSync_2]").Rows(0)
            Assert.Equal({"1300", "2026-03-02 00:00", "y"}, {row("intColumn").ToString(), row("varColumn").ToString(), row("varColumn2").ToString()})
        End Sub
    End Class
End Namespace
