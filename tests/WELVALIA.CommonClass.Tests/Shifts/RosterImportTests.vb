Imports WELVALIA.CommonClass.ClasssetArrange

Namespace Shifts
    Public Class RosterImportTests
        ' A February roster: a column per day, most of them empty.
        Shared ReadOnly RosterFile As String = "workid," & String.Join(",", Enumerable.Range(1, 28)) & vbCrLf &
            "A01,D,,N" & New String(","c, 25) & vbCrLf & "A02,X,D" & New String(","c, 26) & vbCrLf
        ' What RosterFile becomes: one entry per employee-day (X is no shift code) and one per employee.
        Const Days As String = "<root><param workid=""A01"" dated=""2026-2-1"" classset=""1"" line=""1"" position=""1"" OrginalClassset=""D"" />" &
            "<param workid=""A01"" dated=""2026-2-3"" classset=""2"" line=""1"" position=""3"" OrginalClassset=""N"" />" &
            "<param workid=""A02"" dated=""2026-2-1"" classset=""999999"" line=""2"" position=""1"" OrginalClassset=""X"" />" &
            "<param workid=""A02"" dated=""2026-2-2"" classset=""1"" line=""2"" position=""2"" OrginalClassset=""D"" /></root>"
        Const People As String = "<root><param workid=""A01"" line=""1"" /><param workid=""A02"" line=""2"" /></root>"

        Public Sub New()
            StandIn.Reset()
            StandIn.Settings("ClasssetArrange.ClasssetIsByCode", "1", "ClasssetArrange.CardNumFrom", "2", "FlowExec.IsDebug", "0",
                             "WELVALIA.debug", "0", "WELVALIA.DebugUidList", "-1")
            StandIn.Rows("humanly", "hum_classset", "humcs_id INTEGER, humcs_code TEXT", {1, "D"}, {2, "N"})
        End Sub

        Private Shared Function Csv(content As String) As IO.Stream
            Return New IO.MemoryStream(StandIn.Big5.GetBytes(content))
        End Function

        ' The roster's days and people reach the checks and the import as the procedures expect
        ' them (each procedure answers only for exactly that input).
        <Fact>
        Public Sub RosterIsCheckedAndImported()
            StandIn.Rows("WELVALIA", "WELVALIA.CommonClass.ClasssetArrange.ImportMode1_1", "workid TEXT, msg TEXT, xml TEXT", {"A02", "查無此人", People})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.ClasssetArrange.ImportBase_1", "line INTEGER, msg TEXT, xml TEXT", {2, "班別不存在", Days})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.ClasssetArrange.ImportMode1_2", "stored INTEGER, xml TEXT, cardNumFrom TEXT", {4, Days, "2"})
            Dim roster = ImportMode1.GetInstance(2026, 2)
            Assert.True(roster.Load(Csv(RosterFile), 1))
            Assert.Equal("查無此人", roster.CheckUser().Rows(0)("msg"))
            Assert.Equal("班別不存在", roster.CheckClassset().Rows(0)("msg"))
            Assert.True(roster.Import())
            Assert.Equal("D", roster("A01", 1))
            StandIn.Settings("ClasssetArrange.ClasssetIsByCode", " 1")
            Assert.True(ImportBase.SysArgClasssetIsByCode)
        End Sub

        ' Department variant: the checks need the manager's uid; shift ids in the answers turn
        ' back into the uploaded codes, an unknown one into the text uploaded at that position.
        <Fact>
        Public Sub DepartmentRosterNamesTheShiftsWithoutRights()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.ClasssetArrange.ImportModeDept_2", "workid TEXT, cs1 INTEGER, dated TEXT, pos INTEGER, cs2 INTEGER, uid INTEGER",
                         {"A01", 2, "2026-2-3", 3, 2, 9}, {"A02", 999999, "2026-2-1", 1, 999999, 9})
            Dim roster = CType(ImportModeDept.GetInstance(2026, 2), ImportModeDept)
            Assert.True(roster.Load(Csv(RosterFile), 1))
            Assert.Throws(Of Exception)(Function() roster.CheckUserPower())
            roster.SetUid(9)
            Dim answer = roster.CheckUserPower()
            Assert.Equal("無此班別排班權限：N", answer.Rows(0)(1))
            Assert.Equal("無此班別排班權限：X(不存在的班別代碼)", answer.Rows(1)(4))
        End Sub

        ' An empty day keeps its position, so an unknown code after it is named from its own cell,
        ' and the line of "A1" is not the line of "A10".
        <Fact>
        Public Sub UnknownCodeAfterAnEmptyDayIsNamed()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.ClasssetArrange.ImportModeDept_2", "workid TEXT, cs1 INTEGER, dated TEXT, pos INTEGER, cs2 INTEGER, uid INTEGER",
                         {"A1", 999999, "2026-2-3", 3, 999999, 9})
            Dim roster = CType(ImportModeDept.GetInstance(2026, 2), ImportModeDept)
            Assert.True(roster.Load(Csv("workid," & String.Join(",", Enumerable.Range(1, 28)) & vbCrLf &
                                        "A10,D,N,N" & New String(","c, 25) & vbCrLf & "A1,D,,Q" & New String(","c, 25) & vbCrLf), 1))
            roster.SetUid(9)
            Assert.Equal("無此班別排班權限：Q(不存在的班別代碼)", roster.CheckUserPower().Rows(0)(1))
        End Sub

        ' Per-date layout (readType 2): a header of shift codes, then one row per day of work ids;
        ' each entry carries the shift id of its column's code.
        <Fact>
        Public Sub PerDateRosterGivesOneEntryPerWorkId()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.ClasssetArrange.ImportMode1_3", "stored INTEGER, xml TEXT",
                         {2, "<root><param workid=""A01"" dated=""2026-2-5"" classset=""1"" line=""1"" position=""2"" OrginalClassset=""D"" />" &
                             "<param workid=""A02"" dated=""2026-2-5"" classset=""2"" line=""1"" position=""3"" OrginalClassset=""N"" /></root>"})
            Dim roster = CType(ImportModeDept.GetInstance(2026, 2), ImportModeDept)
            Assert.True(roster.Load(Csv("day,note,D,N" & vbCrLf & "5,,A01,A02" & vbCrLf), 2))
            Assert.True(roster.Import_CampusSecurities())
        End Sub

        ' ZALVIRIO: the import's answer rows count as errors (err_code > 0) or alerts (0); any
        ' error fails the import, and the employee-days it names are recomputed.
        <Fact>
        Public Sub ZalvirioImportCountsErrorsAndAlerts()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.ClasssetArrange.ImportModeDeptZALVIRIO_3", "err_code INTEGER, msg TEXT, admin INTEGER",
                         {0, "連續上班", 5}, {3, "無此班別", 5})
            Dim roster = CType(ImportModeDeptZALVIRIO.GetInstance(2026, 2), ImportModeDeptZALVIRIO)
            Assert.True(roster.Load(Csv(RosterFile), 1))
            Assert.False(roster.Import(5))
            Assert.Equal(1, roster.CountImportError)
            Assert.Equal(1, roster.CountImportAlert)
            StandIn.Exec("humanly", "delete from [WELVALIA.CommonClass.ClasssetArrange.ImportModeDeptZALVIRIO_3] where err_code > 0")
            roster = CType(ImportModeDeptZALVIRIO.GetInstance(2026, 2), ImportModeDeptZALVIRIO)
            roster.Load(Csv(RosterFile), 1)
            Assert.True(roster.Import(5))
        End Sub

        ' ZALVIRIO: importing the same roster again after its counts were read is judged on the
        ' new answer, not on the counts of the first one.
        <Fact>
        Public Sub ZalvirioReimportIsJudgedOnItsOwnAnswer()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.ClasssetArrange.ImportModeDeptZALVIRIO_3", "err_code INTEGER, msg TEXT, admin INTEGER", {3, "無此班別", 5})
            Dim roster = CType(ImportModeDeptZALVIRIO.GetInstance(2026, 2), ImportModeDeptZALVIRIO)
            Assert.True(roster.Load(Csv(RosterFile), 1))
            Assert.False(roster.Import(5))
            Assert.Equal(1, roster.CountImportError)
            StandIn.Exec("humanly", "delete from [WELVALIA.CommonClass.ClasssetArrange.ImportModeDeptZALVIRIO_3]")
            Assert.True(roster.Import(5))
            Assert.Equal(0, roster.CountImportError)
        End Sub

        ' A roster manager's department rows and root dn.
        <Fact>
        Public Sub ManagerDataAndRootDn()
            StandIn.Rows("humanly", "WELVALIA.CommonClass.ClasssetArrange.ManagerUtility_1", "uid INTEGER, dn TEXT", {9, "ou=ward,o=h"}, {8, "ou=lab,o=h"})
            StandIn.Rows("humanly", "WELVALIA.CommonClass.ClasssetArrange.ManagerUtility_2", "dn TEXT, uid INTEGER", {"o=h", 9})
            Assert.Equal("ou=ward,o=h", ManagerUtility.GetMenagerData(9).Rows(0)("dn"))
            Assert.Equal("o=h", ManagerUtility.GetMenagerRootDn(9))
        End Sub
    End Class
End Namespace
