' Parses an XML stream and turns each person element under the root into a person node; on any
' failure it logs the exception text and returns False.
Imports System.Xml
Imports System.IO

Namespace data_process.tranPerson
    Public Class tranPersonXML
        Inherits tranPersonBase

        Dim doc As XmlDocument

        Public Overrides Function Load(ByVal file As System.IO.Stream) As Boolean
            Try

                doc = New XmlDocument
                ' With no resolver, loading does not fetch external resources that the document
                ' references.
                doc.XmlResolver = Nothing
                doc.Load(file)

                If arr Is Nothing Then
                    arr = New ArrayList

                    ' Only direct children of the root named person are taken, and deeper ones are
                    ' ignored.
                    Dim NodeList As XmlNodeList = doc.DocumentElement.SelectNodes("child::person")

                    Dim i As Integer
                    For i = 0 To NodeList.Count - 1
                        arr.Add(New XMLPersonNode(NodeList(i)))
                    Next
                End If

            Catch ex As Exception
                WELVALIA.CommonClass.Utility.EZFn.Write(ex.ToString)
                Return False
            End Try

            Return True
        End Function

    End Class
End Namespace
