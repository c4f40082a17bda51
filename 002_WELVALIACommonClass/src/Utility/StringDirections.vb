' Two text alignments; RIGHT is implicitly 0, so it is the default.
Namespace Utility
    Public Enum StringDirections
        RIGHT           '文字靠右   
        LEFT            '文字靠左
    End Enum
End Namespace
