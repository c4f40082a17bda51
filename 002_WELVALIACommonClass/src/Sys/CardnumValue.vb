Namespace Sys
    ''' <summary>
    ''' The bits of a cardnum mask (humwr_cardnum, the class set's Cardnum): the swipes a day needs.
    ''' For example, 9 is Amst + Pmet.
    ''' </summary>
    <Flags()> _
    Public Enum CardnumValue
        Amst = 1    '上午上班
        Amet = 2    '上午下班
        Pmst = 4    '下午上班
        Pmet = 8    '下午下班
    End Enum
End Namespace
