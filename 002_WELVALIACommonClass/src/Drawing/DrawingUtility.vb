Namespace Drawing
''' <summary>
''' Holds only the shared GetColor lookup and keeps no state, so the same index always gives the
''' same colour, whatever was asked before.
''' </summary>
Public Class DrawingUtility

    ''' <summary>
    ''' Indexes 0 to 42 map to fixed colours. Any other index, including a negative one, falls
    ''' through the Select and returns the default Color. Colours are not all distinct, so two
    ''' indexes can draw alike.
    ''' </summary>
    Public Shared Function GetColor(ByVal index As Int32) As System.Drawing.Color
        ' Each Case returns at once, so an index reaches only one branch. An index outside 0 to
        ' 42, such as 43 or -1, leaves the Select and the function ends without a Return. It then
        ' yields the default Color structure, whose IsEmpty is True, so callers can test for that
        ' rather than draw it.
        Select Case index
            ' Of the 43 mapped indexes, only 30 give distinct colours: 0 to 10 give 11, 12 to 27
            ' give 16 and 40 to 42 give 3, while 11 and 28 to 39 reuse earlier ones.
            Case 0
                Return System.Drawing.Color.BlueViolet
            Case 1
                Return System.Drawing.Color.Brown
            Case 2
                Return System.Drawing.Color.DarkGoldenrod
            Case 3
                Return System.Drawing.Color.DarkBlue
            Case 4
                Return System.Drawing.Color.DarkCyan
            Case 5
                Return System.Drawing.Color.Chocolate
            Case 6
                Return System.Drawing.Color.DarkGreen
            Case 7
                Return System.Drawing.Color.Black
            Case 8
                Return System.Drawing.Color.Crimson
            Case 9
                Return System.Drawing.Color.Blue
            Case 10
                Return System.Drawing.Color.MediumPurple
            ' Same colour as index 2.
            Case 11
                Return System.Drawing.Color.DarkGoldenrod
            Case 12
                Return System.Drawing.Color.DarkGray
            Case 13
                Return System.Drawing.Color.DarkKhaki
            Case 14
                Return System.Drawing.Color.DarkMagenta
            Case 15
                Return System.Drawing.Color.DarkOliveGreen
            Case 16
                Return System.Drawing.Color.DarkOrange
            Case 17
                Return System.Drawing.Color.DarkOrchid
            Case 18
                Return System.Drawing.Color.DarkRed
            Case 19
                Return System.Drawing.Color.DarkSalmon
            Case 20
                Return System.Drawing.Color.DarkSeaGreen
            Case 21
                Return System.Drawing.Color.DarkSlateBlue
            Case 22
                Return System.Drawing.Color.DarkSlateGray
            Case 23
                Return System.Drawing.Color.DarkTurquoise
            Case 24
                Return System.Drawing.Color.DarkViolet
            Case 25
                Return System.Drawing.Color.DeepPink
            Case 26
                Return System.Drawing.Color.DeepSkyBlue
            ' MediumBlue at 27 appears nowhere else, so it closes the first run of distinct
            ' colours before the repeated block starts.
            Case 27
                Return System.Drawing.Color.MediumBlue
            ' Indexes 28 to 39 repeat the colours of 15 to 26 in the same order.
            Case 28
                Return System.Drawing.Color.DarkOliveGreen
            Case 29
                Return System.Drawing.Color.DarkOrange
            Case 30
                Return System.Drawing.Color.DarkOrchid
            Case 31
                Return System.Drawing.Color.DarkRed
            Case 32
                Return System.Drawing.Color.DarkSalmon
            Case 33
                Return System.Drawing.Color.DarkSeaGreen
            Case 34
                Return System.Drawing.Color.DarkSlateBlue
            Case 35
                Return System.Drawing.Color.DarkSlateGray
            Case 36
                Return System.Drawing.Color.DarkTurquoise
            Case 37
                Return System.Drawing.Color.DarkViolet
            Case 38
                Return System.Drawing.Color.DeepPink
            Case 39
                Return System.Drawing.Color.DeepSkyBlue
            ' From 40 onward the colours are new again; for example, index 40 gives DimGray, which
            ' no lower index returns.
            Case 40
                Return System.Drawing.Color.DimGray
            Case 41
                Return System.Drawing.Color.DodgerBlue
            ' Index 42 is the last one mapped.
            Case 42
                ' A Case added after this one widens the mapped range, and each index it adds
                ' stops returning the default Color.
                Return System.Drawing.Color.Firebrick
        End Select

    End Function
End Class
End Namespace
