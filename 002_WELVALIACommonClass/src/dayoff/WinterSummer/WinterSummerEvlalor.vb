Imports Microsoft.VisualBasic
Imports WELVALIA.CommonClass.Utility

Namespace dayoff.WinterSummer
''' <summary>
''' Fixed tables replace the prorating formula. The result depends on the arrival month relative to
''' Edate's year, and m_Vaid 51 has its own shorter table.
''' </summary>
Public Class WinterSummerEvlalor
    Inherits WinterSummerRalvivel99
    
    ''' <summary>
    ''' Passes all four arguments unchanged to the base constructor and adds no state of its own, so
    ''' every value that GetDays reads comes from the inherited members.
    ''' </summary>
    Public Sub New(ByVal vaid As Integer, ByVal days As Double, ByVal arrdate As Date, ByVal userInfo As ClassUserData)
        MyBase.New(vaid, days, arrdate, userInfo)
    End Sub
    ''' <summary>
    ''' The result comes from a fixed date table and not from m_Days itself, except in two cases:
    ''' IsPropotion returns False, or a vaid 51 arrival falls before every cutoff.
    ''' </summary>
    Overrides Function GetDays() As Double
        ' IsPropotion also refreshes Months. A full year or more, or a negative count, keeps
        ' m_Days.
        If Not IsPropotion() Then
            Return m_Days
        End If
        ' Seeding dayoff with m_Days matters for vaid 51 only. That chain has no Else, so an
        ' arrival before November 1 of the year before Edate's year matches no branch and returns
        ' m_Days unchanged.
        Dim dayoff As Double = m_Days
        ' The debug block only writes values out and does not change dayoff. Months is written
        ' after IsPropotion has run, so it shows the count that decided whether the table is used.
        If IsDebug() Then
            EZFn.Write("*****寒暑休按比例*****")
            EZFn.Write("vaid:" & m_Vaid)
            EZFn.Write("days:" & Days)
            EZFn.Write("m_Days:" & m_Days)
            EZFn.Write("months:" & Months)
            EZFn.Write("takeoff:" & TakeOff)
            EZFn.Write("arrdate:" & m_Arrdate)
            EZFn.Write("GetSDate(m_Arrdate):" & GetSDate(m_Arrdate))
            EZFn.Write("edate:" & Edate)
        End If
        ' Each chain tests its cutoffs from latest to earliest with >=, so the first match wins.
        ' Reordering the tests would let an earlier cutoff catch later arrivals.
        Select Case m_Vaid
            ' Only vaid 51 gets the short table, and any other value, including one no caller
            ' expects, falls to Case Else.
            Case 51
                ' Only the year of Edate feeds the cutoffs, so an Edate in January or in December
                ' of year Y builds the same dates. The comparison uses the full arrival value, so
                ' an arrival at any time of day on January 1 still counts as on or after that
                ' cutoff.
                If m_Arrdate >= New Date(Year(Edate), 1, 1) Then
                    dayoff = 0
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 12, 1) Then
                    dayoff = 1
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 11, 1) Then '+2
                    dayoff = 3
                End If
            ' Example: an arrival on December 10 of the year before Edate's year fails the five
            ' cutoffs in Edate's year, meets December 1 of the prior year and gives 12. An arrival
            ' later than Edate's year is past June 1 and gives 0.
            Case Else
                ' Example: an arrival on March 15 of Edate's year meets the March 1 cutoff and
                ' gives 6.
                If m_Arrdate >= New Date(Year(Edate), 6, 1) Then
                    dayoff = 0
                ElseIf m_Arrdate >= New Date(Year(Edate), 5, 1) Then
                    dayoff = 2
                ElseIf m_Arrdate >= New Date(Year(Edate), 4, 1) Then
                    dayoff = 4
                ElseIf m_Arrdate >= New Date(Year(Edate), 3, 1) Then
                    dayoff = 6
                ElseIf m_Arrdate >= New Date(Year(Edate), 2, 1) Then
                    dayoff = 8
                ElseIf m_Arrdate >= New Date(Year(Edate), 1, 1) Then
                    dayoff = 10
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 12, 1) Then
                    dayoff = 12
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 11, 1) Then '+2
                    dayoff = 14
                Else
                    ' This branch catches arrivals before November 1 of the prior year, so this
                    ' chain always assigns a table value, unlike the vaid 51 chain.
                    dayoff = 15
                End If
        End Select
        ' The value is returned as it is, with no check against m_Days, so the table can give more
        ' than m_Days.
        Return dayoff
    End Function

End Class
''' <summary>
''' Each class below derives from the one before it but replaces GetDays completely and never calls
''' MyBase.GetDays. No parent table or proportion check runs for an instance of a derived class.
''' </summary>
Public Class WinterSummerEvlalor101
    Inherits WinterSummerEvlalor
    
    ''' <summary>
    ''' Passes the arguments through unchanged, like every constructor in this chain.
    ''' </summary>
    Public Sub New(ByVal vaid As Integer, ByVal days As Double, ByVal arrdate As Date, ByVal userInfo As ClassUserData)
        MyBase.New(vaid, days, arrdate, userInfo)
    End Sub
    ''' <summary>
    ''' Unlike the base class, this does not call IsPropotion. Every arrival goes through the table,
    ''' and Months in the debug output holds whatever an earlier call left.
    ''' </summary>
    Overrides Function GetDays() As Double
        Dim dayoff As Double = m_Days
        If IsDebug() Then
            EZFn.Write("*****寒暑休按比例*****")
            EZFn.Write("vaid:" & m_Vaid)
            EZFn.Write("days:" & Days)
            EZFn.Write("m_Days:" & m_Days)
            EZFn.Write("months:" & Months)
            EZFn.Write("takeoff:" & TakeOff)
            EZFn.Write("arrdate:" & m_Arrdate)
            EZFn.Write("GetSDate(m_Arrdate):" & GetSDate(m_Arrdate))
            EZFn.Write("edate:" & Edate)
        End If
        
        ' Every path assigns dayoff, so m_Days never reaches the result. An arrival before August
        ' 1 of the prior year gives 17.
        Select Case m_Vaid
            ' Here vaid 51 has an Else and an October 1 cutoff in place of November 1. Example: an
            ' arrival on October 20 of the prior year gives 2, and one on September 30 gives 3.
            Case 51
                If m_Arrdate >= New Date(Year(Edate), 1, 1) Then
                    dayoff = 0
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 12, 1) Then
                    dayoff = 1
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 10, 1) Then
                    dayoff = 2
                Else
                    dayoff = 3
                End If
            Case Else
                ' The values rise by 1 per month from June back to February, then by 2 per month
                ' back to August of the prior year. Example: an arrival on March 15 of Edate's
                ' year meets March 1 and gives 3, against 6 in the base table.
                If m_Arrdate >= New Date(Year(Edate), 6, 1) Then
                    dayoff = 0
                ElseIf m_Arrdate >= New Date(Year(Edate), 5, 1) Then
                    dayoff = 1
                ElseIf m_Arrdate >= New Date(Year(Edate), 4, 1) Then
                    dayoff = 2
                ElseIf m_Arrdate >= New Date(Year(Edate), 3, 1) Then
                    dayoff = 3
                ElseIf m_Arrdate >= New Date(Year(Edate), 2, 1) Then
                    dayoff = 4
                ElseIf m_Arrdate >= New Date(Year(Edate), 1, 1) Then
                    dayoff = 6
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 12, 1) Then
                    dayoff = 8
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 11, 1) Then
                    dayoff = 10
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 10, 1) Then
                    dayoff = 12
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 9, 1) Then
                    ' Example: an arrival on September 15 of the prior year fails every later
                    ' cutoff, meets September 1 and gives 14.
                    dayoff = 14
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 8, 1) Then
                    dayoff = 16
                Else
                    dayoff = 17
                End If
        End Select
        Return dayoff
    End Function

End Class
''' <summary>
''' Derives from the 101 class only to inherit its constructor chain, because GetDays is replaced in
''' full again.
''' </summary>
Public Class WinterSummerEvlalor102
    Inherits WinterSummerEvlalor101
    
    ''' <summary>
    ''' Forwards the arguments unchanged to the 101 constructor.
    ''' </summary>
    Public Sub New(ByVal vaid As Integer, ByVal days As Double, ByVal arrdate As Date, ByVal userInfo As ClassUserData)
        MyBase.New(vaid, days, arrdate, userInfo)
    End Sub
    ''' <summary>
    ''' This uses the same cutoffs as the 101 table with different values. An arrival before August
    ''' 1 of the prior year gives 15, and 51 still tops out at 3.
    ''' </summary>
    Overrides Function GetDays() As Double
        Dim dayoff As Double = m_Days
        If IsDebug() Then
            EZFn.Write("*****寒暑休按比例*****")
            EZFn.Write("vaid:" & m_Vaid)
            EZFn.Write("days:" & Days)
            EZFn.Write("m_Days:" & m_Days)
            EZFn.Write("months:" & Months)
            EZFn.Write("takeoff:" & TakeOff)
            EZFn.Write("arrdate:" & m_Arrdate)
            EZFn.Write("GetSDate(m_Arrdate):" & GetSDate(m_Arrdate))
            EZFn.Write("edate:" & Edate)
        End If
        ' The vaid 51 table here matches 101's branch for branch, so only Case Else differs
        ' between the two classes.
        Select Case m_Vaid
            Case 51
                If m_Arrdate >= New Date(Year(Edate), 1, 1) Then
                    dayoff = 0
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 12, 1) Then
                    dayoff = 1
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 10, 1) Then
                    dayoff = 2
                Else
                    dayoff = 3
                End If
            Case Else
                ' The steps are uneven: most months add 1, but March and November add 2, and
                ' arrivals before August 1 of the prior year jump from 13 to 15. Example: an
                ' arrival on November 20 of the prior year meets November 1 and gives 10.
                If m_Arrdate >= New Date(Year(Edate), 6, 1) Then
                    dayoff = 0
                ElseIf m_Arrdate >= New Date(Year(Edate), 5, 1) Then
                    dayoff = 2
                ElseIf m_Arrdate >= New Date(Year(Edate), 4, 1) Then
                    dayoff = 3
                ElseIf m_Arrdate >= New Date(Year(Edate), 3, 1) Then
                    dayoff = 5
                ElseIf m_Arrdate >= New Date(Year(Edate), 2, 1) Then
                    dayoff = 6
                ElseIf m_Arrdate >= New Date(Year(Edate), 1, 1) Then
                    dayoff = 7
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 12, 1) Then
                    dayoff = 8
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 11, 1) Then
                    dayoff = 10
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 10, 1) Then
                    dayoff = 11
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 9, 1) Then
                    dayoff = 12
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 8, 1) Then
                    dayoff = 13
                Else
                    dayoff = 15
                End If
        End Select
        Return dayoff
    End Function

End Class
''' <summary>
''' Derives from 102 for its constructor chain, and GetDays is again a full replacement.
''' </summary>
Public Class WinterSummerEvlalor103
    Inherits WinterSummerEvlalor102
    
    ''' <summary>
    ''' Forwards the arguments unchanged to the 102 constructor.
    ''' </summary>
    Public Sub New(ByVal vaid As Integer, ByVal days As Double, ByVal arrdate As Date, ByVal userInfo As ClassUserData)
        MyBase.New(vaid, days, arrdate, userInfo)
    End Sub
    ''' <summary>
    ''' For 51 the earliest arrivals get 5, and for others 13.
    ''' </summary>
    Overrides Function GetDays() As Double
        Dim dayoff As Double = m_Days
        If IsDebug() Then
            EZFn.Write("*****寒暑休按比例*****")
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
            Case 51
                ' This table brings back the November 1 cutoff with 3 and raises the Else to 5.
                ' Example: an arrival on October 20 of the prior year gives 5 here, against 2 in
                ' 101 and 102.
                If m_Arrdate >= New Date(Year(Edate), 1, 1) Then
                    dayoff = 0
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 12, 1) Then
                    dayoff = 1
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 11, 1) Then
                    dayoff = 3
                Else
                    dayoff = 5
                End If
            Case Else
                ' This table starts at May 1, not June 1, so any arrival from May 1 of Edate's
                ' year gets nothing.
                If m_Arrdate >= New Date(Year(Edate), 5, 1) Then
                    dayoff = 0
                ElseIf m_Arrdate >= New Date(Year(Edate), 4, 1) Then
                    ' Example: an arrival on April 10 of Edate's year meets April 1 and gives 1,
                    ' while the 102 table gives 3 for the same date.
                    dayoff = 1
                ElseIf m_Arrdate >= New Date(Year(Edate), 3, 1) Then
                    dayoff = 3
                ElseIf m_Arrdate >= New Date(Year(Edate), 2, 1) Then
                    dayoff = 4
                ElseIf m_Arrdate >= New Date(Year(Edate), 1, 1) Then
                    dayoff = 5
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 12, 1) Then
                    dayoff = 6
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 11, 1) Then
                    dayoff = 8
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 10, 1) Then
                    dayoff = 9
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 9, 1) Then
                    dayoff = 10
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 8, 1) Then
                    dayoff = 11
                Else
                    ' Arrivals before August 1 of the prior year reach this branch, so the
                    ' smallest and largest results in this table are 0 and 13.
                    dayoff = 13
                End If
        End Select
        Return dayoff
    End Function

End Class
''' <summary>
''' Derives from 103 for its constructor chain. Only Case Else differs from 103, because the vaid 51
''' branch is copied as it is.
''' </summary>
Public Class WinterSummerEvlalor104
    Inherits WinterSummerEvlalor103
    
    ''' <summary>
    ''' Forwards the arguments unchanged to the 103 constructor.
    ''' </summary>
    Public Sub New(ByVal vaid As Integer, ByVal days As Double, ByVal arrdate As Date, ByVal userInfo As ClassUserData)
        MyBase.New(vaid, days, arrdate, userInfo)
    End Sub
    ''' <summary>
    ''' The table for 51 is the same as in 103.
    ''' </summary>
    Overrides Function GetDays() As Double
        Dim dayoff As Double = m_Days
        If IsDebug() Then
            EZFn.Write("*****寒暑休按比例*****")
            EZFn.Write("vaid:" & m_Vaid)
            EZFn.Write("days:" & Days)
            EZFn.Write("m_Days:" & m_Days)
            EZFn.Write("months:" & Months)
            EZFn.Write("takeoff:" & TakeOff)
            EZFn.Write("arrdate:" & m_Arrdate)
            EZFn.Write("GetSDate(m_Arrdate):" & GetSDate(m_Arrdate))
            EZFn.Write("edate:" & Edate)
        End If
        ' Because the vaid 51 branch is duplicated instead of inherited, changing 103's table does
        ' not change this one.
        Select Case m_Vaid
            Case 51
                If m_Arrdate >= New Date(Year(Edate), 1, 1) Then
                    dayoff = 0
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 12, 1) Then
                    dayoff = 1
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 11, 1) Then
                    dayoff = 3
                Else
                    dayoff = 5
                End If
            Case Else
                ' The other table adds a July 1 cutoff and tops out at 15. Example: an arrival on
                ' March 15 of Edate's year gives 5 here, against 3 in 103.
                If m_Arrdate >= New Date(Year(Edate), 7, 1) Then
                    dayoff = 0
                ElseIf m_Arrdate >= New Date(Year(Edate), 6, 1) Then
                    ' Example: an arrival on June 20 of Edate's year gives 1 here. In 103 it gives
                    ' 0, because everything from May 1 on is cut off there.
                    dayoff = 1
                ElseIf m_Arrdate >= New Date(Year(Edate), 5, 1) Then
                    dayoff = 2
                ElseIf m_Arrdate >= New Date(Year(Edate), 4, 1) Then
                    dayoff = 3
                ElseIf m_Arrdate >= New Date(Year(Edate), 3, 1) Then
                    ' From March 1 back to arrivals before August 1 of the prior year, the values
                    ' match the 102 table exactly. Only the cutoffs from April to July differ.
                    dayoff = 5
                ElseIf m_Arrdate >= New Date(Year(Edate), 2, 1) Then
                    dayoff = 6
                ElseIf m_Arrdate >= New Date(Year(Edate), 1, 1) Then
                    dayoff = 7
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 12, 1) Then
                    dayoff = 8
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 11, 1) Then
                    dayoff = 10
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 10, 1) Then
                    dayoff = 11
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 9, 1) Then
                    dayoff = 12
                ElseIf m_Arrdate >= New Date(Year(Edate) - 1, 8, 1) Then
                    dayoff = 13
                Else
                    dayoff = 15
                End If
        End Select
        ' The table value is returned without any proportion check, as in each class after the
        ' first.
        Return dayoff
    End Function

End Class
End Namespace
