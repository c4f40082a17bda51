Imports System.Math

Namespace humanly
    ''' <summary>
    ''' Offers a half-step rounding helper: GetRoundValueMid cuts the value to two decimals with
    ''' Fix, toward zero, and passes it to the base class's RoundToCeil with a step of 0.5.
    ''' </summary>
    Public Class RoundPolicy_midCeil
        Inherits RoundPolicy

        Public Overrides Function GetRoundValue(value As Double) As Double
            Return -999
        End Function


        ''' <summary>
        ''' Every branch makes the same call, so only the truncated value matters; for example,
        ''' 1.456 becomes 1.45 first. NaN matches no branch and returns 0.
        ''' </summary>
        Public Shared Function GetRoundValueMid(value As Double) As Double
            '舍去2位小数
            Dim dValue As Double = Fix(value * 100) / 100
            '10以内整数倍,小数
            If (dValue * 10) Mod 10 = 0 Then
                GetRoundValueMid = RoundPolicy.RoundToCeil(dValue, 0.5)
                Exit Function
            End If

            '100以内1位小数，小于0.5 的数
            '例如 1.4 变成 1.5
            If dValue * 100 - Fix(dValue) * 100 <= 50 Then
                GetRoundValueMid = RoundPolicy.RoundToCeil(dValue, 0.5)
                Exit Function
            End If

            '大于0.5的数
            If dValue * 100 - Fix(dValue) * 100 > 50 Then
                GetRoundValueMid = RoundPolicy.RoundToCeil(dValue, 0.5)
                Exit Function
            End If

        End Function


    End Class
End Namespace
