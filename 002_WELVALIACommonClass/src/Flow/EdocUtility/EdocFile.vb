Namespace Flow.EdocUtility
    ''' <summary>
    ''' Holds one file's name, type, size and raw bytes, all set by the constructor without checks,
    ''' so file_size need not match file_content.Length.
    ''' </summary>
    Public Class EdocFile
        Public file_name As String
        Public file_type As String
        Public file_size As Integer
        Public file_content As Byte()

        ''' <summary>
        ''' 初始化文档信息,包括类型
        ''' </summary>
        Public Sub New(ByVal file_name As String, ByVal file_type As String, ByVal file_size As Integer, ByVal file_content As Byte())
            Me.file_name = file_name
            Me.file_type = file_type
            Me.file_size = file_size
            Me.file_content = file_content
        End Sub

    End Class
End Namespace
