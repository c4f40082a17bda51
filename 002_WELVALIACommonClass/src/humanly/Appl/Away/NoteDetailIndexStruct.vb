' Holds one note detail's ids, start, end and fill times; unset ids stay 0 and unset dates stay
' DateTime.MinValue.
Namespace humanly.Appl.Away
    Public Class NoteDetailIndexStruct
        Public HumNoteId As Integer = 0
        Public Sdatetime As DateTime
        Public Edatetime As DateTime
        Public Vaid As Integer = 0
        Public Uid As Integer = 0
        Public FillTime As DateTime
    End Class
End Namespace
