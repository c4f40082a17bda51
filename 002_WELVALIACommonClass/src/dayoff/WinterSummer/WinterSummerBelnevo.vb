' Computes the prorated entitlement from whole months between m_Arrdate and a year-end Edate, then
' subtracts the joint dates counted by the inherited TakeOff. GetDays calls IsPropotion first
' because that call fills Months, which the share formula then uses.
Imports WELVALIA.CommonClass.Utility

Namespace dayoff.WinterSummer
''' <summary>
''' Prorates like WinterSummerRalvivel, but counts months up to 31 December and caps the result at
''' m_Days.
''' </summary>
Public Class WinterSummerBelnevo
  Inherits WinterSummerRalvivel

  Public Sub New(ByVal vaid As Integer, ByVal days As Double, ByVal arrdate As Date, ByVal userInfo As ClassUserData)
    MyBase.New(vaid, days, arrdate, userInfo)
  End Sub

  Public Overrides Function GetDays() As Double
    If Not IsPropotion() Then
      Return m_Days
    End If

    If IsDebug() Then
      EZFn.Write("*****寒暑休按比例*****")
      EZFn.Write("vaid:" & m_Vaid)
      EZFn.Write("days:" & Days)
      EZFn.Write("m_Days:" & m_Days)
      EZFn.Write("months:" & Months)
      EZFn.Write("takeoff:" & TakeOff)
      EZFn.Write("arrdate:" & m_Arrdate)
      EZFn.Write("m_Arrdate:" & m_Arrdate)
      EZFn.Write("edate:" & Edate)
    End If
    ' With Days 10, Months 6 and two joint dates, the unrounded share is 5; the rounded share less
    ' 2 is returned unless m_Days is smaller.
    Return Math.Min(humanly.RoundPolicy.RoundToCeil((Days * Months) / 12, 0.5) - TakeOff, m_Days)
  End Function

  Protected Overrides Function IsPropotion() As Boolean
    ' Redeclared here so that Edate resolves to the shadowing year-end property; Shadows does not
    ' override, so inherited code would still read the base Edate.
    Months = humanly.DateCalculate.CountMonths(m_Arrdate, Edate)
    EZFn.DeBugWrite("m_Arrdate=" & m_Arrdate)
    EZFn.DeBugWrite("Edate=" & Edate)
    EZFn.DeBugWrite("Months=" & Months)
    If Months < 0 Then
      Return False
    End If
    If Months < 12 Then
      Return True
    End If
    Return False
  End Function

  Protected Overridable Shadows ReadOnly Property Edate() As DateTime
    Get
      ' Vaid 51 ends on 31 December of the year before the base Edate's year; every other vaid
      ' uses 31 December of that year.
      If m_Vaid = 51 Then
        Return New DateTime(MyBase.Edate.Year - 1, 12, 31)
      End If
      Return New DateTime(MyBase.Edate.Year, 12, 31)
    End Get
  End Property

End Class
End Namespace
