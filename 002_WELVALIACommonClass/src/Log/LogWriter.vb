Imports WELVALIA.CommonClass.Db
Imports System.Text
Imports System.Web

Namespace Log
Public Class LogWriter
    Private m_Append As New StringBuilder
    Private IsLoginWriteValue As Boolean = True
    Private Shared m_Splitter As String = ", "
    Private Shared m_Linefeeder As String = "<br />"

    ''' <summary>
    ''' Stores one log row through the stored procedure and stamps it with the user id from Writer.
    ''' CStr turns the enum into its numeric text before Integer.Parse reads it back. Returns
    ''' whatever ExecuteNonQuery reports.
    ''' </summary>
    Public Function WriteLog(ByVal subapidx As Integer, ByVal exectype As ExecType, ByVal desc As String) As Integer
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "[WELVALIA.CommonClass.Log.LogWriter_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__eipel_uid", Writer())
        db.ParametersAdd("@__eipel_subapidx", subapidx)
        db.ParametersAdd("@__eipel_etid", Integer.Parse(CStr(exectype)))
        db.ParametersAdd("@__eipel_desc", desc)
        Return db.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Gives the logged-in user id from Session when login stamping is on, otherwise 1. Any
    ''' exception, such as having no current HttpContext or session, also falls back to 1.
    ''' </summary>
    Public Function Writer() As Integer
        Try
            If IsLoginWriteValue Then
                If HttpContext.Current.Session("login_uid") IsNot Nothing Then
                    Return CInt(HttpContext.Current.Session("login_uid"))
                End If
            End If
        Catch ex As Exception
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Writes key=value and then the ", " separator unless ShowSplitter is False. For example,
    ''' Append("a","1") followed by Append("b","2",False) gives "a=1, b=2".
    ''' </summary>
    Public Sub Append(ByVal key As String, ByVal value As String, Optional ByVal ShowSplitter As Boolean = True)
        m_Append.Append(key)
        m_Append.Append("=")
        m_Append.Append(value)
        If ShowSplitter Then
            m_Append.Append(m_Splitter)
        End If
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(ByVal isLoginWrite As Boolean)
        IsLoginWriteValue = isLoginWrite
    End Sub

    Public Sub AppendLineFeed()
        m_Append.Append(m_Linefeeder)
    End Sub

    Public Function ToDescription() As String
        Return m_Append.ToString()
    End Function

    Private Sub Clear()
        m_Append.Length = 0
    End Sub
End Class
End Namespace
