' Stand-in for Antlr.StringTemplate (the StringTemplate template engine), which no registry serves.
' It fills a text template with named attributes. Only this syntax is supported:
'   $name$        the value of attribute "name".
'   $name.key$    for each value of "name": the entry "key" of an IDictionary (such as a Hashtable),
'                 the column "key" of a DataRow, or else the public property or field "key" of the
'                 object (name case ignored). Steps can be chained: $name.a.b$.
' Names are made of letters, digits and "_" and start with a letter or "_"; attribute names are
' case-sensitive. A "$" that does not open such a reference ("$", a name, "$") is copied as it is,
' so there is no escape and no other construct: no $name:{...}$, no $if(...)$, no separators,
' no formats, no template calls or includes, no comments.
' Rendering: an unset attribute, Nothing, DBNull or a missing key, column or property gives "".
' SetAttribute on a name that already has a value adds the new value: all values are written one
' after another with nothing between them. A value that is a list (any IEnumerable but a String or
' an IDictionary) is written item by item the same way. Any other value is written with ToString().
' StringTemplateGroup.GetInstanceOf(name) reads the file name + ".st" (UTF-8 unless it has another
' byte-order mark) in the group's root folder, whole and as it is, as a new template.
Imports System.Data
Imports System.Reflection

Namespace Antlr.StringTemplate
    Public Class StringTemplate
        Private ReadOnly m_Template As String
        Private ReadOnly m_Attributes As New Dictionary(Of String, List(Of Object))(StringComparer.Ordinal)

        Public Sub New()
            Me.New("")
        End Sub

        Public Sub New(ByVal template As String)
            If template Is Nothing Then template = ""
            m_Template = template
        End Sub

        ''' <summary>Adds a value to the attribute; a second value makes the attribute multi-valued.</summary>
        Public Sub SetAttribute(ByVal name As String, ByVal value As Object)
            Dim values As List(Of Object) = Nothing
            If Not m_Attributes.TryGetValue(name, values) Then
                values = New List(Of Object)
                m_Attributes.Add(name, values)
            End If
            values.Add(value)
        End Sub

        Public Sub RemoveAttribute(ByVal name As String)
            m_Attributes.Remove(name)
        End Sub

        ''' <summary>Removes every attribute.</summary>
        Public Sub Reset()
            m_Attributes.Clear()
        End Sub

        ''' <summary>The template with every reference replaced by its attribute's values.</summary>
        Public Overrides Function ToString() As String
            Dim output As New StringBuilder()
            Dim i As Integer = 0
            Do While i < m_Template.Length
                Dim c As Char = m_Template(i)
                Dim close As Integer = -1
                If c = "$"c Then close = ReferenceEnd(i + 1)
                If close < 0 Then
                    output.Append(c)
                    i += 1
                Else
                    Dim path() As String = m_Template.Substring(i + 1, close - i - 1).Split("."c)
                    Dim values As List(Of Object) = Nothing
                    If m_Attributes.TryGetValue(path(0), values) Then
                        For Each value As Object In values
                            Write(output, value, path, 1)
                        Next
                    End If
                    i = close + 1
                End If
            Loop
            Return output.ToString()
        End Function

        ''' <summary>
        ''' The position of the "$" that closes a reference whose name starts at start, or -1 when
        ''' the text there is not name(.name)* followed by "$".
        ''' </summary>
        Private Function ReferenceEnd(ByVal start As Integer) As Integer
            Dim i As Integer = start
            Do
                If i >= m_Template.Length Then Return -1
                If Not (Char.IsLetter(m_Template(i)) OrElse m_Template(i) = "_"c) Then Return -1
                Do While i < m_Template.Length AndAlso (Char.IsLetterOrDigit(m_Template(i)) OrElse m_Template(i) = "_"c)
                    i += 1
                Loop
                If i >= m_Template.Length Then Return -1
                If m_Template(i) = "$"c Then Return i
                If m_Template(i) <> "."c Then Return -1
                i += 1
            Loop
        End Function

        ''' <summary>Writes value, after following path from step on.</summary>
        Private Shared Sub Write(ByVal output As StringBuilder, ByVal value As Object, ByVal path() As String, ByVal [step] As Integer)
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return
            Dim isList As Boolean = TypeOf value Is IEnumerable AndAlso Not TypeOf value Is String AndAlso Not TypeOf value Is IDictionary
            If isList Then
                For Each item As Object In CType(value, IEnumerable)
                    Write(output, item, path, [step])
                Next
            ElseIf [step] < path.Length Then
                Write(output, Member(value, path([step])), path, [step] + 1)
            Else
                output.Append(value.ToString())
            End If
        End Sub

        ''' <summary>The entry, column, property or field key of value, or Nothing.</summary>
        Private Shared Function Member(ByVal value As Object, ByVal key As String) As Object
            If TypeOf value Is IDictionary Then
                Dim dictionary As IDictionary = CType(value, IDictionary)
                If dictionary.Contains(key) Then Return dictionary(key)
                Return Nothing
            End If
            If TypeOf value Is DataRow Then
                Dim row As DataRow = CType(value, DataRow)
                If row.Table.Columns.Contains(key) Then Return row(key)
                Return Nothing
            End If
            Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
            Dim prop As PropertyInfo = value.GetType().GetProperty(key, flags)
            If prop IsNot Nothing AndAlso prop.GetIndexParameters().Length = 0 Then Return prop.GetValue(value, Nothing)
            Dim field As FieldInfo = value.GetType().GetField(key, flags)
            If field IsNot Nothing Then Return field.GetValue(value)
            Return Nothing
        End Function
    End Class

    Public Class StringTemplateGroup
        Private ReadOnly m_RootDir As String

        ''' <summary>name only labels the group; templates are read from rootDir.</summary>
        Public Sub New(ByVal name As String, ByVal rootDir As String)
            m_RootDir = rootDir
        End Sub

        ''' <summary>A new template from the file name + ".st" in the root folder; a missing file throws.</summary>
        Public Function GetInstanceOf(ByVal name As String) As StringTemplate
            Return New StringTemplate(File.ReadAllText(Path.Combine(m_RootDir, name & ".st")))
        End Function
    End Class
End Namespace
