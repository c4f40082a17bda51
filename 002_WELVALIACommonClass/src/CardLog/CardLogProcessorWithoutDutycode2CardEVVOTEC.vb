' Decides which attendance slot (Amst, Amet, Pmst or Pmet) a card row belongs to, and places a
' lone punch that no slot took. Each test compares the row's GetSigntime value with p_Classset
' boundaries and with what the matching p_Attend slot already holds. A row's result therefore
' depends on what earlier rows stored. CardlogNumber switches several branches: with more than one
' punch an empty slot can be claimed outright, while a single punch is left to
' ProcessNoSetSigntime.
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility

Namespace CardLog
Public Class CardLogProcessorWithoutDutycode2CardEVVOTEC : Inherits CardLogProcessorWithoutDutycode2Card

    Public Sub New(ByVal uid As Integer, ByVal dated As DateTime, ByVal classset As hum_classset.HumClasssetStruct)
        MyBase.New(uid, dated, classset)
    End Sub
    Protected Overrides Function AmstTest(ByVal row As DataRow) As Boolean
        ' Not binds tighter than And, so the test stops here only when the card-count setting is
        ' enabled and needs no Amst punch; with the setting disabled the checks continue.
        If Not cardnum.NeedAmst And cardnum.IsHumClasssetCardNumEnable Then Return False
        EZFn.DeBugWrite("p_AttendAmst.IsClosed=" & p_AttendAmst.IsClosed)
        If p_AttendAmst.IsClosed Then Return False

        Dim tmpSigntime As Date = GetSigntime(row)
        ' On a day with several punches, the first row that reaches an empty Amst slot is taken
        ' without any time check.
        If Not p_AttendAmst.HasValue And CardlogNumber > 1 Then Return True
        EZFn.DeBugWrite("p_Classset.ClasssetId=" & p_Classset.ClasssetId)
        EZFn.DeBugWrite("tmpSigntime=" & tmpSigntime)
        EZFn.DeBugWrite("p_AttendAmst.Datetime=" & p_AttendAmst.Datetime)
        EZFn.DeBugWrite("p_Classset.AmstDatetime=" & p_Classset.AmstDatetime)


        EZFn.DeBugWrite("p_AttendAmst.Datetime.ToString(""mm:ss"")=" & p_AttendAmst.Datetime.ToString("mm:ss"))
        ' Extra rule for ClasssetId 0 when the punch is not exactly at AmstDatetime: a stored Amst
        ' whose time part is 00:00:00 is always replaced, and otherwise any earlier punch replaces
        ' it.
        If p_Classset.ClasssetId = 0 And Date.Compare(tmpSigntime, p_Classset.AmstDatetime) <> 0 Then
            If p_AttendAmst.Datetime.ToString("HH:mm:ss") = "00:00:00" Then Return True
            If Date.Compare(tmpSigntime, p_AttendAmst.Datetime) < 0 Then Return True
        End If
        ' For every class set, an earlier punch that is still before AmetDatetime replaces the
        ' stored Amst, so the earliest morning punch is kept; e.g. stored 08:05, punch 07:58, Amet
        ' 12:00 gives True.
        If Date.Compare(tmpSigntime, p_AttendAmst.Datetime) < 0 And Date.Compare(tmpSigntime, p_Classset.AmetDatetime) < 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Overrides the base method, so calls through a base-typed reference run this
    ''' version.
    ''' </summary>
    Protected Overrides Function AmetTest(ByVal row As DataRow) As Boolean
        If Not cardnum.NeedAmet And cardnum.IsHumClasssetCardNumEnable Then Return False
        If p_AttendAmet.IsClosed Then Return False

        Dim tmpSigntime As Date = GetSigntime(row)

        If Not TimeCalculate.DatetimeBetween(tmpSigntime, p_Classset.AmetDatetime, p_Classset.AmetRangeDatetime) Then
            Return False
        ElseIf Not p_AttendAmet.HasValue And CardlogNumber > 1 Then
            Return True
        ElseIf Date.Compare(tmpSigntime, p_Classset.AmstDatetime) > 0 And Date.Compare(tmpSigntime, p_Classset.PmstDatetime) < 0 Then
            If Date.Compare(tmpSigntime, p_AttendAmet.Datetime) > 0 Then Return True
        End If
        Return False
    End Function

    Protected Overrides Function PmstTest(ByVal row As DataRow) As Boolean
        If Not cardnum.NeedPmst And cardnum.IsHumClasssetCardNumEnable Then Return False
        If p_AttendPmst.IsClosed Then Return False

        Dim tmpSigntime As Date = GetSigntime(row)
        ' Here the window runs from PmstRangeDatetime to PmstDatetime, and an earlier punch
        ' replaces the stored Pmst, keeping the earliest one.
        If Not TimeCalculate.DatetimeBetween(tmpSigntime, p_Classset.PmstRangeDatetime, p_Classset.PmstDatetime) Then
            Return False
        ElseIf Not p_AttendPmst.HasValue And CardlogNumber > 1 Then
            Return True
        ElseIf Date.Compare(tmpSigntime, p_AttendPmst.Datetime) < 0 Then
            Return True
        End If
        Return False
    End Function

    Protected Overrides Function PmetTest(ByVal row As System.Data.DataRow) As Boolean
        EZFn.DeBugWrite("PmetTest")
        EZFn.DeBugWrite("GetSigntime(row)=" & GetSigntime(row))
        EZFn.DeBugWrite("Classset.AmstDatetime=" & Classset.AmstDatetime)
        '【簽71】曾經在12/1 22:31 連續簽兩次，第一次是下班，第二次是卡鐘錯誤簽到（開一些門、收發），本系統把第二次也計算的。
        '如此，到了12/2 又連續簽兩次，則本系統會將下班卡判定為上班卡，和實際上班卡的時間配對，故顯示上下班時間正確。
        '這個筆誤逃過一次但總是逃不過第二次，本系統對於一天簽到到數次，已經累積判定出請假以及上班時間的出現時間規則如下：
        '清假時間：上班開始時間的前90分鐘內、上班開始時間的前180分鐘內也算。
        '上班時間：下午上班開始時間的後30分鐘內。
        '如此，本例的【簽71】在12/1 筆誤第二次，不算為上班時間。
        '(第一次)第一條件符合：上班開始時間的前90分鐘內 = -126 符合 
        '(第二次)第二條件符合：上班開始時間的後30分鐘內 = 9分 不符合
        '第二次非本系統判定的上班。
        If Date.Compare(GetSigntime(row), Classset.AmstDatetime) < 0 Then Return False
        If Not cardnum.NeedPmet And cardnum.IsHumClasssetCardNumEnable Then Return False
        If p_AttendPmet.IsClosed Then Return False

        '第三個條件 ： 下班簽到時間還沒存在清單中，就表示第一次進來該下班簽到時間
        '第四個條件 : 當天必須要有上班簽到卡紀錄存在(客戶說明：只有一筆簽到紀錄時，後續就不要用了。)

        '第三個條件且有上班卡且下班簽到時間大於上班的簽到時間
        If Not p_AttendAmst.HasValue And CardlogNumber > 1 Then
            EZFn.DeBugWrite("CardLogProcessorWithoutDutycode" & ".PmetTest" & ".p_AttendAmst.HasValue = False(沒有上班簽到，下班簽退就不用抓了。)")
            Return False
        ElseIf Date.Compare(GetSigntime(row), p_AttendPmet.Datetime) > 0 And CardlogNumber > 1 Then
            Return True
        Else
            '2008.9.5決定判定為下班的情況是：
            '只有兩筆刷卡紀錄
            '已超過中午 12:00，才列入考慮這第二筆為下班卡
            '至少二十幾分鐘前有上班卡
            '21:00 但是hum_note有休完or差完，而且該筆日期有上班卡，例如: 預計簽到為5:00，且8:00有上班卡
        End If
        Return False
    End Function
    Protected Overrides Sub ProcessNoSetSigntime(ByVal row As DataRow)
        Dim myDatetime As Date = GetSigntime(row)
        Dim myDoorid As String = row("crdcl_doorid")
        ' Acts only when the day has exactly one punch and no test put it in Amst or Pmet.
        If CardlogNumber = 1 And Not p_AttendAmst.HasValue And Not p_AttendPmet.HasValue Then
            EZFn.DeBugWrite("只有一筆刷卡紀錄且未被當作各時段刷卡，若較靠近上班" & "則為上班卡")
            ' Stores the punch in whichever of Amst or Pmet is nearer, with ties going to Amst;
            ' e.g. Amst 08:00, Pmet 17:00: a 13:00 punch gives 300 > 240 and becomes Pmet, while a
            ' 12:30 punch gives 270 = 270 and becomes Amst.
            If myDatetime.Subtract(Classset.AmstDatetime).TotalMinutes > Classset.PmetDatetime.Subtract(myDatetime).TotalMinutes Then
                p_AttendPmet.SetValue(myDatetime, myDoorid)
            Else
                p_AttendAmst.SetValue(myDatetime, myDoorid)
            End If
        End If
    End Sub
End Class
End Namespace
