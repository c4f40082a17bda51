' Works out a user's four attendance swipes for one day from card records that carry no card type,
' by testing each swipe against the class times in p_Classset. ProcessCardlog loads the rows
' through GetCardlog, records every sign time in CardLogHt and counts the rows in CardlogNumber.
' It then passes each row to AddItem, which tries AmstTest, AmetTest, PmstTest and PmetTest in
' that order and stores the row in the first slot that accepts it. If no pmet swipe was found and
' IsLastCardAsPmet allows it, the last row may become the pmet swipe. A one-row day then goes to
' the overridable ProcessNoSetSigntime hook.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports System.Data
Imports WELVALIA.CommonClass.humanly

Namespace CardLog
Public Class CardLogProcessorWithoutDutycode
    Inherits CardLogProcessorBase

    ''' <summary>
    ''' Shared, so it can be called without an instance. It runs the procedure on the "dcard"
    ''' connection for the given user and range, logging the parameters before it executes.
    ''' </summary>
    Public Shared Function GetCardlog(ByVal uid As Integer, ByVal sdate As Date, ByVal edate As Date) As DataTable
        Dim conn As GenericDb = GenericDb.GetDbInstance()
        conn.NewCommand("dcard")
        conn.CommandText = "[WELVALIA.CommonClass.CardLog.CardLogProcessorWithoutDutycode_1]"
        conn.CommandType = CommandType.StoredProcedure
        conn.ParametersAdd("@__uid", uid)
        conn.ParametersAdd("@__sdatetime", sdate)
        conn.ParametersAdd("@__edatetime", edate)
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("取得此期間的刷卡記錄")
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("set @__uid=" & uid)
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("set @__sdatetime=" & sdate)
        WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("set @__edatetime = " & edate)
        Dim dt As DataTable = conn.GetDataTable("")
        Return dt
    End Function

    Sub New(ByVal uid As Integer, ByVal dated As DateTime, ByVal classset As hum_classset.HumClasssetStruct)
        MyBase.New(uid, dated, classset)
    End Sub

    ''' <summary>
    ''' Accepts a swipe only if it is no later than 30 minutes before the class amet time and, when
    ''' an amst is already held, earlier than that amst. For example, with amet at 12:00 a swipe at
    ''' 11:45 is refused, while swipes at 08:05 then 07:58 both pass and 07:58 ends up stored.
    ''' </summary>
    Protected Overridable Function AmstTest(ByVal row As DataRow) As Boolean
        '規則：
        '1. 若班別中沒有 amst，此卡不會當 amst
        '2. 不能明顯高於 amet-30 分鐘以後
        '3. 若已有 amst 刷卡記錄，此卡時間要小於 amst 刷卡記錄，且小於班別的 amet 時間
        If Not cardnum.NeedAmst Then
            Return False
        End If
        If p_AttendAmst.IsClosed Then Return False
        Dim cardlogTime As DateTime = CardLogProcessorBase.GetSigntime(row)

        If cardlogTime > p_Classset.AmetDatetime.AddMinutes(-30) Then Return False
        If Not p_AttendAmst.HasValue Then Return True
        If cardlogTime < p_AttendAmst.Datetime And cardlogTime < p_Classset.AmetDatetime Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Accepts a swipe inside the window from the class amet time to AmetRangeDatetime. Once an
    ''' amet is held, a later swipe replaces it only if it also lies after the class amst and before
    ''' the class pmst, so the latest valid swipe wins.
    ''' </summary>
    Protected Overridable Function AmetTest(ByVal row As DataRow) As Boolean
        '規則：
        '1. 若班別中沒有 amet，此卡不會當 amet
        '2. 刷卡時間要>= amet 且 <= amet + 1.5 小時
        '3. amet  > amst
        '4. 若已有 amet 刷卡記錄，此卡記錄大於 amet 刷卡記錄，且小於 pmst時間(班別)。 才是此卡的最佳記錄。
        If Not cardnum.NeedAmet And cardnum.IsHumClasssetCardNumEnable Then
            ' Not binds tighter than And, so the slot is skipped only when amet is not needed and
            ' IsHumClasssetCardNumEnable is true.
            Return False
        End If
        '2006/10/2 增加  刷入\刷退 ct=false 此卡關閉，不可使用.----------
        If p_AttendAmet.IsClosed Then Return False

        Dim cardlogTime As DateTime = CardLogProcessorBase.GetSigntime(row)
        If Not TimeCalculate.DatetimeBetween(cardlogTime, p_Classset.AmetDatetime, p_Classset.AmetRangeDatetime) Then Return False
        If Not p_AttendAmet.HasValue Then Return True
        If cardlogTime > p_Classset.AmstDatetime And cardlogTime < p_Classset.PmstDatetime Then
            '修改為取最後一筆刷卡記錄
            If cardlogTime > p_AttendAmet.Datetime Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Accepts a swipe in the window from PmstRangeDatetime to the class pmst time and keeps the
    ''' earliest such swipe.
    ''' </summary>
    Protected Overridable Function PmstTest(ByVal row As DataRow) As Boolean
        '規則
        'pmst < 已知上班刷卡記錄
        If Not cardnum.NeedPmst And cardnum.IsHumClasssetCardNumEnable Then Return False
        If p_AttendPmst.IsClosed Then Return False
        Dim cardlogTime As DateTime = CardLogProcessorBase.GetSigntime(row)
        '2006/9/7
        '因上面新規則的關係所以要修改敘述內容如下
        If Not TimeCalculate.DatetimeBetween(cardlogTime, p_Classset.PmstRangeDatetime, p_Classset.PmstDatetime) Then Return False
        If Not p_AttendPmst.HasValue Then Return True
        If cardlogTime < p_AttendPmst.Datetime Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Unlike the other tests, no class time window applies here. Any swipe later than the held
    ''' pmet passes, but only on days that already have an amst swipe.
    ''' </summary>
    Protected Overridable Function PmetTest(ByVal row As DataRow) As Boolean
        '規則，
        'pmet > 已知下班刷卡記錄
        If Not cardnum.NeedPmet And cardnum.IsHumClasssetCardNumEnable Then Return False
        If p_AttendPmet.IsClosed Then Return False
        '2009/8/21 add正常下班卡才會讀取追溯此筆刷卡記錄
        If Not p_AttendAmst.HasValue Then
            EZFn.DeBugWrite("CardLogProcessorWithoutDutycode.PmetTest.p_AttendAmst.HasValue = False(沒有上班簽到，下班簽退就不用抓了。)")
            Return False
        End If
        Dim cardlogTime As DateTime = CardLogProcessorBase.GetSigntime(row)
        '2006/9/7
        '因上面新規則的關係所以要修改敘述內容如下
        If cardlogTime > p_AttendPmet.Datetime Then Return True
        Return False
    End Function

    ''' <summary>
    ''' The test order decides ownership: each row fills at most one slot, so a swipe taken as amst
    ''' is never considered for amet, pmst or pmet.
    ''' </summary>
    Protected Overridable Sub AddItem(ByVal row As DataRow)
        If AmstTest(row) Then
            p_AttendAmst.SetValue(CardLogProcessorBase.GetSigntime(row), row("crdcl_doorid"))
            EZFn.DeBugWrite("set amst:" & CardLogProcessorBase.GetSigntime(row))
            Return
        End If
        If AmetTest(row) Then
            p_AttendAmet.SetValue(CardLogProcessorBase.GetSigntime(row), row("crdcl_doorid"))
            EZFn.DeBugWrite("set amet:" & CardLogProcessorBase.GetSigntime(row))
            Return
        End If
        If PmstTest(row) Then
            p_AttendPmst.SetValue(CardLogProcessorBase.GetSigntime(row), row("crdcl_doorid"))
            EZFn.DeBugWrite("set pmst:" & CardLogProcessorBase.GetSigntime(row))
            Return
        End If
        If PmetTest(row) Then
            p_AttendPmet.SetValue(CardLogProcessorBase.GetSigntime(row), row("crdcl_doorid"))
            EZFn.DeBugWrite("set pmet:" & CardLogProcessorBase.GetSigntime(row))
            Return
        End If
    End Sub

    ''' <summary>
    ''' True for every setting value except exactly "0".
    ''' </summary>
    Private ReadOnly Property IsLastCardAsPmet() As Boolean
        Get
            If Param.Current.Application("CardLogProcessor.IsLastCardAsPmet") = "0" Then Return False
            Return True
        End Get
    End Property

    Protected Overrides Sub ProcessCardlog()
        '取得刷卡記錄
        Dim dt As DataTable = GetCardlog(p_Uid, Sdatetime, Edatetime)
        CardlogNumber = dt.Rows.Count
        EZFn.DeBugWrite("ProcessCardlog")
        For Each row As DataRow In dt.Rows
            EZFn.DeBugWrite("crdcl_signtime" & CommonClass.humanly.HumanlyUtility.DbAutoDatetime(row("crdcl_signtime")))
            CardLogHt.Add((CardLogHt.Count + 1).ToString, row("crdcl_signtime"))
        Next
        For Each row As DataRow In dt.Rows
            AddItem(row)
        Next

        '以最後一筆刷卡記錄為下班時間。
        EZFn.DeBugWrite("是否已有抓到下班卡=" & p_AttendPmet.HasValue)
        If IsLastCardAsPmet = True Then
            '完全沒有下班打卡.
            If Not p_AttendPmet.HasValue Then
                '但是一天只打一次，那麼第一次就是上班準時記錄，第二次才是真的下班
                '以一整天的最後一次記錄當一當下班記錄。
                '但是有時候 在打卡的希望多打一下，怕會失敗。
                EZFn.DeBugWrite("沒有抓到下班卡,再試一次,一天中的最後一卡當下班卡")
                ' Uses the last row in the order the procedure returned the rows. At least two
                ' rows are required, so a single swipe is never turned into a pmet here.
                If dt.Rows.Count > 1 Then
                    Dim chk As Boolean = True
                    If p_AttendPmst.Datetime = CardLogProcessorBase.GetSigntime(dt.Rows(dt.Rows.Count - 1)) Then
                        EZFn.DeBugWrite("班別最後一卡是下班開始時間，不得做為最後一卡:" & CardLogProcessorBase.GetSigntime(dt.Rows(dt.Rows.Count - 1)).ToString("yyyyMMdd HH:mm"))
                        chk = False
                    End If
                    ' The last swipe is also refused if it is earlier than Amst plus 5 minutes.
                    ' For example, with amst at 08:00 a last swipe at 08:03 is refused and one at
                    ' 17:30 is stored.
                    If CardLogProcessorBase.GetSigntime(dt.Rows(dt.Rows.Count - 1)) < Amst.Datetime.AddMinutes(5) Then
                        EZFn.DeBugWrite("'班別最後一卡刷卡時間< Amst+5分鐘，不應為刷退卡。:" & CardLogProcessorBase.GetSigntime(dt.Rows(dt.Rows.Count - 1)).ToString("yyyyMMdd HH:mm"))
                        chk = False
                    End If
                    If chk Then
                        EZFn.DeBugWrite("設定最後一卡為:" & CardLogProcessorBase.GetSigntime(dt.Rows(dt.Rows.Count - 1)).ToString("yyyyMMdd HH:mm"))
                        p_AttendPmet.SetValue(CardLogProcessorBase.GetSigntime(dt.Rows(dt.Rows.Count - 1)), dt.Rows(dt.Rows.Count - 1)("crdcl_doorid"))
                    End If
                End If
            End If
        End If
        ' A one-row day goes to ProcessNoSetSigntime, which does nothing here and is left for
        ' derived classes to override.
        If CardlogNumber = 1 Then
            ProcessNoSetSigntime(dt.Rows(0))
        End If

        DebugPrint("no dutycode")
        EZFn.DeBugWrite("amst:" & Amst.Datetime.ToString("yyyyMMdd HH:mm"))
        EZFn.DeBugWrite("amet:" & Amet.Datetime.ToString("yyyyMMdd HH:mm"))
        EZFn.DeBugWrite("pmst:" & Pmst.Datetime.ToString("yyyyMMdd HH:mm"))
        EZFn.DeBugWrite("pmet:" & Pmet.Datetime.ToString("yyyyMMdd HH:mm"))
    End Sub

    Protected Overridable Sub ProcessNoSetSigntime(ByVal row As DataRow)
    End Sub

End Class
End Namespace
