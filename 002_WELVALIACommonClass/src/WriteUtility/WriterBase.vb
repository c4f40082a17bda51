' Collects text in a buffer and shows it in one place chosen by the writer type. Append adds to a
' lazily built StringBuilder; Show pushes everything appended so far into a page alert, a Label, a
' Literal, or the page output through Write. The GetInstance overloads pick the writer from the
' argument they receive, and the base constructor sets a CrLf Delimeter that some writers replace.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports WELVALIA.CommonClass.Utility.EZFn

Namespace WriteUtility

    Public Class AlertWriter
        Inherits WriterBase

        Sub New(ByVal page As Page)
            m_Page = page

            ' Runs after the base constructor, so it replaces the CrLf default with the two
            ' characters \n.
            Me.Delimeter = "\n"
        End Sub

        Public Overrides Sub Show()
            ' Sends all text appended so far; the buffer is not cleared, so a second Show repeats
            ' it.
            ClientAlert(m_Page, Str.ToString)
        End Sub

        Dim m_Page As Page

    End Class


    Public Class LabelWriter
        Inherits WriterBase

        Sub New(ByVal label As Label)
            m_label = label
        End Sub

        Public Overrides Sub Show()

            m_Label.Text = Str.ToString

        End Sub

        ''' <summary>
        ''' Empties the label but keeps the buffered text, which the next Show writes again.
        ''' </summary>
        Public Overrides Sub Reset()
            m_Label.Text = ""
        End Sub

        Protected m_Label As Label
    End Class

    Public Class LiteralWriter
        Inherits WriterBase

        Sub New(ByVal literal As Literal)
            m_literal = literal
        End Sub

        Public Overrides Sub Show()

            m_Literal.Text = Str.ToString

        End Sub

        Public Overrides Sub Reset()
            m_Literal.Text = ""
        End Sub

        Protected m_Literal As Literal
    End Class

    Public Class PageWriter
        Inherits WriterBase

        Sub New()
            Me.Delimeter = "<br/>"
        End Sub

        Public Overrides Sub Show()

            Write(Str.ToString)

        End Sub


    End Class

    Public MustInherit Class WriterBase

        Public MustOverride Sub Show()

        ''' <summary>
        ''' Label gives a LabelWriter, Literal a LiteralWriter, Page an AlertWriter, and no argument
        ''' a PageWriter.
        ''' </summary>
        Public Shared Function GetInstance(ByVal label As Label) As WriterBase
            Dim writer As New LabelWriter(label)
            Return writer
        End Function

        Public Shared Function GetInstance(ByVal literal As Literal) As WriterBase
            Dim writer As New LiteralWriter(literal)
            Return writer
        End Function

        Public Shared Function GetInstance(ByVal page As Page) As WriterBase
            Dim writer As New AlertWriter(page)
            Return writer
        End Function

        Public Shared Function GetInstance() As WriterBase
            Dim writer As New PageWriter()
            Return writer
        End Function

        ''' <summary>
        ''' Creates the buffer on first use, so Append and Show work without setup.
        ''' </summary>
        Protected ReadOnly Property Str() As Text.StringBuilder
            Get
                If m_Str Is Nothing Then
                    m_Str = New Text.StringBuilder()
                End If
                Return m_Str
            End Get
        End Property

        Public Sub Append(ByVal info As String)
            Str.Append(info)
        End Sub

        Public Property Delimeter() As String
            Get
                Return m_Delimeter
            End Get
            Set(ByVal value As String)
                m_Delimeter = value
            End Set
        End Property

        ''' <summary>
        ''' Does nothing by default; only the label and literal writers clear their control.
        ''' </summary>
        Public Overridable Sub Reset()

        End Sub

        ''' <summary>
        ''' Protected, so instances come from subclasses or GetInstance; subclass constructors run
        ''' after this and may replace the default.
        ''' </summary>
        Protected Sub New()
            m_Delimeter = ControlChars.CrLf
        End Sub

        Private m_Str As System.Text.StringBuilder
        Private m_Delimeter As String

    End Class

End Namespace
