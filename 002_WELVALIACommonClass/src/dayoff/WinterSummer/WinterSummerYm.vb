' Computes winter and summer vacation days for the non-civil-servant case on top of
' WinterSummerBase. Someone who arrived after the period start gets a prorated share, passed
' through RoundToCeil with a 0.5 step, minus TakeOff; otherwise the full day count is returned.
Namespace dayoff.WinterSummer
''' <summary>
''' 寒暑假的計算有兩種
''' 1. 公務人員(不分擔年終)
''' 2. 非公務人員(分擔年終)
''' WinterSummerJm 就是公務人員的寒暑假計算方式
''' WinterSummerYm 是非公務人員的寒暑假計算方式
''' </summary>
Public Class WinterSummerYm
    Inherits WinterSummerBase


    Public Sub New(ByVal vaid As Int32, ByVal days As Double, ByVal arrdate As DateTime, ByVal userInfo As ClassUserData)
        MyBase.New(vaid, days, arrdate, userInfo)
    End Sub
    Protected Overrides Function IsPropotion() As Boolean
        If m_Arrdate > Me.Sdate Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Function GetDays() As Double
        Utility.EZFn.DeBugWrite("WinterSummerYm")
        Utility.EZFn.DeBugWrite("IsPropotion()=" & IsPropotion())
        If Not IsPropotion() Then Return Me.m_Days
        ' Example: ServiceDays 60 out of TotalDays 180 with Days 10 gives 3.33 before RoundToCeil
        ' and the TakeOff subtraction.
        Return humanly.RoundPolicy.RoundToCeil((Me.ServiceDays / TotalDays) * Me.Days, 0.5) - TakeOff
    End Function

    Protected Overrides ReadOnly Property TakeOff() As Int32
        Get
            ' Cached in m_TakeOff, with zero meaning not yet counted, so a count of zero is redone
            ' on each read.
            If m_TakeOff <> 0 Then Return m_TakeOff

            For i As Int32 = 0 To JointDate.Count - 1
                ' Compares arrival with the Date part of each joint date; only arrival strictly
                ' before it adds one.
                If m_Arrdate < JointDate(i).Date Then
                    m_TakeOff += 1
                End If
            Next
            Return m_TakeOff
        End Get
    End Property
End Class
End Namespace
