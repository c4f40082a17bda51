' Reads one person record out of an XML node. Each read-only property looks up a child element by
' name with an XPath descendant search and returns its text trimmed of the characters held in
' space. The node reaches the class through the base constructor and is stored by the Init
' override, so every property depends on Init having run first. Nothing is cached, and each read
' repeats the search.
Imports Microsoft.VisualBasic
Imports System

Imports System.Xml

Namespace data_process.tranPerson
	Public Class XMLPersonNode
		Inherits PersonNodeBase

		''' <summary>
		''' Set only in Init; while it is Nothing, every property read throws.
		''' </summary>
		Private node As XmlNode

		''' <summary>
		''' Does not store node itself; the field is filled only when Init receives the object.
		''' </summary>
		Public Sub New(ByVal node As XmlNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Sub Init(ByVal obj As Object)
			' DirectCast throws InvalidCastException if obj is not an XmlNode.
			node = DirectCast(obj, XmlNode)
		End Sub


		Public Overrides ReadOnly Property Id() As String
			Get
				' descendant:: matches at any depth and SelectSingleNode takes the first match in
				' document order; if there is no id element it returns Nothing and InnerText
				' throws NullReferenceException.
				Return node.SelectSingleNode("descendant::id").InnerText.Trim(space)
			End Get
		End Property

		Public Overrides ReadOnly Property Workid() As String
			Get
				Return node.SelectSingleNode("descendant::workid").InnerText.Trim(space)
			End Get
		End Property

		Public Overrides ReadOnly Property Name() As String
			Get
				Return node.SelectSingleNode("descendant::name").InnerText.Trim(space)
			End Get
		End Property

		Public Overrides ReadOnly Property Engname() As String
			Get
				Return node.SelectSingleNode("descendant::engname").InnerText.Trim(space)
			End Get
		End Property

		Public Overrides ReadOnly Property Depid() As String
			Get
				Return node.SelectSingleNode("descendant::depid").InnerText.Trim(space)
			End Get
		End Property
		Public Overrides ReadOnly Property Postcode() As String
			Get
				Return node.SelectSingleNode("descendant::postcode").InnerText.Trim(space)
			End Get
		End Property
		Public Overrides ReadOnly Property Rolecode() As String
			Get
				Return node.SelectSingleNode("descendant::rolecode").InnerText.Trim(space)
			End Get
		End Property

		Public Overrides ReadOnly Property Crkcode() As String
			Get
				Return node.SelectSingleNode("descendant::crkcode").InnerText.Trim(space)
			End Get
		End Property

		Public Overrides ReadOnly Property Arrdate() As String
			Get
				' Dates come back as raw text and are not parsed.
				Return node.SelectSingleNode("descendant::arrdate").InnerText.Trim(space)
			End Get
		End Property

		Public Overrides ReadOnly Property Initialempdate() As String
			Get
				Return node.SelectSingleNode("descendant::initialempdate").InnerText.Trim(space)
			End Get
		End Property

		Public Overrides ReadOnly Property Birth() As String
			Get
				Return node.SelectSingleNode("descendant::birth").InnerText.Trim(space)
			End Get
		End Property

		Public Overrides ReadOnly Property Tel() As String
			Get
				Return node.SelectSingleNode("descendant::tel").InnerText.Trim(space)
			End Get
		End Property

		Public Overrides ReadOnly Property Email() As String
			Get
				Return node.SelectSingleNode("descendant::email").InnerText.Trim(space)
			End Get
		End Property

		Public Overrides ReadOnly Property Gender() As String
			Get
				Return node.SelectSingleNode("descendant::gender").InnerText.Trim(space)
			End Get
		End Property

	End Class
End Namespace
