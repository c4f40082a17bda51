' Computes a prorated winter-leave day count for anyone with under twelve months between arrival
' and Edate. GetDays must call IsPropotion first, because that call sets the shared Months field
' the formula reads; GetSDate picks the start date those months count from.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.humanly

Namespace dayoff.WinterSummer
Public Class WinterSummerRalvivel99
    Inherits WinterSummerRalvivel

    Public Sub New(ByVal vaid As Integer, ByVal days As Double, ByVal arrdate As Date, ByVal userInfo As ClassUserData)
        MyBase.New(vaid, days, arrdate, userInfo)

    End Sub
    Overrides Function GetDays() As Double
        If Not IsPropotion() Then
            Return m_Days
        End If
        If IsDebug() Then
            EZFn.Write("*****寒休按比例*****")
            EZFn.Write("vaid:" & m_Vaid)
            EZFn.Write("days:" & Days)
            EZFn.Write("m_Days:" & m_Days)
            EZFn.Write("months:" & Months)
            EZFn.Write("takeoff:" & TakeOff)
            EZFn.Write("arrdate:" & m_Arrdate)
            EZFn.Write("GetSDate(m_Arrdate):" & GetSDate(m_Arrdate))
            EZFn.Write("edate:" & Edate)
        End If

        ' Scales Days by Months/12 (Days 10 and Months 6 give 5), rounds through RoundToCeil with
        ' step 0.5, subtracts TakeOff, then caps the result at m_Days.
        Return Math.Min(RoundPolicy.RoundToCeil(Days * Months / 12, 0.5) - TakeOff, m_Days)
    End Function

    Protected Overrides Function IsPropotion() As Boolean
        Months = DateCalculate.CountMonths(m_Arrdate, Edate)
        EZFn.DeBugWrite("m_Arrdate=" & m_Arrdate)
        EZFn.DeBugWrite("Edate=" & Edate)
        EZFn.DeBugWrite("Months=" & Months)
        If Months < 0 Then
            Return False
        End If
        If Months < 12 Then
            ' Under a year, Months is recounted from GetSDate's start date, so it can differ from
            ' the first count.
            Months = DateCalculate.CountMonths(GetSDate(m_Arrdate), Edate)
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' This compares the arrival year with Edate, not with Now.
    ''' </summary>
    Protected Function GetSDate(ByVal arrDate As Date) As Date
        If (arrDate.Year = Edate.Year) Then
            Return arrDate
        End If

        ' An arrival in an earlier year counts from September 1 of that year, or from the arrival
        ' itself when it falls later.
        Dim datMid As New Date(arrDate.Year, 9, 1, 0, 0, 0)
        If (arrDate > datMid) Then
            Return arrDate
        End If
        Return datMid
    End Function

End Class
End Namespace
