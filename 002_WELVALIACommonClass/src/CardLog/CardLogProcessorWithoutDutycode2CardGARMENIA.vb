' Differs from its two-card parent only in construction: after the base setup, a free-card Cardnum
' is replaced by Cardnum(9), so later slot checks read those settings.
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db

Namespace CardLog
''' <summary>
'''原本沒有，因有行前會行後會，所以補上自由卡。
''' </summary>
''' <remarks></remarks>
Public Class CardLogProcessorWithoutDutycode2CardGARMENIA : Inherits CardLogProcessorWithoutDutycode2Card
    Public Sub New(ByVal uid As Integer, ByVal dated As DateTime, ByVal classset As hum_classset.HumClasssetStruct)
        MyBase.New(uid, dated, classset)
        If cardnum.IfCardFree Then cardnum = New Cardnum(9)
    End Sub
End Class
End Namespace
