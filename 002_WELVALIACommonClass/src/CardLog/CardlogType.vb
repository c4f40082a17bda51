Namespace CardLog
    ''' <summary>
    ''' 定義打卡類型
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum CardlogType
        Amst = 1    '上班上班
        Amet = 2    '上班下班
        Pmst = 4    '下班上班
        Pmet = 8    '下班下班
        ''' <summary>
        ''' 5 is 1 + 4 and 6 is 2 + 4, so a bit test for Amst or Pmst also matches Addin.
        ''' </summary>
        Addin = 5   '加班上班
        Addout = 6  '加班下班
    End Enum
End Namespace
