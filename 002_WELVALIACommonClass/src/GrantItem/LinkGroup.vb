' Builds the script for a two-level drop-down menu. LinkGroup holds ParentItem entries, and each
' ParentItem holds ChildItem entries. LinkGroup.RenderJavascript wraps each parent's own rendering
' into a myMenu array and then calls cmDraw on 'myMenuID'. Contains looks up a parent by idx and
' remembers the hit, which GetParentLast later returns.
Imports System.Text
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility

Namespace GrantItem

    Public Class LinkGroup
        ''' <summary>
        ''' This list is untyped. The Items indexer casts each entry, so anything other than a
        ''' ParentItem added here throws InvalidCastException when it is read.
        ''' </summary>
        Public array_list As New ArrayList
        ''' <summary>
        ''' Only a successful Contains sets this. A failed lookup leaves the previous match in
        ''' place.
        ''' </summary>
        Public parent As ParentItem

        Public Function Contains(ByVal idx As Integer) As Boolean
            For i As Integer = 0 To Me.array_list.Count - 1
                ' The String idx is compared numerically with the Integer, so "07" matches 7 and a
                ' non-numeric idx throws InvalidCastException. The first match wins.
                If Me(i).idx = idx Then
                    parent = Me(i)
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns Nothing until some Contains call has succeeded.
        ''' </summary>
        Public Function GetParentLast() As ParentItem
            Return parent
        End Function

        Public Sub AddItem(ByVal item As ParentItem)
            Me.array_list.Add(item)
        End Sub

        ''' <summary>
        ''' Default property, so group(i) returns the i-th parent.
        ''' </summary>
        Default Public ReadOnly Property Items(ByVal index As Integer) As ParentItem
            Get
                Return CType(Me.array_list(index), ParentItem)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return Me.array_list.Count
            End Get
        End Property

        Public Function RenderJavascript() As String
            Dim strbuff As New StringBuilder

            strbuff.Append("<script>")
            strbuff.Append("var myMenu = [" & vbCrLf)

            For i As Integer = 0 To Me.Count - 1

                strbuff.Append(Me(i).RenderJavascript())

                ' The _cmSplit separator goes only between parents, not after the last one. An
                ' empty group renders "var myMenu = [];".
                If i <> (Me.Count - 1) Then
                    strbuff.Append(",_cmSplit," + vbCrLf)
                End If

            Next

            strbuff.Append("];" + vbCrLf)

            ' Relies on cmDraw and cmThemeOffice already being defined by script on the page.
            strbuff.Append("cmDraw ('myMenuID', myMenu, 'hbr', cmThemeOffice);")

            strbuff.Append("</script>")

            Return strbuff.ToString
        End Function
    End Class
End Namespace

Namespace GrantItem
    Public Class ParentItem
        ''' <summary>
        ''' Children render in the order they were added.
        ''' </summary>
        Private childItems As ArrayList = New ArrayList

        Public idx As String
        Public apid As String
        Public name As String
        Public link As String
        Public showway As String
        Public mode As String
        Public parent As String

        Public Sub New(ByVal idx As String, ByVal apid As String, ByVal name As String, ByVal link As String _
            , ByVal showway As String, ByVal mode As String, ByVal parent As String)
            Me.idx = idx
            Me.apid = apid
            Me.name = name
            Me.link = link
            Me.showway = showway
            Me.mode = mode
            Me.parent = parent
        End Sub

        ''' <summary>
        ''' 連結的文字
        ''' </summary>
        Private ReadOnly Property LinkStr() As String
            Get
                ' "#" means no link: it emits the JavaScript null instead of a quoted URL. Any
                ' other link is wrapped in single quotes as given.
                If Me.link = "#" Then
                    Return "null"
                Else
                    Return "'" + Me.link + "'"
                End If
            End Get
        End Property

        ''' <summary>
        ''' 畫menu用
        ''' </summary>
        Public Function RenderJavascript() As String
            Dim strbuff As New StringBuilder
            Dim target As String

            ' A leaf closes its array at once. A parent leaves its array open, appends the child
            ' arrays and closes after them. For example, parent "A" with child "B" (link "b.aspx",
            ' showway "2") gives [null, "A", 'a', 'main', "A", [null, "B", 'b.aspx',"_new", "B"]].
            If Me.IsHaveChild() = False Then
                strbuff.Append("[null, """ & Me.name & """, " & Me.LinkStr & ", 'main', """ + Me.name + """]" + vbCrLf)
            Else
                strbuff.Append("[null, """ & Me.name & """, " & Me.LinkStr & ", 'main', """ + Me.name + """," + vbCrLf)

                For i As Integer = 0 To Me.ChildCount - 1

                    ' Only showway "2" opens the child in "_new". Any other value, Nothing
                    ' included, targets the 'main' frame. Parents always target 'main'.
                    If Me.Child(i).showway = "2" Then
                        target = "_new"
                    Else
                        target = "main"
                    End If

                    strbuff.Append("  [null, """ & Me.Child(i).name & """, " & Me.Child(i).LinkStr & ",""" + target + """, """ + Me.Child(i).name + """]" + vbCrLf)
                    ' Commas go only between children.
                    If i <> (Me.ChildCount - 1) Then
                        strbuff.Append(",")
                    End If
                Next

                strbuff.Append("]")
            End If
            Return strbuff.ToString
        End Function

        ''' <summary>
        ''' Default property, so parentItem(i) returns the i-th child.
        ''' </summary>
        Default Public ReadOnly Property Child(ByVal index As Integer) As ChildItem
            Get
                Return CType(Me.childItems.Item(index), ChildItem)
            End Get
        End Property

        Public ReadOnly Property ChildCount() As Integer
            Get
                Return Me.childItems.Count
            End Get
        End Property

        Public Sub AddItem(ByVal item As ChildItem)
            Me.childItems.Add(item)
        End Sub

        Public Function IsHaveChild() As Boolean
            If Me.childItems.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class
End Namespace

Namespace GrantItem
    ''' <summary>
    ''' A leaf menu entry. It has the same fields as ParentItem, but ParentItem rendering reads only
    ''' name, link and showway from it.
    ''' </summary>
    Public Class ChildItem
        Public idx As String
        Public apid As String
        Public name As String
        Public link As String
        Public showway As String
        Public mode As String
        Public parent As String

        Public Sub New(ByVal idx As String, ByVal apid As String, ByVal name As String, ByVal link As String _
            , ByVal showway As String, ByVal mode As String, ByVal parent As String)
            Me.idx = idx
            Me.apid = apid
            Me.name = name
            Me.link = link
            Me.showway = showway
            Me.mode = mode
            Me.parent = parent
        End Sub

        ''' <summary>
        ''' 連結的文字
        ''' </summary>
        Public ReadOnly Property LinkStr() As String
            Get
                If Me.link = "#" Then
                    Return "null"
                Else
                    Return "'" + Me.link + "'"
                End If
            End Get
        End Property
    End Class
End Namespace
