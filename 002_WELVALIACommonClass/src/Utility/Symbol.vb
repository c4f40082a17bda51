Namespace Utility
    ''' <summary>
    ''' Shared read-only strings that callers use in place of literal punctuation and markup.
    ''' Because they are ReadOnly fields rather than Const, they get their values when the type is
    ''' initialized. That means they cannot appear where a compile-time constant is required, such
    ''' as a Const initializer or an attribute argument.
    ''' </summary>
    Public Class Symbol
        ' Symbol
        Public Shared ReadOnly Asterisk As String = "*"
        Public Shared ReadOnly BackSlash As String = "\"
        Public Shared ReadOnly Colon As String = ":"
        Public Shared ReadOnly Comma As String = ","
        Public Shared ReadOnly Currency As String = "$"
        Public Shared ReadOnly EmptySquare As String = "□"
        Public Shared ReadOnly FullSpace As String = "  "
        ''' <summary>
        ''' HtmlBreak and HtmlSpace are HTML markup, a line-break tag and the non-breaking-space
        ''' entity. They only render as intended when written into HTML output, and they show up
        ''' literally in plain text.
        ''' </summary>
        Public Shared ReadOnly HtmlBreak As String = "<br>"
        Public Shared ReadOnly HtmlSpace As String = "&nbsp;"
        Public Shared ReadOnly Hyphen As String = "-"
        Public Shared ReadOnly LeftBracket As String = "["
        Public Shared ReadOnly LeftParenthesis As String = "("
        Public Shared ReadOnly Plus As String = "+"
        Public Shared ReadOnly RightBracket As String = "]"
        Public Shared ReadOnly RightParenthesis As String = ")"
        Public Shared ReadOnly Semicolon As String = ";"
        Public Shared ReadOnly Slash As String = "/"
        ''' <summary>
        ''' Differs from Slash by the spaces on both sides, so joining "A" and "B" with it yields "A
        ''' / B" rather than "A/B".
        ''' </summary>
        Public Shared ReadOnly SlashWithBothSideSpace As String = " / "
        Public Shared ReadOnly SolidSquare As String = "■"
        Public Shared ReadOnly Space As String = " "
        Public Shared ReadOnly Tilde As String = "~"
        Public Shared ReadOnly Dot As String = "."
    End Class
End Namespace
