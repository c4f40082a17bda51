Imports WELVALIA.CommonClass.data_process
Imports WELVALIA.CommonClass.reward.InitialAuditReward

Namespace People
    ' The other uploads read into typed rows.
    Public Class UploadParserTests
        Public Sub New()
            Host.Reset()
        End Sub

        ' Batch department transfer: every column is kept as trimmed text; a column the file lacks stays Nothing.
        <Fact>
        Public Sub BatchDeptTransferRows()
            Dim batch As New BatchTranDeptBase.BatchTranDeptBase()
            Assert.True(batch.Load(File("idno,deptid,orgname,deptname,name,gender,birth,crkname,point,pointunit",
                                        " A123456789 ,D1,總公司,業務部,王小明,F,1990-01-02,正式,3,1",
                                        "B223456789,D2")))
            Assert.Equal(2, batch.Count)
            Assert.Equal({"A123456789", "D1", "業務部", "王小明", "3"}, {batch(0).idno, batch(0).Deptid, batch(0).DeptName, batch(0).Name, batch(0).Point})
            Assert.Equal("", batch(1).Name)
            Assert.Null(batch(0).RoleclassName)
            Assert.False(batch(0).IsClosed)
        End Sub

        ' Batch department transfer's Main: a row of an unknown idno is closed by the idno step, one of an
        ' unknown department by the department step, and ProcessPass closes the good one.
        <Fact>
        Public Sub BatchDeptTransferMainClosesEachRow()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.data_process.TranHumNote.TranHumNoteBase_3", "workid TEXT", {"A123456789"}, {"B223456789"})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.data_process.TranHumNote.TranHumNoteBase_2", "vaid INTEGER", {1})
            Dim batch As New BatchTranDeptBase.BatchTranDeptBase()
            Assert.True(batch.Load(File("idno,deptid", "Z999999999,1", "B223456789,9", "A123456789,1")))
            batch.Main()
            Assert.Equal({True, True, True}, {batch(0).IsClosed, batch(1).IsClosed, batch(2).IsClosed})
        End Sub

        ' Fuel data: date and zero-padded time make one timestamp; a bad date leaves it empty; a file
        ' without the plate column fails.
        <Fact>
        Public Sub FuelRows()
            Dim oil As New OilDataImport.OilDataImportBase()
            Assert.True(oil.Load(File("CarNum,Amount,Price,TransDate,TransTime", "ABC-123, 40.5 ,1234,20101001,93351", "XYZ-9,10,300,2010-10-01,120000")))
            Assert.Equal({"ABC-123", "40.5", "1234"}, {oil(0).PlateNo, oil(0).Liter, oil(0).Price})
            Assert.Equal(New Date(2010, 10, 1, 9, 33, 51), Date.Parse(oil(0).Dates))
            Assert.Equal("", oil(1).Dates)
            Assert.False(New OilDataImport.OilDataImportBase().Load(File("Plate,Amount", "ABC-123,1")))
        End Sub

        <Fact>
        Public Sub RestDayRows()
            Dim rest As New RestdayImport.RestdayImportBase()
            Assert.True(rest.Load(File("idno,day1,day2,days,planday,usepay", "A123456789,2024-01-01,2024-01-02,2,3, 1 ", "B2")))
            Assert.Equal({"A123456789", "2024-01-01", "2024-01-02", "2", "3", "1"}, {rest(0).IdNo, rest(0).Day1, rest(0).Day2, rest(0).Days, rest(0).Planday, rest(0).Usepay})
            Assert.Equal("", rest(1).Days)
            Assert.False(New RestdayImport.RestdayImportBase().Load(File("id,days", "A1,2")))
        End Sub

        ' Initial-audit reward: the Chinese headers name the columns; a column the file lacks reads "無資料".
        <Fact>
        Public Sub RewardRows()
            Dim reward As New ParseDataUploadFile()
            Assert.True(reward.Load(File("姓名,身份證號,事由,獎懲建議代碼", "王小明,A123456789,績效優良,R01")))
            Assert.Equal(1, reward.Count)
            Assert.Equal({"王小明", "A123456789", "績效優良", "R01", "無資料"},
                         {reward(0).GetNmae, reward(0).GetId, reward(0).GetReason, reward(0).GetPropose, reward(0).GetMemo})
        End Sub
    End Class
End Namespace
