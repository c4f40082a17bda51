Namespace VacationLimit
    ''' <summary>
    ''' Number is 0 and Percentage is 1 by order; the examples show each mode.
    ''' </summary>
    Public Enum VacationLimitCheckType
        Number '數值模式 ex:公假三年可請 5 日。
        Percentage '百份比模式 ex:婚假三年可請 75%
    End Enum
End Namespace
