' Prorates the period's Days by the share of the period's days the employee serves, counting from
' m_userInfo.Arrdate rather than the m_Arrdate passed in. That start date moves three months later
' when Postid is 5, both in ServiceDays and in IsPropotion, and the two must stay in step.
' Proration applies only when that date falls after Sdate.
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility

Namespace dayoff.WinterSummer
Public Class WinterSummerZendara
  Inherits WinterSummerBase

  Public Sub New(ByVal vaid As Integer, ByVal days As Double, ByVal arrdate As Date, ByVal userInfo As ClassUserData)
    MyBase.New(vaid, days, arrdate, userInfo)
  End Sub

  Protected Overrides ReadOnly Property ServiceDays() As Integer
    Get
      '以3個月滿為改為轉正
      Dim arrDate As Date = m_userInfo.Arrdate
      If m_userInfo.Postid = 5 Then
        arrDate = arrDate.AddMonths(3)
      End If
      EZFn.DeBugWrite("到職日m_userInfo.Arrdate=" & m_userInfo.Arrdate)
      EZFn.DeBugWrite("起算日arrDate=" & arrDate)
      EZFn.DeBugWrite("結算日Edate=" & Edate)
      EZFn.DeBugWrite("ServiceDays=" & (Edate.Subtract(arrDate).TotalDays + 1).ToString)
      Return Edate.Subtract(arrDate).TotalDays + 1
    End Get
  End Property

  Public Overrides Function GetDays() As Double
    EZFn.DeBugWrite("WinterSummerZendara")
    EZFn.DeBugWrite("IsPropotion()=" & IsPropotion())
    If Not IsPropotion() Then
      Return m_Days
    End If
    ' Both operands are Integer, but '/' yields a Double in VB, so 91 service days out of 182
    ' total give 0.5 times Days before rounding and before TakeOff is subtracted.
    Return RoundPolicy.RoundToCeil((ServiceDays / TotalDays) * Days, 0.5) - TakeOff
  End Function

  Protected Overrides Function IsPropotion() As Boolean
    '以3個月滿為改為轉正
    Dim arrDate As Date = m_userInfo.Arrdate
    If m_userInfo.Postid = 5 Then
      arrDate = arrDate.AddMonths(3)
    End If
    If arrDate > Sdate Then
      Return True
    End If
    Return False
  End Function

  Protected Overrides ReadOnly Property TakeOff() As Integer
    Get
      ' Zero also means "not yet counted", so a count of 0 is redone on each access; only joint
      ' dates later than m_Arrdate are counted.
      If m_TakeOff = 0 Then
        For i As Integer = 0 To JointDate.Count - 1
          If m_Arrdate < JointDate(i).Date Then
            m_TakeOff += 1
          End If
        Next
      End If
      Return m_TakeOff
    End Get
  End Property

End Class
End Namespace
