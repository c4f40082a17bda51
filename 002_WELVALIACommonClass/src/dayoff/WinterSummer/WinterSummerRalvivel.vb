' Prorates the period's Days in twelfths by whole months from m_Arrdate to Edate, then subtracts
' every joint date. IsPropotion fills the Months field that GetDays uses, so GetDays calls it
' first. A month count below 0, or of 12 or more, returns m_Days unprorated.
Imports WELVALIA.CommonClass.Utility

Namespace dayoff.WinterSummer
Public Class WinterSummerRalvivel
  Inherits WinterSummerBase

  ''' <summary>
  ''' Stays -1 until IsPropotion runs.
  ''' </summary>
  Protected Months As Integer = -1

  Public Sub New(ByVal vaid As Integer, ByVal days As Double, ByVal arrdate As Date, ByVal userInfo As ClassUserData)
    MyBase.New(vaid, days, arrdate, userInfo)
  End Sub

  Public Overrides Function GetDays() As Double
    If Not IsPropotion() Then
      Return m_Days
    End If

    Return humanly.RoundPolicy.RoundToCeil((Days * Months) / 12, 0.5) - TakeOff
  End Function

  Protected Overrides Function IsPropotion() As Boolean
    Months = humanly.DateCalculate.CountMonths(m_Arrdate, Edate)

    If Months < 0 Then
      Return False
    End If

    If Months < 12 Then
      Return True
    End If

    Return False
  End Function

  Protected Overrides ReadOnly Property TakeOff() As Integer
    Get
      Return JointDate.Count
    End Get
  End Property
End Class
End Namespace
