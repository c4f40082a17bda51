' Treats the day as Ok when worked minutes plus leave minutes from notes of types 4, 5 and 6 cover
' the scheduled minutes; otherwise it defers to the standard judge.
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.CardLog

Namespace humanly
Public Class WkrecordClassset_Ellatec : Inherits WkrecordClasssetStandard

    Protected Overrides Function GetAbnormalStatus() As Anomaly.AbnormalStatus
        EZFn.DeBugWrite("WkrecordClassset_Ellatec，教育部核判程式。")

        Dim hnd As New HumNoteDetailVaid(UserDataValue.Uid, Classset, "4|5|6")
        hnd.Initialize()
        EZFn.DeBugWrite("Wkrecord.Aminps=" & Wkrecord.Aminps.ToString)
        EZFn.DeBugWrite("Wkrecord.Pminps=" & Wkrecord.Pminps.ToString)
        EZFn.DeBugWrite("hnd.SEDatetimeTotalMins=" & hnd.SEDatetimeTotalMins.ToString)
        EZFn.DeBugWrite("Classset.Aminps=" & Classset.Aminps.ToString)
        EZFn.DeBugWrite("Classset.Pminps=" & Classset.Pminps.ToString)
        ' E.g. 200 + 180 worked minutes and 100 leave minutes make 480, which meets a 240 + 240
        ' schedule, so the day is Ok.
        If Wkrecord.Aminps + Wkrecord.Pminps + hnd.SEDatetimeTotalMins >= Classset.Aminps + Classset.Pminps Then

            Return Anomaly.AbnormalStatus.Ok

        Else
            Return MyBase.GetAbnormalStatus()

        End If

    End Function
End Class
End Namespace
