' Tallies counts per year, month and dn, adding each count to the dn and to every comma-separated
' suffix of it, so parent nodes hold the sums of their children. Count is the number of distinct
' keys, and TotalCount is the sum of counts as passed in, each counted once. Missing keys read as
' 0.
Imports WELVALIA.CommonClass.Utility

Namespace Flow.FlowStatistic
Public Class Htdn
    Dim ht As New Hashtable
    Dim total As Integer = 0
    Public Sub New()

    End Sub
    ReadOnly Property Count() As Integer
        Get
            Return Me.ht.Count
        End Get
    End Property

    ReadOnly Property TotalCount() As Integer
        Get
            Return total
        End Get
    End Property

    ''' <summary>
    ''' Keys join the year, the month passed through StringUtility.String2ZeroString with width 2,
    ''' and the dn with underscores. Items must be queried in that same format.
    ''' </summary>
    Private Sub AddCount(ByVal dn As String, ByVal count As Integer, ByVal year As Integer, ByVal month As Integer)
        'dn 必為roleid才與 template 匹配
        Dim key As String = year.ToString & "_" & StringUtility.String2ZeroString(month.ToString, 2) & "_" & dn
        If ht.ContainsKey(key) Then
            ht(key) += count
        Else
            ht.Add(key, count)
        End If
    End Sub
    ''' <summary>
    ''' 加入每個dn
    ''' </summary>
    ''' <param name="dn">unit/dept/user</param>
    ''' <param name="count">計數</param>
    ''' <remarks></remarks>
    Public Sub AddItem(ByVal dn As String, ByVal count As Integer, ByVal year As Integer, ByVal month As Integer)

        ProcessParentCount(dn, count, year, month)

        ' The count is added once per call, not once per ancestor. AddItem("ou=a,o=c", 2) then
        ' AddItem("ou=b,o=c", 3) for one month leaves o=c at 5, TotalCount at 5 and Count at 3.
        total += count

    End Sub
    '向上將dn tree的數字加起來
    Private Sub ProcessParentCount(ByVal dn As String, ByVal count As Integer, ByVal year As Integer, ByVal month As Integer)
        Dim dnList As ArrayList = ProcessDn(dn)

        For i As Integer = 0 To dnList.Count - 1
            AddCount(dnList(i), count, year, month)
        Next
    End Sub
    Private Function ProcessDn(ByVal dn As String) As ArrayList
        Dim result As New ArrayList
        Dim subdn As New Text.StringBuilder
        Dim ary As String()
        ary = EZFn.StringToArray(dn, ",")
        ' Builds suffixes from the right: "ou=a,ou=b,o=c" gives "o=c", "ou=b,o=c", then the full
        ' dn; Reverse puts the full dn first.
        For i As Integer = ary.Length - 1 To 0 Step -1
            If i <> ary.Length - 1 Then subdn.Insert(0, ",")
            subdn.Insert(0, ary(i))
            result.Add(subdn.ToString)
        Next
        result.Reverse()
        Return result
    End Function
    Default Public ReadOnly Property Items(ByVal key As String) As Integer
        Get
            If ht.ContainsKey(key) = True Then
                Return ht(key)
            Else
                Return 0
            End If
        End Get
    End Property
End Class
End Namespace
