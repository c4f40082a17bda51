' Parses an XML stream and adds one XMLDeptNode to the inherited arr for each dept element
' directly under the root. Any parse error, or a node whose constructor throws, makes Load return
' False, and arr may then be partly filled. Nested dept elements are not added as separate
' entries.
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Xml

Namespace data_process.tranDept
Public Class tranDeptXML
    Inherits tranDeptBase
    ''' <summary>
    ''' Load parses into doc before checking arr, so a second call replaces doc but adds no nodes.
    ''' </summary>
    Private doc As XmlDocument
    Public Overrides Function Load(ByVal file As System.IO.Stream) As Boolean
        Try
            doc = New XmlDocument()
            doc.Load(file)
            If arr Is Nothing Then
                arr = New ArrayList()
                Dim nodes As XmlNodeList = doc.DocumentElement.SelectNodes("child::dept")
                For i As Integer = 0 To nodes.Count - 1
                    arr.Add(New XMLDeptNode(nodes(i)))
                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

''' <summary>
''' Each getter searches again on every call. descendant:: takes the first match at any depth that is
''' not inside a nested dept. A missing tel, fax, email or address reads as "". A missing name,
''' depid or parent makes InnerText throw in the constructor, and Load returns False.
''' </summary>
Public Class XMLDeptNode
    Inherits DeptNodeBase
    ''' <summary>
    ''' MyBase.New runs Init and then the checks, which call Name, Depid and Parent before this
    ''' constructor returns.
    ''' </summary>
    Public Sub New(ByVal node As XmlNode)
        MyBase.New(node)
    End Sub
    ''' <summary>
    ''' This field has no initializer, so it keeps the value that Init assigned during the base
    ''' constructor.
    ''' </summary>
    Dim node As XmlNode
    Protected Overrides Sub Init(ByVal obj As Object)
        Me.node = obj
    End Sub
    Public Overrides ReadOnly Property Name() As String
        Get
            ' For a dept directly under a root that is not itself a dept, ancestor-or-self counts
            ' 1, so the query matches only name elements with exactly one dept ancestor.
            Return node.SelectSingleNode("descendant::name[count(ancestor::dept) = " & node.SelectNodes("ancestor-or-self::dept").Count & "]").InnerText.Trim(space)
        End Get
    End Property
    Public Overrides ReadOnly Property Depid() As String
        Get
            Return node.SelectSingleNode("descendant::depid[count(ancestor::dept) = " & node.SelectNodes("ancestor-or-self::dept").Count & "]").InnerText.Trim(space)
        End Get
    End Property
    Public Overrides ReadOnly Property Parent() As String
        Get
            Return node.SelectSingleNode("descendant::parent[count(ancestor::dept) = " & node.SelectNodes("ancestor-or-self::dept").Count & "]").InnerText.Trim(space)
        End Get
    End Property
    Public Overrides ReadOnly Property Tel() As String
        Get
            ' ?. yields Nothing when no element is found, and If then substitutes "" before Trim.
            Return If(node.SelectSingleNode("descendant::tel[count(ancestor::dept) = " & node.SelectNodes("ancestor-or-self::dept").Count & "]")?.InnerText, "").Trim(space)
        End Get
    End Property
    Public Overrides ReadOnly Property Fax() As String
        Get
            Return If(node.SelectSingleNode("descendant::fax[count(ancestor::dept) = " & node.SelectNodes("ancestor-or-self::dept").Count & "]")?.InnerText, "").Trim(space)
        End Get
    End Property
    Public Overrides ReadOnly Property Email() As String
        Get
            Return If(node.SelectSingleNode("descendant::email[count(ancestor::dept) = " & node.SelectNodes("ancestor-or-self::dept").Count & "]")?.InnerText, "").Trim(space)
        End Get
    End Property
    Public Overrides ReadOnly Property Address() As String
        Get
            Return If(node.SelectSingleNode("descendant::address[count(ancestor::dept) = " & node.SelectNodes("ancestor-or-self::dept").Count & "]")?.InnerText, "").Trim(space)
        End Get
    End Property
End Class
End Namespace
