Imports System.Web.UI
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Text.RegularExpressions
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Param

Namespace Utility
''' <summary>
''' Shared helpers for database procedure upkeep, time formatting, splitting strings and
''' distinguished names, writing to the response and registering client scripts. The class keeps no
''' per-instance state; only the shared fields below are kept between calls.
''' </summary>
Public Class EZFn
    ''' <summary>
    ''' Separator array that GetId uses to cut a distinguished name at its first comma.
    ''' </summary>
    Private Shared split As Char() = {","c}
    ''' <summary>
    ''' The greedy ".*" before "=" makes the group capture everything after the last "=" in the
    ''' text, so "cn=abc" yields "abc". GetId depends on this pattern, so changing it changes what
    ''' GetId returns.
    ''' </summary>
    Public Shared reg As New Regex(".*=(.+)")

#Region " Stored Procedure "

    ''' <summary>
    ''' Runs the given text as a batch on the named database. The text is passed as a bound
    ''' parameter to execute() rather than joined into the command text. Any failure is raised
    ''' through ExecuteNonQuery_Exception.
    ''' </summary>
    Public Shared Sub EvalSqlString(ByVal dbname As String, ByVal content As String)
        Dim Db As GenericDb = GenericDb.GetDbInstance
        Db.NewCommand(dbname)
        Db.CommandType = CommandType.Text
        Db.CommandText = "execute(@__text)"
        Db.ParametersAdd("@__text", content)
        Db.ExecuteNonQuery_Exception()
    End Sub

    ''' <summary>
    ''' Calls a stored procedure on the "StoredProManager" connection with the id as its only
    ''' parameter. It returns the affected-row count that ExecuteNonQuery reports.
    ''' </summary>
    Public Shared Function DeleteProcedure(ByVal id As Integer) As Integer
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("StoredProManager")
        db.CommandText = "[WELVALIA.StoredProManager.StoreProEdit_4]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__id", id)
        Return db.ExecuteNonQuery

    End Function

    ''' <summary>
    ''' Deletes rows from the StoredProcedure table that match both the class name and the serial.
    ''' No matching row is not treated as an error.
    ''' </summary>
    Public Shared Sub DeleteProcedure(ByVal classname As String, ByVal serial As Integer)
        Dim Db As GenericDb = GenericDb.GetDbInstance
        Db.NewCommand("StoredProManager")
        Db.CommandType = CommandType.Text
        Db.CommandText = "delete from StoredProcedure where class_name = @__classname and serial = @__serial"
        Db.ParametersAdd("@__classname", classname)
        Db.ParametersAdd("@__serial", serial)
        Db.ExecuteNonQuery_Exception()
    End Sub

    ''' <summary>
    ''' Any existing procedure with the same name is dropped first, so a repeated call replaces it
    ''' instead of failing as a duplicate. The content is appended straight after the name, so it
    ''' must begin with whatever follows the name in CREATE PROCEDURE, such as the parameters and
    ''' the AS body.
    ''' </summary>
    Public Shared Sub CreateProcedure(ByVal dbname As String, ByVal proname As String, ByVal content As String)
        DropProcedure(dbname, proname)
        Dim Db As GenericDb = GenericDb.GetDbInstance
        Db.NewCommand(dbname)
        Db.CommandType = CommandType.Text
        Db.CommandText = "create procedure " & proname & content
        Db.ExecuteNonQuery_Exception()
    End Sub

    ''' <summary>
    ''' Drops the procedure only when sysobjects has an object of that name under dbo that is
    ''' flagged as a procedure. A missing name, or a non-procedure object with the same name, is
    ''' left alone and raises no error.
    ''' </summary>
    Public Shared Sub DropProcedure(ByVal dbname As String, ByVal proname As String)
        Dim Db As GenericDb = GenericDb.GetDbInstance
        Db.NewCommand(dbname)
        Db.CommandText = "if exists (select * from dbo.sysobjects where id = object_id(N'[dbo]." + proname + "') and OBJECTPROPERTY(id, N'IsProcedure') = 1) drop procedure [dbo]." + proname
        Db.CommandType = CommandType.Text
        Db.ExecuteNonQuery_Exception()
    End Sub

#End Region

#Region " DateTime "

    ''' <summary>
    ''' Turns a count of minutes into a clock-style string. For example, 90 gives the TimeSpan text
    ''' "01:30:00", which DateTime.Parse reads as 01:30 today. The default "HH/mm" format then
    ''' renders it with the culture's date separator, for example "01/30".
    ''' </summary>
    Public Shared Function ToHour(ByVal Minute As Integer, Optional ByVal format As String = "HH/mm") As String
        Dim tss As TimeSpan = TimeSpan.FromMinutes(Minute)
        Try
            Return (DateTime.Parse(tss.ToString())).ToString(format)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Inclusive overlap test: the ranges meet when the larger start is not past the smaller end.
    ''' For 1-5 and 5-9, max 5 &lt;= min 5, so touching ends count as overlap. For 1-4 and 5-9, 5
    ''' &lt;= 4 is false. The result is only meaningful when each from is not greater than its to.
    ''' </summary>
    Public Shared Function RangeOverlap(ByVal rangeFrom1 As Integer, ByVal rangeTo1 As Integer, ByVal rangeFrom2 As Integer, ByVal rangeTo2 As Integer) As Boolean
        If (Math.Max(rangeFrom1, rangeFrom2) <= Math.Min(rangeTo1, rangeTo2)) Then
            Return True
        End If
        Return False
    End Function

#End Region

#Region " Other "

    ''' <summary>
    ''' Nothing, or any value whose ToString is empty or only whitespace, counts as empty. So " " is
    ''' empty, but 0 and False are not.
    ''' </summary>
    Public Shared Function IsEmpty(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return True
        ElseIf obj.ToString.Trim() = "" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Removes the application's default root suffix from the DN, splits what is left on commas and
    ''' returns the last component with "ou=" removed. That last component is the one nearest the
    ''' root. For example, "cn=u,ou=B,ou=A" followed by the root returns "A".
    ''' </summary>
    Public Shared Function GetFirstDepid(ByVal dn As String) As String
        Dim ArrDepId As String() = StringToArray(dn.Replace("," & Current.Application("defaultrootdn"), ""), ",")
        If ArrDepId.Length > 0 Then
            Return ArrDepId(ArrDepId.Length - 1).Replace("ou=", "")
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Takes the first comma-separated component of the DN and returns the text after its "=", so
    ''' "cn=john,ou=x" gives "john". If that component has no "=" followed by text, there is no
    ''' capture and Captures(0) throws.
    ''' </summary>
    Public Shared Function GetId(ByVal dn As String) As String
        Return reg.Match(dn.Split(split)(0)).Groups(1).Captures(0).Value
    End Function
#End Region


#Region " String "

    ''' <summary>
    ''' The target is compiled as a new regular expression on each call, so any metacharacters in it
    ''' act as pattern syntax, not literal text.
    ''' </summary>
    Public Shared Function Matches(ByVal str As String, ByVal target As String) As MatchCollection
        Return New Regex(target).Matches(str)
    End Function
    ''' <summary>
    ''' The separator is used as a regex pattern, not literal text. ";" and "," behave as plain
    ''' characters, but "." or "|" would be read as pattern syntax. Input without the separator
    ''' comes back as a one-element array holding the whole string.
    ''' </summary>
    Public Shared Function StringToArray(ByVal str As String, Optional ByVal separator As String = ";") As String()
        Dim splitter As Regex
        splitter = New Regex(New [String]((separator)))
        Return splitter.Split(str)
    End Function
#End Region

#Region " Write Html "

    ''' <summary>
    ''' Writes the text as-is, followed by a line break tag, to the current response. With no HTTP
    ''' context, nothing is written.
    ''' </summary>
    Public Shared Sub Write(ByVal info_str As String)
        If Current.CurrentHttpContext Is Nothing Then
            Return
        End If

        Current.Response.Write(info_str & vbCrLf & "<br>" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Gives the same output as Write, but only when Current.IsDebug is set. Both guards return
    ''' silently.
    ''' </summary>
    Public Shared Sub DeBugWrite(ByVal info_str As String)
        If Not Current.IsDebug Then
            Return
        End If

        If Current.CurrentHttpContext Is Nothing Then
            Return
        End If

        Current.Response.Write(info_str & vbCrLf & "<br>" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Returns the text after the last backslash, or after the last slash when there is no
    ''' backslash. For example, "C:\a\b.txt" gives "b.txt" and "x/y.png" gives "y.png". A backslash
    ''' anywhere takes priority over a later slash. With neither character, idx stays -1 and the
    ''' whole string is returned. The optional response only receives a trace line.
    ''' </summary>
    Public Shared Function BaseName(ByVal str As String, Optional ByVal Response As HttpResponse = Nothing) As String
        Dim idx As Integer = str.LastIndexOf("\"c)

        If idx = -1 Then
            idx = str.LastIndexOf("/"c)
        End If
        If Not Response Is Nothing Then
            Response.Write(str + " => " + idx.ToString + " : " + str.Length.ToString() + "<br>")
        End If

        Return str.Substring(idx + 1, str.Length - idx - 1)
    End Function

#End Region

#Region " Javascript Client Script "

    ''' <summary>
    ''' Registers the code, wrapped in a script element, as a client script block. A new GUID key on
    ''' each call keeps repeated calls on one page from being merged as duplicates.
    ''' </summary>
    Public Shared Sub ClientScript(ByVal Page As Page, ByVal [code] As String)
        Page.ClientScript.RegisterClientScriptBlock(GetType(String), Guid.NewGuid().ToString(), GetScript(code))
    End Sub

    ''' <summary>
    ''' Registers a startup script through ScriptManager, so it is also sent during partial-page
    ''' postbacks. A new GUID key is used each time. addScriptTags decides whether ScriptManager
    ''' wraps msg in script tags.
    ''' </summary>
    Public Shared Sub ClientScriptAjax(ByVal Page As Page, ByVal msg As String, Optional ByVal addScriptTags As Boolean = False)
        ScriptManager.RegisterStartupScript(Page, GetType(Page), Guid.NewGuid().ToString(), msg, addScriptTags)
    End Sub

    ''' <summary>
    ''' Overload for registering from inside a control rather than a page.
    ''' </summary>
    Public Shared Sub ClientScriptAjax(ByVal Control As Control, ByVal msg As String, Optional ByVal addScriptTags As Boolean = False)
        ScriptManager.RegisterStartupScript(Control, GetType(Control), Guid.NewGuid().ToString(), msg, addScriptTags)
    End Sub

    ''' <summary>
    ''' Shared by every request in the application. It remembers the texts already alerted in the
    ''' current throttling window.
    ''' </summary>
    Private Shared msgList As New ArrayList
    ''' <summary>
    ''' Start of the current throttling window, shared in the same way as msgList.
    ''' </summary>
    Private Shared lastMsgTime As DateTime = DateTime.Now
    ''' <summary>
    ''' Shows a JavaScript alert according to the "Appl.showMsg" setting. "1" alerts, optionally
    ''' suppressing repeats within a window of "WELVALIA.oneTimeAlert" seconds. "2" alerts except on
    ''' paths containing the appl folder. Any other value shows nothing.
    ''' </summary>
    Public Shared Sub ClientAlert(ByRef Page As Page, ByVal msg As String)
        Dim ts As New TimeSpan(0, 0, 0, 1)
        ts = DateTime.Now.Subtract(lastMsgTime)
        Select Case Current.Application("Appl.showMsg")
            Case "1"
                If Current.Application("WELVALIA.oneTimeAlert") <> "0" Then
                    ' When more than the configured seconds have passed since the window opened, a
                    ' new window starts and the remembered list is emptied. For example, with
                    ' "10", a repeat 11 seconds after the window began is shown again, but a
                    ' repeat after 5 seconds is dropped.
                    If ts.TotalSeconds > Convert.ToInt32(Current.Application("WELVALIA.oneTimeAlert")) Then
                        lastMsgTime = DateTime.Now
                        msgList = New ArrayList
                    End If
                    ' Text already shown in this window is skipped. JavaScriptStringEncode keeps
                    ' quotes in the message from ending the alert's string literal.
                    If Not msgList.Contains(msg) Then
                        msgList.Add(msg)
                        ClientScript(Page, "alert('" & HttpUtility.JavaScriptStringEncode(msg) & "');")
                    End If
                Else
                    ' A setting of "0" turns throttling off, so every call produces an alert.
                    ClientScript(Page, "alert('" & HttpUtility.JavaScriptStringEncode(msg) & "');")
                End If

            Case "2"
                ' In mode "2", requests whose path contains this segment get no alert.
                If Page.Request.Path.ToString().Contains("WELVALIA/humanly/appl") Then
                    Return
                End If
                ClientScript(Page, "alert('" & HttpUtility.JavaScriptStringEncode(msg) & "');")
            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Encodes the message and registers it as a startup alert, with ScriptManager adding the
    ''' script tags.
    ''' </summary>
    Public Shared Sub ClientAlertAjax(ByRef Page As Page, ByVal msg As String)
        ClientScriptAjax(Page, "alert('" & HttpUtility.JavaScriptStringEncode(msg) & "');", True)
    End Sub

    Public Shared Sub ClientAlertAjax(ByRef Control As Control, ByVal msg As String)
        ClientScriptAjax(Control, "alert('" & HttpUtility.JavaScriptStringEncode(msg) & "');", True)
    End Sub

    ''' <summary>
    ''' Returns the alert as a ready-made script element instead of registering it, for callers that
    ''' write the markup themselves.
    ''' </summary>
    Public Shared Function GetClientAlert(ByVal msg As String) As String
        Return GetScript("alert('" & HttpUtility.JavaScriptStringEncode(msg) & "');")
    End Function

    ''' <summary>
    ''' Wraps the code in a script element, with line breaks after the opening tag, the code and the
    ''' closing tag.
    ''' </summary>
    Public Shared Function GetScript(ByVal [code] As String) As String
        Dim script As New StringBuilder()
        script.Append("<script type='text/javascript'>" & vbCrLf)
        script.Append([code] & vbCrLf)
        script.Append("</" & "script>" & vbCrLf)
        Return script.ToString()
    End Function

#End Region

End Class
''' <summary>
''' Debug helpers that describe where a control sits by walking upward from it.
''' </summary>
Public Class FindUtil
    'Useful for debugging, to see where you are
    Public Shared Function DumpParents(ByVal c As Control) As String
        ' Starts with the control itself, then appends each ancestor through Parent up to the
        ' root. Each entry is the ID plus the runtime type, separated by " -><br>"; a control
        ' without an ID contributes an empty ID.
        Dim sb As New StringBuilder()
        sb.Append(c.ID + " (" + c.[GetType]().ToString() + ")")
        While Not (c.Parent Is Nothing)
            c = c.Parent
            sb.Append(" -><br>")
            sb.Append(c.ID + " (" + c.[GetType]().ToString() + ")")
        End While

        Return sb.ToString()
    End Function

    'Useful for debugging, to see where you are
    Public Shared Function DumpNamingContainers(ByVal c As Control) As String
        ' Follows NamingContainer instead of Parent, so only the containers that scope IDs appear.
        ' This is the chain that builds ClientID and UniqueID prefixes.
        Dim sb As New StringBuilder()
        sb.Append(c.ID + " (" + c.[GetType]().ToString() + ")")
        While Not (c.NamingContainer Is Nothing)
            c = c.NamingContainer
            sb.Append(" -><br>")
            sb.Append(c.ID + " (" + c.[GetType]().ToString() + ")")
        End While

        Return sb.ToString()
    End Function
End Class

''' <summary>
''' Builds a simple HTML document from a title, a charset and an ordered list of body fragments. It
''' also holds shared helpers for cookies, rendering controls and small client scripts.
''' </summary>
Public Class Html

#Region " member "

    Private title_str As String = "title"
    Private charset_str As String = "utf-8"

#End Region

#Region " Property "

    ''' <summary>
    ''' Returns the request cookie's value. It returns an empty string when there is no HTTP context
    ''' or no cookie with that name.
    ''' </summary>
    Public Shared Function GetCookie(ByVal target As String) As String
        If Current.CurrentHttpContext Is Nothing Then
            Return ""
        End If

        If Not (Current.CurrentHttpContext.Request.Cookies(target) Is Nothing) Then
            Return Current.CurrentHttpContext.Request.Cookies(target).Value
        Else
            Return ""
        End If
    End Function

#End Region

#Region " document "

    ''' <summary>
    ''' The defaults match the field initialisers, so New Html() renders a page titled "title" with
    ''' a utf-8 charset.
    ''' </summary>
    Public Sub New(Optional ByVal title As String = "title", Optional ByVal charset As String = "utf-8")
        MyBase.New()
        charset_str = charset
        title_str = title
    End Sub

    Public Property Title() As String
        Get
            Return title_str
        End Get
        Set(ByVal Value As String)
            title_str = Value
        End Set
    End Property

    Public Property Charset() As String
        Get
            Return charset_str
        End Get
        Set(ByVal Value As String)
            charset_str = Value
        End Set
    End Property

    ''' <summary>
    ''' Body fragments in the order they were added; RenderHtml emits them in this order.
    ''' </summary>
    Private item As New ArrayList

    Public Sub ElementAdd(ByVal str As String)
        item.Add(str)
    End Sub

    ''' <summary>
    ''' Default property, so html(i) returns the i-th fragment. An index outside 0 to Count-1
    ''' throws.
    ''' </summary>
    Default Public ReadOnly Property Items(ByVal index As Integer) As String
        Get
            Return item(index)
        End Get
    End Property

    Public Function RenderHtml() As String
        Dim str As New StringBuilder

        ' Title and charset are inserted without HTML encoding.
        str.Append("<html><head><title>" + title_str + "</title>")
        str.Append("<meta http-equiv='Content-Type' content='text/html; charset=" + charset_str + "'>")
        str.Append("</head><body>")

        For index As Integer = 0 To item.Count - 1
            str.Append(Me(index).ToString())
        Next

        str.Append("</body></html>")

        Return str.ToString()
    End Function

#End Region

#Region " Function "
    ''' <summary>
    ''' Renders the control into a string through an HtmlTextWriter over a StringWriter. Exceptions
    ''' from RenderControl are not caught.
    ''' </summary>
    Public Shared Function ControlToHtml(ByRef ctrl As Control) As String
        Dim sw As New StringWriter
        Dim hw As New HtmlTextWriter(sw)
        ctrl.RenderControl(hw)
        Return sw.ToString()
    End Function

    ''' <summary>
    ''' When the hosting page implements IRenderGridView, its IsVerifyRender is switched off before
    ''' rendering. Exceptions go to DeBugWrite, and whatever was written so far, possibly nothing,
    ''' is returned instead of throwing.
    ''' </summary>
    Public Shared Function RenderControl(ByVal control As Control) As String
        Dim writer As New StringWriter()
        Try
            If Not (control.Page Is Nothing) Then
                If TypeOf (control.Page) Is IRenderGridView Then
                    DirectCast(control.Page, IRenderGridView).IsVerifyRender = False
                End If
            End If

            control.RenderControl(New HtmlTextWriter(writer))
        Catch ex As Exception
            EZFn.DeBugWrite(ex.ToString())
        End Try

        Return writer.ToString()
    End Function
    'Render A Control
    Public Shared Function RenderControl(ByVal control As TemplateControl) As String
        ' Any TemplateControl argument, such as a page or user control, picks this overload
        ' because it is more specific. It has no error handling and does not touch
        ' IRenderGridView. The 1024 capacity is only a starting size.
        Dim buffer As New StringBuilder(1024)


        Dim textWriter As New StringWriter(buffer)
        Dim htmlWriter As New HtmlTextWriter(textWriter)
        control.RenderControl(htmlWriter)

        Return buffer.ToString()
    End Function

    ''' <summary>
    ''' Runs the page at that path inside the current request with Server.Execute and captures its
    ''' output. It needs an active HttpContext.
    ''' </summary>
    Public Shared Function RenderPage(ByVal pageLocation As String) As String
        Dim context As HttpContext = HttpContext.Current
        Dim buffer As New StringBuilder(1024)
        Dim textWriter As New StringWriter(buffer)
        Dim htmlWriter As New HtmlTextWriter(textWriter)
        context.Server.Execute(pageLocation, htmlWriter)

        Return buffer.ToString()
    End Function

    Public Shared Function Redirect(ByVal location As String) As String
        Dim script As New StringBuilder()
        script.Append("<script>")
        ' The location is JavaScript-string-encoded so quotes in it stay inside the literal. The
        ' script navigates the top-level window, not the current frame.
        script.Append("top.document.location='" & HttpUtility.JavaScriptStringEncode(location) & "';")
        script.Append("</script>")
        Return script.ToString()
    End Function

    Public Shared Function GetInnerHTML(ByVal control As Control) As String
        ' Builds a JavaScript expression text, not its value. ClientID makes it match the element
        ' id rendered in the page.
        Dim result As String = "document.getElementById('" & control.ClientID & "').innerHTML"

        Return result
    End Function

    ' 将文本转换为HTML格式
    Public Shared Function Text2Html(ByVal inStr As String) As String
        ' Reads line by line, HTML-encodes each line and adds "<br />" after it. So "a<b" + CRLF +
        ' "c" becomes "a&lt;b<br />c<br />". The last line also gets a break, and empty input
        ' returns an empty string.
        Dim sb As New StringBuilder
        Dim sr As New StringReader(inStr)
        While sr.Peek <> -1
            sb.Append(HttpUtility.HtmlEncode(sr.ReadLine) & "<br />")
        End While
        Return sb.ToString
    End Function

#End Region


End Class
''' <summary>
''' Collects key and value pairs and turns them into a URL query string. AddParam keeps the two
''' lists aligned by index.
''' </summary>
Public Class HtmlParam
    Private arr_key As New ArrayList
    Private arr_value As New ArrayList
    ''' <summary>
    ''' 增加Html的参数
    ''' </summary>
    ''' <param name="param">Key</param>
    ''' <param name="value_str">Value</param>
    ''' <remarks></remarks>
    Public Sub AddParam(ByVal param As String, ByVal value_str As String)
        arr_key.Add(param)
        arr_value.Add(value_str)
    End Sub
    ''' <summary>
    ''' 转换为Html 参数
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder()
        For index As Integer = 0 To arr_key.Count - 1
            ' Keys and values are URL-encoded, and "&" goes only between pairs. For example, a="1
            ' 2" and b="x" give "a=1+2&b=x". No pairs gives an empty string.
            sb.Append(System.Web.HttpUtility.UrlEncode(arr_key(index).ToString()) + "=" + System.Web.HttpUtility.UrlEncode(arr_value(index).ToString()))
            If index <> arr_key.Count - 1 Then
                sb.Append("&")
            End If
        Next
        Return sb.ToString()

    End Function

End Class
End Namespace
