''' <summary>
''' Flag codes of the common leave checks in RangeCheckParent.Check, the numbers RangeReturn.Message
''' looks up. NO_SIGN_IN (no working minutes a day) is 41, as the other checks that test DayMins = 0.
''' </summary>
Public Class vacationRule
    Public Const RULE_TYPE_FLAGS_START_DATE_EQUAL_END_DATE As Integer = 3
    Public Const RULE_TYPE_FLAGS_START_DATE_LARGER_THAN_END_DATE As Integer = 4
    Public Const RULE_TYPE_FLAGS_INVALID_DECIMAL_LIMIT As Integer = 5
    Public Const RULE_TYPE_FLAGS_APPLY_TOTAL_ZERO As Integer = 7
    Public Const RULE_TYPE_FLAGS_APPLY_LESS_THAN_MINIMUM As Integer = 8
    Public Const RULE_TYPE_FLAGS_APPLY_BEFORE_BEYOUND As Integer = 9
    Public Const RULE_TYPE_FLAGS_APPLY_EAT_BEYOUND As Integer = 10
    Public Const RULE_TYPE_FLAGS_DAYOFF_DUPLICATE_APPLY As Integer = 11
    Public Const RULE_TYPE_FLAGS_NO_SIGN_IN As Integer = 41
End Class
