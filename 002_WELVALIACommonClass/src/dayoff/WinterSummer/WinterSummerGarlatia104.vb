' Returns a fixed entitlement per arrival month instead of a computed share. For vaid 50 and 112,
' m_Arrdate is compared with the first day of each month of Edate's year, from December backwards,
' and the first month it has reached picks the value. Any other vaid yields 0. Months, TakeOff and
' GetSDate appear only in the debug output and do not affect the result.
Imports WELVALIA.CommonClass.Utility

Namespace dayoff.WinterSummer
Public Class WinterSummerGarlatia104
  Inherits WinterSummerEvlalor103

  Public Sub New(ByVal vaid As Integer, ByVal days As Double, ByVal arrdate As Date, ByVal userInfo As ClassUserData)
    MyBase.New(vaid, days, arrdate, userInfo)
  End Sub

  Public Overrides Function GetDays() As Double
    ' Every branch of the Select assigns resultDays, so m_Days never reaches the result.
    Dim resultDays As Double = m_Days

    If IsDebug() Then
      EZFn.Write("*****勤益寒暑休按比例*****")
      EZFn.Write("vaid:" & m_Vaid)
      EZFn.Write("days:" & Days)
      EZFn.Write("m_Days:" & m_Days)
      EZFn.Write("months:" & Months)
      EZFn.Write("takeoff:" & TakeOff)
      EZFn.Write("arrdate:" & m_Arrdate)
      EZFn.Write("GetSDate(m_Arrdate):" & GetSDate(m_Arrdate))
      EZFn.Write("edate:" & Edate)
    End If
    
    Select Case m_Vaid
      Case 50 '寒假
        ' An arrival on 15 October of Edate's year fails the December and November tests and
        ' passes the October one, giving 2.5.
        If m_Arrdate >= New Date(Year(Edate), 12, 1) Then
          resultDays = 1
        ElseIf m_Arrdate >= New Date(Year(Edate), 11, 1) Then
          resultDays = 2
        ElseIf m_Arrdate >= New Date(Year(Edate), 10, 1) Then
          resultDays = 2.5
        ElseIf m_Arrdate >= New Date(Year(Edate), 9, 1) Then
          resultDays = 3.5
        ElseIf m_Arrdate >= New Date(Year(Edate), 8, 1) Then
          resultDays = 4.5
        ElseIf m_Arrdate >= New Date(Year(Edate), 7, 1) Then
          resultDays = 5
        ElseIf m_Arrdate >= New Date(Year(Edate), 6, 1) Then
          resultDays = 6
        ElseIf m_Arrdate >= New Date(Year(Edate), 5, 1) Then
          resultDays = 7
        ElseIf m_Arrdate >= New Date(Year(Edate), 4, 1) Then
          resultDays = 7.5
        ElseIf m_Arrdate >= New Date(Year(Edate), 3, 1) Then
          resultDays = 8.5
        ElseIf m_Arrdate >= New Date(Year(Edate), 2, 1) Then
          resultDays = 9.5
        ElseIf m_Arrdate >= New Date(Year(Edate), 1, 1) Then
          resultDays = 10
        Else
          resultDays = 10
        End If

      Case 112 '暑假
        ' Same month ladder as vaid 50 with smaller values: from 0.5 for December up to 6 for
        ' January or earlier.
        If m_Arrdate >= New Date(Year(Edate), 12, 1) Then
          resultDays = 0.5
        ElseIf m_Arrdate >= New Date(Year(Edate), 11, 1) Then
          resultDays = 1
        ElseIf m_Arrdate >= New Date(Year(Edate), 10, 1) Then
          resultDays = 1.5
        ElseIf m_Arrdate >= New Date(Year(Edate), 9, 1) Then
          resultDays = 2
        ElseIf m_Arrdate >= New Date(Year(Edate), 8, 1) Then
          resultDays = 2.5
        ElseIf m_Arrdate >= New Date(Year(Edate), 7, 1) Then
          resultDays = 3
        ElseIf m_Arrdate >= New Date(Year(Edate), 6, 1) Then
          resultDays = 3.5
        ElseIf m_Arrdate >= New Date(Year(Edate), 5, 1) Then
          resultDays = 4
        ElseIf m_Arrdate >= New Date(Year(Edate), 4, 1) Then
          resultDays = 4.5
        ElseIf m_Arrdate >= New Date(Year(Edate), 3, 1) Then
          resultDays = 5
        ElseIf m_Arrdate >= New Date(Year(Edate), 2, 1) Then
          resultDays = 5.5
        ElseIf m_Arrdate >= New Date(Year(Edate), 1, 1) Then
          resultDays = 6
        Else
          resultDays = 6
        End If

      Case Else
        resultDays = 0
    End Select

    Return resultDays

  End Function
End Class
End Namespace
