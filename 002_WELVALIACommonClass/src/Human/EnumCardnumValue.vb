Namespace Human
    ''' <summary>
    ''' Cardnum values of a day's work record (HumanlyUtility.GetCardnum, Cardnum.CardnumValue) that
    ''' mark its kind.
    ''' </summary>
    Public Enum EnumCardnumValue
        請假 = 1
        未出勤 = 9
    End Enum
End Namespace
