' Streams a statistics export as a plain-text file download into the current ASP.NET response. The
' constructor calls Initialize, which sets the content type, file name and encoding before any
' content goes out. Overriding classes supply GetExport, and can use Write for output, Quoted for
' fixed-width quoted fields and EndWrite to end the response. Every response call is skipped when
' HttpContext.Current is Nothing, so instances also work outside a request.
Imports System.Web
Namespace StatisticsExport
    Public MustInherit Class StatisticsExportBase
        Private m_sdate As String
        Private m_edate As String
        Private m_keyword As String
        Private m_dnStr As String
        Private m_mode As String
        Private m_typestr As String
        Private m_PostCodeStr As String
        Private m_workid As String

        ''' <summary>
        ''' Always creates a VacationExport. An exception from its construction, including one from
        ''' Initialize, is replaced by a new exception that carries only the fixed message.
        ''' </summary>
        Public Shared Function GetInstance() As StatisticsExportBase
            Try
                Return New VacationExport
            Catch ex As Exception
                Throw New Exception("無此型態匯出")
            End Try

        End Function

        Public MustOverride Sub GetExport(ByVal id As Boolean)

        ''' <summary>
        ''' 匯出檔案名稱
        ''' </summary>
        ''' <value>
        ''' 若有需要,可於繼承類重新定義
        ''' </value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overridable ReadOnly Property FileName() As String
            Get
                Return "StatisticsExport"
            End Get
        End Property

        ''' <summary>
        ''' Initialize is Overridable and runs from this constructor. An override, and any FileName
        ''' override it reads, therefore runs before the derived class's field initializers and
        ''' constructor body, and must not depend on them.
        ''' </summary>
        Public Sub New()
            Initialize()
        End Sub

        ''' <summary>
        ''' 若有需要,可於繼承類重新定義
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub Initialize()
            If (Not (HttpContext.Current Is Nothing)) Then
                HttpContext.Current.Response.ContentType = "text/plain"
                ' With the default FileName the download is named StatisticsExport.txt.
                ' Encoding.Default is the system ANSI code page, the same one Quoted measures
                ' bytes in.
                HttpContext.Current.Response.AppendHeader("Content-Disposition", "attachment;filename=" & FileName & ".txt")
                HttpContext.Current.Response.ContentEncoding = System.Text.Encoding.Default
            End If
        End Sub

        Protected Sub EndWrite()
            If (Not (HttpContext.Current Is Nothing)) Then
                ' Response.End stops the request, so code after EndWrite in the same request does
                ' not run; call it last.
                HttpContext.Current.Response.End()
            End If
        End Sub

        ''' <summary>
        ''' 寫入字符
        ''' </summary>
        ''' <param name="content"></param>
        ''' <remarks></remarks>
        Protected Sub Write(ByVal content As String)
            ' Outside a request the content is dropped without raising an error.
            If (HttpContext.Current Is Nothing) Then
                Return
            End If
            HttpContext.Current.Response.Write(content)
        End Sub

        ''' <summary>
        ''' With length 0 the text is only wrapped in double quotes. Otherwise the text is cut from
        ''' the end and then padded with spaces until it is exactly length bytes in
        ''' Encoding.Default.
        ''' </summary>
        Protected Shared Function Quoted(ByVal content As String, Optional ByVal length As Integer = 0) As String
            If (length = 0) Then
                Return """" & content & """"
            End If
            Dim clength As Integer = Text.Encoding.Default.GetByteCount(content)
            ' Cuts one character at a time because byte widths vary. For example, if each CJK
            ' character takes two bytes, 統計ab (6 bytes) with length 3 is cut to 統 (2 bytes), and
            ' the next loop adds one space. A negative length would keep cutting past the empty
            ' string and make Substring throw.
            Do Until clength <= length
                content = content.Substring(0, content.Length - 1)
                clength = Text.Encoding.Default.GetByteCount(content)
            Loop
            Dim sb As New System.Text.StringBuilder
            sb.Append(content)
            Do Until clength >= length
                sb.Append(" ")
                clength = clength + 1
            Loop
            Return """" & sb.ToString() & """"
        End Function

        ''' <summary>
        ''' These properties only hold filter values set by the caller for the overriding export;
        ''' nothing in this class reads them.
        ''' </summary>
        Public Property Sdate() As String
            Get
                Return m_sdate
            End Get
            Set(ByVal value As String)
                m_sdate = value
            End Set
        End Property

        Public Property Edate() As String
            Get
                Return m_edate
            End Get
            Set(ByVal value As String)
                m_edate = value
            End Set
        End Property
        ''' <summary>
        ''' 查找關鍵字
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>
        ''' 不是用的關鍵字查找,此屬性所用處
        ''' 1拿來判斷sql取值時是空值還是2012-01-01
        ''' 2空值代表是顯示用戶顯示用戶所選時間,2012-01-01代表顯示所選的日期,不顯示日期2012-01-01-2013-12-31,況且在前端
        ''' </remarks>
        Public Property Keyword() As String
            Get
                Return m_keyword
            End Get
            Set(ByVal value As String)
                m_keyword = value
            End Set
        End Property

        Public Property WorkId() As String
            Get
                Return m_workid
            End Get
            Set(ByVal value As String)
                m_workid = value
            End Set
        End Property

        ''' <summary>
        ''' 帶dn,dn以分號;隔開
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>
        ''' 帶入dn的所關聯的人員的子dn
        ''' </remarks>
        Public Property DnStr() As String
            Get
                Return m_dnStr
            End Get
            Set(ByVal value As String)
                m_dnStr = value
            End Set
        End Property
        Public Property Mode() As String
            Get
                Return m_mode
            End Get
            Set(ByVal value As String)
                m_mode = value
            End Set
        End Property

        Public Property TypeStr() As String
            Get
                Return m_typestr
            End Get
            Set(ByVal value As String)
                m_typestr = value
            End Set
        End Property

        Public Property PostCodeStr() As String
            Get
                Return m_PostCodeStr
            End Get
            Set(ByVal value As String)
                m_PostCodeStr = value
            End Set
        End Property
    End Class
End Namespace
