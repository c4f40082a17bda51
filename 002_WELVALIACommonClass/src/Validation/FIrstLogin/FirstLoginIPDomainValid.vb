Imports System.Web.HttpContext
Imports System.Text

Namespace Validation.FIrstLogin
''' <summary>
''' Checks an IP address against the FirstLoginIPDomain rows whose eipflipd_isDeleted is 0, and
''' returns True on the first match.
''' </summary>
Public Class FirstLoginIPDomainValid
    Private IPValue As String
    ''' <summary>
    ''' Stores the address exactly as given, with no trimming or normalising, so any later
    ''' comparison sees the caller's exact text.
    ''' </summary>
    Sub New(ByVal ip As String)
        IPValue = ip
    End Sub

    Public Overridable Function IsIPValid() As Boolean
        ' A null or empty address returns False before the database is read.
        If String.IsNullOrEmpty(IPValue) Then Return False
        Dim dt As DataTable = GetValidIPDatatable()
        For Each dr As DataRow In dt.Rows
            Dim ip As String = dr("eipflipd_ip")
            Dim isWildcard As Boolean = ip.Contains("*")
            If isWildcard Then
                ip = ip.Substring(0, ip.IndexOf("*"))
            End If
            Try
                If isWildcard Then
                    ' Case-sensitive ordinal prefix test.
                    If IPValue.StartsWith(ip, System.StringComparison.Ordinal) Then
                        Return True
                    End If
                ElseIf String.Equals(IPValue, ip, System.StringComparison.Ordinal) Then
                    Return True
                End If
            Catch ex As Exception
                ' A failed comparison is logged with both values, and the loop moves on to the
                ' next row.
                Cron.CronUtility.Log(Me.GetType.ToString, "IPValue=" & IPValue.ToString)
                Cron.CronUtility.Log(Me.GetType.ToString, "ip=" & ip.ToString)
                Cron.CronUtility.Log(Me.GetType.ToString, "ip.Length=" & ip.Length.ToString)
            End Try
        Next
        ' Reached when no row matches, including when the table is empty.
        Return False
    End Function


    ''' <summary>
    ''' Reads from the WELVALIA connection. Subclasses can override this to supply the rows another way.
    ''' </summary>
    Protected Overridable Function GetValidIPDatatable() As DataTable
        ' Fixed query text with no parameters.
        Dim sqlstr As New StringBuilder()
        sqlstr.Append("select * from FirstLoginIPDomain where eipflipd_isDeleted = 0")
        Dim dbHandler As Db.GenericDb = Db.GenericDb.GetDbInstance()
        dbHandler.NewCommand("WELVALIA")
        dbHandler.CommandType = CommandType.Text
        dbHandler.CommandText = sqlstr.ToString()
        Return dbHandler.GetDataTable("")
    End Function

End Class
End Namespace
