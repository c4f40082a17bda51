' Builds a small XML document to pass as a stored-procedure parameter. The document has a root
' element (named "root" by default) that holds one param element per item, and each item's named
' values are written as attributes, child elements or CDATA child elements. AddParam must be
' called before AddParamValue, because values go into the most recently added param held in
' current_elem. The shared From* helpers wrap this pattern for string arrays, ArrayLists and
' Hashtable keys, and InnerXml or DocumentElementInnerXml gives the text to send.
Namespace Utility
    ''' <summary>
    ''' 產生傳給預存程序的XML參數
    ''' </summary>
    ''' <remarks></remarks>
    Public Class XmlParameter
        Private doc As System.Xml.XmlDocument
        Private current_elem As System.Xml.XmlElement
        Private count_val As Integer

        ''' <summary>
        ''' Each item becomes one param with a single attribute; for {"a","b"} InnerXml is
        ''' &lt;root&gt;&lt;param value="a" /&gt;&lt;param value="b" /&gt;&lt;/root&gt;.
        ''' </summary>
        Public Shared Function FromArrayList(ByVal arr As String(), Optional ByVal param As String = "value") As XmlParameter
            Dim xp As New XmlParameter
            For Each item As String In arr
                xp.AddParam()
                xp.AddParamValue(param, item)
            Next
            Return xp
        End Function

        Public Shared Function FromArrayList(ByVal arr As ArrayList, Optional ByVal param As String = "value") As XmlParameter
            Dim xp As New XmlParameter
            For Each item As String In arr
                xp.AddParam()
                xp.AddParamValue(param, item)
            Next
            Return xp
        End Function

        ''' <summary>
        ''' Only the keys are written, and Hashtable enumeration order is unspecified, so the param
        ''' order need not match the order the keys were added.
        ''' </summary>
        Public Shared Function FromHashKey(ByVal ht As Hashtable, Optional ByVal param As String = "value") As XmlParameter
            Dim xp As New XmlParameter
            For Each key As String In ht.Keys
                xp.AddParam()
                xp.AddParamValue(param, key)
            Next
            Return xp
        End Function

        ''' <summary>
        ''' The root tag is spliced into markup text, so RootTagName must be a valid XML name or
        ''' LoadXml throws.
        ''' </summary>
        Public Sub New(Optional ByVal RootTagName As String = "root")
            doc = New System.Xml.XmlDocument
            doc.LoadXml("<" & RootTagName & "></" & RootTagName & ">")
            count_val = 0
        End Sub

        ''' <summary>
        ''' The new element becomes the target of later AddParamValue calls, and the count rises
        ''' only here, not for nodes added through the XmlDocument property.
        ''' </summary>
        Public Function AddParam() As System.Xml.XmlElement
            current_elem = doc.CreateElement("param")
            doc.DocumentElement.AppendChild(current_elem)
            count_val = count_val + 1
            Return current_elem
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return count_val
            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return Count = 0
            End Get
        End Property

        Public ReadOnly Property XmlDocument() As System.Xml.XmlDocument
            Get
                Return doc
            End Get
        End Property

        ''' <summary>
        ''' Values go into the element made by the last AddParam, and before any AddParam that
        ''' target is Nothing. In Attribute mode a repeated name overwrites the earlier value, while
        ''' the element modes add another child on each call.
        ''' </summary>
        Public Sub AddParamValue(ByVal param As String, ByVal value As String, Optional ByVal mode As XmlParameterElementMode = XmlParameterElementMode.Attribute)
            Select Case mode
                Case XmlParameterElementMode.Attribute
                    current_elem.SetAttribute(param, value)
                Case XmlParameterElementMode.Element
                    Dim elem As System.Xml.XmlElement = doc.CreateElement(param)
                    elem.InnerText = value
                    current_elem.AppendChild(elem)
                Case XmlParameterElementMode.ElementCDATA
                    Dim cdataElem As System.Xml.XmlElement = doc.CreateElement(param)
                    cdataElem.AppendChild(doc.CreateCDataSection(value))
                    current_elem.AppendChild(cdataElem)
            End Select
        End Sub

        Public ReadOnly Property InnerXml() As String
            Get
                Return doc.InnerXml
            End Get
        End Property

        ''' <summary>
        ''' Unlike InnerXml, this leaves out the root tags, so the example above yields only the two
        ''' param elements.
        ''' </summary>
        Public ReadOnly Property DocumentElementInnerXml() As String
            Get
                Return doc.DocumentElement.InnerXml
            End Get
        End Property

        ''' <summary>
        ''' index counts the root's children in AddParam order. The attribute mode reads the named
        ''' attribute, and the element modes read the InnerText of the first child named key, which
        ''' for CDATA is the raw text. Both throw when that name is absent.
        ''' </summary>
        Default Public ReadOnly Property ItemValue(ByVal index As Integer, ByVal key As String, Optional ByVal mode As XmlParameterElementMode = XmlParameterElementMode.Attribute) As String
            Get
                Dim result As String = Nothing
                Select Case mode
                    Case XmlParameterElementMode.Attribute
                        result = XmlDocument.DocumentElement.ChildNodes(index).Attributes(key).Value
                    Case XmlParameterElementMode.Element, XmlParameterElementMode.ElementCDATA
                        result = XmlDocument.DocumentElement.ChildNodes(index)(key).InnerText
                End Select
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Matching is exact and case-sensitive, so any other text, including Nothing, maps to
        ''' Attribute.
        ''' </summary>
        Public Function GetElementMode(ByVal mode As String) As XmlParameterElementMode
            Select Case mode
                Case "Element"
                    Return XmlParameterElementMode.Element
                Case "ElementCDATA"
                    Return XmlParameterElementMode.ElementCDATA
                Case Else
                    Return XmlParameterElementMode.Attribute
            End Select
        End Function
    End Class
End Namespace
