' Classifies card rows into the Amst and Pmet slots and derives the counted times Camet, Cpmst and
' Cpmet, building directly on CardLogProcessorWithoutDutycode. The tests fill the p_Attend slots.
' The derived properties then clamp those slots against p_Classset boundaries shifted by the
' ClasssetSchedule AminpsPlusMinutes and PminpsPlusMinutes offsets. The properties chain: Cpmst
' reads Camet, and Cpmet reads IsAmstElapse and IsPmstElapse, so a change to one moves the others.
' A lone punch that no test claimed is placed in Amst or Pmet by ProcessNoSetSigntime.
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility

Namespace CardLog
Public Class CardLogProcessorWithoutDutycode2CardGARLATIA : Inherits CardLogProcessorWithoutDutycode
    Public Sub New(ByVal uid As Integer, ByVal dated As DateTime, ByVal classset As hum_classset.HumClasssetStruct)
        MyBase.New(uid, dated, classset)
    End Sub
    Protected Overrides Function AmstTest(ByVal row As DataRow) As Boolean
        ' Not binds tighter than And, so only an enabled card-count setting that needs no Amst
        ' punch stops the test here.
        If Not cardnum.NeedAmst And cardnum.IsHumClasssetCardNumEnable Then Return False
        EZFn.DeBugWrite("p_AttendAmst.IsClosed=" & p_AttendAmst.IsClosed)
        If p_AttendAmst.IsClosed Then Return False

        If Classset.ClasssetId > 0 Then
            EZFn.DeBugWrite("HumanlyUtility.Isvacation=" & HumanlyUtility.Isvacation(Uid, Dated))
            EZFn.DeBugWrite("HumanlyUtility.GetCardnum(Uid, Dated)=" & HumanlyUtility.GetCardnum(Uid, Dated))

            EZFn.DeBugWrite("Date.Compare(GetSigntime(row), Classset.ElametDatetime)" & Date.Compare(GetSigntime(row), Classset.ElametDatetime))
            '上班簽到是1 但是簽到時間 > 最晚上班簽到時間。
            If HumanlyUtility.GetCardnum(Uid, Dated) = 9 And GetSigntime(row) >= Classset.ElametDatetime And Not HumanlyUtility.Isvacation(Uid, Dated) Then
                Return False
            End If
        End If
        Dim tmpSigntime As Date = GetSigntime(row)
        ' Any punch that passes the checks above fills an empty Amst slot, even when it is the
        ' day's only punch.
        If Not p_AttendAmst.HasValue Then Return True
        EZFn.DeBugWrite("p_Classset.ClasssetId=" & p_Classset.ClasssetId)
        EZFn.DeBugWrite("tmpSigntime=" & tmpSigntime)
        EZFn.DeBugWrite("p_AttendAmst.Datetime=" & p_AttendAmst.Datetime)
        EZFn.DeBugWrite("p_Classset.AmstDatetime=" & p_Classset.AmstDatetime)


        EZFn.DeBugWrite("p_AttendAmst.Datetime.ToString(""mm:ss"")=" & p_AttendAmst.Datetime.ToString("mm:ss"))
        ' For ClasssetId 0 and a punch not exactly at AmstDatetime, a stored Amst at 00:00:00 or
        ' later than the punch is replaced. For any class set, an earlier punch before
        ' AmetDatetime replaces it, keeping the earliest.
        If p_Classset.ClasssetId = 0 And Date.Compare(tmpSigntime, p_Classset.AmstDatetime) <> 0 Then
            If p_AttendAmst.Datetime.ToString("HH:mm:ss") = "00:00:00" Then Return True
            If Date.Compare(tmpSigntime, p_AttendAmst.Datetime) < 0 Then Return True
        End If
        If Date.Compare(tmpSigntime, p_AttendAmst.Datetime) < 0 And Date.Compare(tmpSigntime, p_Classset.AmetDatetime) < 0 Then
            Return True
        End If
        Return False
    End Function
    Protected Overrides Function PmetTest(ByVal row As System.Data.DataRow) As Boolean
        EZFn.DeBugWrite("PmetTest")
        EZFn.DeBugWrite("GetSigntime(row)=" & GetSigntime(row))
        EZFn.DeBugWrite("Classset.AmstDatetime=" & Classset.AmstDatetime)
        ' Punches before AmstDatetime never become Pmet; later ones go to the inherited test.
        If Date.Compare(GetSigntime(row), Classset.AmstDatetime) < 0 Then Return False
        Return MyBase.PmetTest(row)
    End Function
    Protected Overrides ReadOnly Property Camet() As Date
        Get
            ' A stored Pmet before AmetDatetime is returned unchanged as Camet.
            If Date.Compare(p_AttendPmet.Datetime, p_Classset.AmetDatetime) < 0 Then
                '如果下班簽到時間 < 正常上班時間  (未遲到)
                '上班簽到在最晚時間前 or 1:02 ->1:00 or 1:02
                '上班簽到在最晚時間後 -> 1:00
                '上班漏簽 -> 13:01 or 13:02
                Return p_AttendPmet.Datetime
            Else
                '未簽到 or 遲到 -> 13:00 or 13:02   M:Dated 12:00
                Dim dtElametDatetime As Date
                dtElametDatetime = p_Classset.ElametDatetime
                ' Shifts ElametDatetime by AminpsPlusMinutes; e.g. Elamet 12:30 plus 30 gives
                ' 13:00.
                dtElametDatetime = dtElametDatetime.AddMinutes(ClasssetSchedule.AminpsPlusMinutes)

                '未到只能加1:00 case:1063-掃描20170404184135.pdf
                '                        若未到，後到打卡，比照公告，以最後打卡為準正常上班時間-延後30分鐘

                EZFn.DeBugWrite("IsAmstElapse=" & IsAmstElapse)
                ' That shifted Elamet caps the stored Pmet only when IsAmstElapse and
                ' HumNoteDetail.PmOutComplete both hold.
                If IsAmstElapse Then
                    If HumNoteDetail.PmOutComplete Then
                        '遲到，後到
                        EZFn.DeBugWrite("早上彈性遲到and下午完全請假")
                        Return TimeCalculate.Least_datetime(p_AttendPmet.Datetime, dtElametDatetime)
                    End If
                End If

                '沒到，晚到 要多加指定分鐘數(1060行，註解掉，暫不用)，加到等於下班時間 -> if 下班時間>1:02 不是一起延長到1:02  case: 掃描20170404183950.pdf
                dtElametDatetime = p_Classset.AmetDatetime
                ' Otherwise the base becomes AmetDatetime shifted by the same minutes.
                dtElametDatetime = dtElametDatetime.AddMinutes(ClasssetSchedule.AminpsPlusMinutes)

                ' A stored Pmet after ElametDatetime returns the shifted Amet outright; otherwise
                ' the earlier of the stored Amet and the shifted Amet is used. E.g. Amet 12:00
                ' plus 2 gives 12:02, and a stored Amet of 11:55 yields 11:55.
                If DateTime.Compare(p_AttendPmet.Datetime, p_Classset.ElametDatetime) > 0 Then
                    '13:02 or 13:03
                    Return dtElametDatetime
                Else
                    Return TimeCalculate.Least_datetime(p_AttendAmet.Datetime, dtElametDatetime)
                End If
            End If
        End Get
    End Property
    Protected Overrides ReadOnly Property Cpmst() As Date
        Get
            ' Reads Camet: when the stored Amst is later than Camet, Cpmst is the later of Amst
            ' and PmstSignStartDatetime; otherwise the inherited value stands.
            If Date.Compare(p_AttendAmst.Datetime, Camet) > 0 Then
                Return TimeCalculate.Greatest_datetime(p_AttendAmst.Datetime, p_Classset.PmstSignStartDatetime)
            End If
            Return MyBase.Cpmst
        End Get
    End Property

    Protected Overrides ReadOnly Property IsPmstElapse() As Boolean
        Get
            EZFn.DeBugWrite("p_AttendAmst.Datetime:" & p_AttendAmst.Datetime.ToString)
            EZFn.DeBugWrite("p_Classset.PmstDatetime:" & p_Classset.PmstDatetime.ToString)

            EZFn.DeBugWrite("DateTime.Compare" & DateTime.Compare(p_AttendAmst.Datetime, p_Classset.PmstDatetime).ToString)
            EZFn.DeBugWrite("==========================")
            EZFn.DeBugWrite("p_AttendAmst.Datetime:" & p_AttendAmst.Datetime.ToString)
            EZFn.DeBugWrite("p_Classset.ElpmstDatetime:" & p_Classset.ElpmstDatetime)

            EZFn.DeBugWrite("DateTime.Compare" & DateTime.Compare(p_AttendAmst.Datetime, p_Classset.ElpmstDatetime).ToString)
            ' Closed range check; e.g. with Pmst 13:00 and Elpmst 13:30, a stored Amst of 13:10
            ' gives True and 12:50 gives False.
            If (DateTime.Compare(p_AttendAmst.Datetime, p_Classset.PmstDatetime) >= 0) And (DateTime.Compare(p_AttendAmst.Datetime, p_Classset.ElpmstDatetime) <= 0) Then Return True
            Return False
        End Get
    End Property
    Protected Overrides ReadOnly Property Cpmet() As Date
        Get
            EZFn.DeBugWrite("Cpmet")
            EZFn.DeBugWrite("IsAmstElapse=" & IsAmstElapse)
            EZFn.DeBugWrite("IsPmstElapse=" & IsPmstElapse)
            EZFn.DeBugWrite("p_AttendPmet.Datetime=" & p_AttendPmet.Datetime)
            EZFn.DeBugWrite("p_Classset.ElpmetDatetime=" & p_Classset.ElpmetDatetime)
            EZFn.DeBugWrite("p_Classset.PmetDatetime=" & p_Classset.PmetDatetime)
            ' Either lateness flag moves the cap from PmetDatetime to ElpmetDatetime. Both caps
            ' add PminpsPlusMinutes, and a stored Pmet earlier than the cap is kept as punched;
            ' e.g. Pmet 17:00 plus 0 minutes and a 17:40 punch give 17:00.
            If IsAmstElapse Or IsPmstElapse Then  '遲到
                '請假
                EZFn.DeBugWrite("下午彈性遲到")
                Dim csAmstSignStartDatetime As Date = p_Classset.ElpmetDatetime
                csAmstSignStartDatetime = csAmstSignStartDatetime.AddMinutes(ClasssetSchedule.PminpsPlusMinutes)
                EZFn.DeBugWrite("增減時數後csAmstSignStartDatetime" & csAmstSignStartDatetime)
                '彈性工時班，工作時間 08:00 ~ 17:00，下午彈性時間為下午 13.5 小 時內自選之連續休息時間。
                '若員工到 14:00，只休息 1 小時，故以實到為準，不加上 3.5 小時。
                Return TimeCalculate.Least_datetime(p_AttendPmet.Datetime, csAmstSignStartDatetime)
            Else
                Dim csAmstSignStartDatetime As Date = p_Classset.PmetDatetime
                csAmstSignStartDatetime = csAmstSignStartDatetime.AddMinutes(ClasssetSchedule.PminpsPlusMinutes)
                EZFn.DeBugWrite("TimeCalculate.Least_datetime(p_AttendPmet.Datetime, p_Classset.PmetDatetime)=" & TimeCalculate.Least_datetime(p_AttendPmet.Datetime, csAmstSignStartDatetime))
                Return TimeCalculate.Least_datetime(p_AttendPmet.Datetime, csAmstSignStartDatetime)
            End If
        End Get
    End Property

    Protected Overrides Sub ProcessNoSetSigntime(ByVal row As DataRow)
        Dim myDatetime As Date = GetSigntime(row)
        Dim myDoorid As String = row("crdcl_doorid")
        ' Acts only for a one-punch day whose punch no test put in Amst or Pmet.
        If CardlogNumber = 1 And Not p_AttendAmst.HasValue And Not p_AttendPmet.HasValue Then
            EZFn.DeBugWrite("只有一筆刷卡紀錄且未被當作各時段刷卡，若較靠近上班" & "則為上班卡")
            ' The nearer of Amst and Pmet wins, with ties going to Amst; e.g. Amst 08:00, Pmet
            ' 17:00, punch 13:00: 300 minutes after versus 240 before, so Pmet.
            If myDatetime.Subtract(Classset.AmstDatetime).TotalMinutes > Classset.PmetDatetime.Subtract(myDatetime).TotalMinutes Then
                p_AttendPmet.SetValue(myDatetime, myDoorid)
            Else
                p_AttendAmst.SetValue(myDatetime, myDoorid)
            End If
        End If
    End Sub
End Class
End Namespace
