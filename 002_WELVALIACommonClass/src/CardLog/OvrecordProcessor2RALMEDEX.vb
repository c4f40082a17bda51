' Sets overtime in and out times from the work record and shift, logging and returning False when
' there is no attendance. Before the shift, the in time is the clock-in and the out time is the
' shift start. During the shift, the out time is clipped to the overtime end or the clock-out.
' After the shift, the in time comes from the base inObj and the out time is the clock-out,
' replaced by the latest swipe near the overtime window when the clock-out equals the in time.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Utility

Namespace CardLog
Public Class OvrecordProcessor2RALMEDEX
    Inherits OvrecordProcessor2
    Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub
    Public Overrides Function Process() As Boolean
        EZFn.DeBugWrite("TypeName=" + Me.[GetType]().Namespace + "." + Me.[GetType]().Name)
        If Not HaveAttend() Then
            CronUtility.Log("OvrecordProcessor2", "HaveAttend()=False 未有簽到退卡")
            Return False
        End If
        EZFn.DeBugWrite("ovrecordprocessor2.Process")
        EZFn.DeBugWrite("===============================")
        EZFn.DeBugWrite("p_Classset.AmstDatetime:" & p_Classset.AmstDatetime)
        EZFn.DeBugWrite("OverTimeObject.Sdatetime:" & OverTimeObject.Sdatetime)
        EZFn.DeBugWrite("p_Classset.PmetDatetime:" & p_Classset.PmetDatetime)
        EZFn.DeBugWrite("Wkrecord.Amst:" & Wkrecord.Amst)
        EZFn.DeBugWrite("Wkrecord.AmstSeat:" & Wkrecord.AmstSeat)
        EZFn.DeBugWrite("OverTimeObject.Sdatetime:" & OverTimeObject.Sdatetime)
        EZFn.DeBugWrite("Wkrecord.Pmet:" & Wkrecord.Pmet)
        EZFn.DeBugWrite("Wkrecord.PmetSeat:" & Wkrecord.PmetSeat)
        EZFn.DeBugWrite("OverTimeObject.Edatetime:" & OverTimeObject.Edatetime)
        If p_Classset.AmstDatetime >= OverTimeObject.Sdatetime Then
            '在上班之前開始的加班
            DebugPrint("在上班之前開始的加班")
            ' Pre-shift overtime runs from the actual clock-in to the scheduled shift start,
            ' whatever times the application holds.
            OverTimeObject.InDatetimeObject.SetValue(Wkrecord.Amst, Wkrecord.AmstSeat)
            OverTimeObject.OutDatetimeObject.SetValue(p_Classset.AmstDatetime, "")
        ElseIf OverTimeObject.Sdatetime < p_Classset.PmetDatetime Then
            '在上班期間的加班
            DebugPrint("在上班期間的加班")
            ' Leaves the in time unchanged when the worker clocked in after the overtime start.
            If Wkrecord.Amst <= OverTimeObject.Sdatetime Then
                OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
            End If
            If Wkrecord.Pmet >= OverTimeObject.Edatetime Then
                OverTimeObject.OutDatetimeObject.Datetime = OverTimeObject.Edatetime
            Else
                OverTimeObject.OutDatetimeObject.SetValue(Wkrecord.Pmet, Wkrecord.PmetSeat)
            End If
        Else
            '在下班之後開始的加班
            DebugPrint("在下班之後開始的加班")
            OverTimeObject.InDatetimeObject.SetValue(inObj)
            DebugPrint("inObj.Datetime(最早可以加班的時間): " & inObj.Datetime)

            ' The out time defaults to the recorded clock-out.
            Dim strPmet As String = Wkrecord.Pmet
            ' When the clock-out equals the in time, one swipe would serve as both. Instead, the
            ' latest swipe for this uid is used, searched from range minutes before the overtime
            ' start to range minutes after its end. For example, a range of 30 with overtime from
            ' 18:00 to 20:00 searches 17:30 to 20:30.
            If Wkrecord.Pmet = inObj.Datetime And Not String.IsNullOrEmpty(Wkrecord.Pmet) Then
                '設定可提前上班的時間
                Dim iOverAppl = Integer.Parse(CStr(Param.Current.Application("OverAppl.OverTimeRange")))
                Dim ctkMstOT As GenericDb = GenericDb.GetDbInstance
                ctkMstOT.NewCommand("dcard")
                ctkMstOT.CommandType = CommandType.Text
                ctkMstOT.CommandText = "select MAX(crdcl_signtime) pmet " & vbNewLine
                ctkMstOT.CommandText &= " from dcard.dbo.cardlog " & vbNewLine
                ctkMstOT.CommandText &= "where crdcl_signtime " & _
                                    "between DATEADD(MINUTE ," & (iOverAppl * -1) & ",'" & OverTimeObject.Sdatetime.ToString("yyyy-MM-dd HH:mm:ss") & "') " & _
                                    "and dateadd(MINUTE," & iOverAppl & ",'" & OverTimeObject.Edatetime.ToString("yyyy-MM-dd HH:mm:ss") & "')" & vbNewLine
                ctkMstOT.CommandText &= " and crdcl_uid=" & OverTimeObject.Uid
                ' Reads the pmet column of the single result row and formats it as yyyy-MM-dd
                ' HH:mm:ss.
                Dim dtMstOT As DateTime = DateTime.Parse(ctkMstOT.GetDataTable("").Rows(0).Item("pmet").ToString)
                strPmet = dtMstOT.ToString("yyyy-MM-dd HH:mm:ss")
                EZFn.DeBugWrite("iOverAppl:" & iOverAppl)
                EZFn.DeBugWrite("strPmet:" & strPmet)

                OverTimeObject.OutDatetimeObject.SetValue(CDate(strPmet), Wkrecord.PmetSeat)
            End If
            ' Applies strPmet, which is either the queried swipe or the recorded clock-out, with
            ' the clock-out seat.
            OverTimeObject.OutDatetimeObject.SetValue(CDate(strPmet), Wkrecord.PmetSeat)

        End If
        Return True
    End Function
End Class
End Namespace
