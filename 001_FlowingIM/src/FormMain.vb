Imports System.Net
Imports WELVALIA.CommonClass.Utility
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' Tray-resident form that reads its settings from the [info] section of an ini file under the
''' startup path and checks the entered credentials against a portal service. It then polls that
''' service on Timer1 and shows each new message once as a balloon tip. Timer2 clears the record of
''' shown messages, and Timer3 repeats a lookup of the current Windows account's id number. Closing
''' a window that isn't minimized is turned into minimizing it to the tray.
''' </summary>
Public Class FormMain
    Dim isInitialize As Boolean = False ''由NotifyIcon執行才會執行此片Form
    Dim errorcount As Integer = 0
    ''' <summary>
    ''' Shared by every ini read and write; it holds only the result of the most recent API call.
    ''' </summary>
    Dim lReturnLen As UInteger ''GetPrivateProfileString傳回實際碼數
    Dim sSection As String = "info" ''指定部份名稱
    ''' <summary>
    ''' Buffer size handed to GetPrivateProfileString. It matches the 512-character StringBuilder in
    ''' GetIniValue, so longer ini values come back truncated.
    ''' </summary>
    Dim nSize As UInteger = Convert.ToUInt32(512) ''指定讀取長度
    ''' <summary>
    ''' All settings live in section sSection of this file; a missing file or key reads back as an
    ''' empty string.
    ''' </summary>
    Dim sinifilename As String = Application.StartupPath + "\ini\Test.ini"
    ''' <summary>
    ''' Sent to the portal inside every JSON payload and, at login, also as its own query parameter.
    ''' </summary>
    Protected Revision As String = "3688"
    ''' <summary>
    ''' Guids whose message has already been shown, each stored as both key and value. Timer2
    ''' replaces it with an empty table, so a guid seen again after that is shown again.
    ''' </summary>
    Dim HasInclude As New Hashtable
    ''' <summary>
    ''' Its ASCII bytes serve as both DES key and IV in EncryptDES and DecryptDES, so it must encode
    ''' to exactly the 8 bytes DES accepts.
    ''' </summary>
    Dim sKey As String = "KEY_HERE"

#Region "讀取寫入ini檔的Function"

    ''' <summary>
    ''' 宣告讀取寫入ini檔的Function
    ''' </summary>
    ''' <param name="lpApplicationName">指定某部份的名稱包括[]</param>
    ''' <param name="lpKeyName">指定那個變數的名字</param>
    ''' <param name="lpDefault">指定預設值，如果上面指定的變數沒有值回傳預設值。</param>
    ''' <param name="lpReturnedString">忽略</param>
    ''' <param name="nSize">忽略</param>
    ''' <param name="lpFileName">指定ini檔的路徑</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias _
                                "GetPrivateProfileStringA" _
                                (ByVal lpApplicationName As String, _
                                ByVal lpKeyName As String, _
                                ByVal lpDefault As String, _
                                ByVal lpReturnedString As StringBuilder, _
                                ByVal nSize As UInteger, _
                                ByVal lpFileName As String) _
                                As UInteger
    ''' <summary>
    ''' 宣告寫入ini檔的Function
    ''' </summary>
    ''' <param name="lpApplicationName">指定某部份的名稱包括[]</param>
    ''' <param name="lpKeyName">指定那個變數的名字</param>
    ''' <param name="lpReturnedString">指定寫入的值</param>
    ''' <param name="lpFileName">指定ini檔的路徑</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias _
            "WritePrivateProfileStringA" _
                            (ByVal lpApplicationName As String, _
                            ByVal lpKeyName As String, _
                            ByVal lpReturnedString As StringBuilder, _
                            ByVal lpFileName As String) _
                            As UInteger

    ''' <summary>
    ''' Load runs the same Initialize that Timer1 and Timer3 call on every tick.
    ''' </summary>
    Private Sub FormMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Initialize()
    End Sub

    ''' <summary>
    ''' Reloads the form from the ini: captions, field visibility and field contents. Because the
    ''' tick handlers call it too, each tick overwrites unsaved edits in the text boxes with the
    ''' saved values.
    ''' </summary>
    Private Sub Initialize()

        Me.Text = GetIniValue("formmaintext")
        NotifyIcon1.Text = GetIniValue("formmaintext")
        ShowPanel()
        lb_msg.Text = ""
        GetInfo()
        Try
            ' GetIniValue returns a string, so comparing it with 1 converts it to a number. An
            ' empty or non-numeric entry throws, and the outer Catch then ends the application.
            If GetIniValue("getPersonID") = 1 Then
                ''Start Timer
                Timer3.Start()
                Try
                    GetPersonId()
                    Me.Message = ""
                    ' Close goes through FormMain_FormClosing, which cancels it for a window that
                    ' isn't minimized, minimizes it and shows the tray hint. The form therefore
                    ' ends up hidden in the tray rather than closed.
                    Me.Close()
                Catch ex As Exception
                    ' On failure the message shows the lookup URL from GetJsonFormatUrl, and the
                    ' same close-to-tray path follows.
                    Me.Message = "(torlevo)無法取得OA主機服務 URL" + vbCrLf + GetJsonFormatUrl
                    Me.Close()
                End Try
            End If
        Catch ex As Exception
            Application.Exit()
        End Try
        isInitialize = True

    End Sub

    Private Sub ShowPanel()
        ' Only the exact value "0" hides a field pair; any other value, including a missing key,
        ' shows it. Visibility matters beyond looks: CheckTextbox validates and WriteInfo saves
        ' only visible fields, while the portal URL is always required and saved.
        If GetIniValue("isUrlVisible") = "0" Then
            lb_portalurl.Visible = False
            tb_portalurl.Visible = False
        Else
            lb_portalurl.Visible = True
            tb_portalurl.Visible = True
        End If
        If GetIniValue("isAccountVisible") = "0" Then
            lb_account.Visible = False
            tb_account.Visible = False
        Else
            lb_account.Visible = True
            tb_account.Visible = True
        End If
        If GetIniValue("isPasswordVisible") = "0" Then
            lb_password.Visible = False
            tb_password.Visible = False
        Else
            lb_password.Visible = True
            tb_password.Visible = True
        End If
        If GetIniValue("isIdleTimeVisible") = "0" Then
            lb_idletime.Visible = False
            tb_idletime.Visible = False
            lb_sec.Visible = False
        Else
            lb_idletime.Visible = True
            tb_idletime.Visible = True
            lb_sec.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' 可寫入ini檔的Property
    ''' </summary>
    ''' <param name="key"></param>
    ''' <remarks></remarks>
    Default Protected WriteOnly Property WriteIniValue(ByVal key As String)
        Set(ByVal value)
            ''指定ini檔的變數關鍵字
            Dim sKeyName As String = key
            ''設定一個StringBuilder變數，以給define用
            Dim sDefault As New StringBuilder(512)
            ''將string值放入StringBuilder變數內
            sDefault = sDefault.Append(value)
            ''執行API函式及傳入變數，函式會將StringBuilder變數內容寫入ini內
            lReturnLen = WritePrivateProfileString(sSection, sKeyName, sDefault, sinifilename)
        End Set
    End Property

    ''' <summary>
    ''' 可讀取ini檔的Property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property GetIniValue(ByVal key As String) As String
        Get
            ''指定ini檔的變數關鍵字
            Dim sKeyName As String = key
            ''設定一個StringBuilder變數，以給define用
            Dim sDefault As New StringBuilder(512)
            ''執行API函式及傳入變數，函式會將ini內容放入StringBuilder變數內
            lReturnLen = GetPrivateProfileString(sSection, sKeyName, "", sDefault, nSize, sinifilename)
            ''顯示StringBuilder變數內容，為ini檔內的變數值。
            GetIniValue = sDefault.ToString()
        End Get
    End Property

#End Region

    ''' <summary>
    ''' 取ini檔內的資料顯示於視窗中
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetInfo()

        ' All four boxes are filled whether visible or not, so hidden fields still carry their
        ' saved values into the URLs built from the text boxes.
        tb_portalurl.Text = GetIniValue("portalurl")
        tb_account.Text = GetIniValue("account")
        tb_password.Text = GetIniValue("password")
        tb_idletime.Text = GetIniValue("idletime")

    End Sub

    ''' <summary>
    ''' 寫入ini檔
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteInfo()

        ' The portal URL is saved unconditionally, the other three only when their box is visible,
        ' so a hidden field keeps its existing ini value.
        WriteIniValue("portalurl") = tb_portalurl.Text
        If tb_account.Visible Then
            WriteIniValue("account") = tb_account.Text
        End If
        If tb_password.Visible Then
            WriteIniValue("password") = tb_password.Text
        End If
        If tb_idletime.Visible Then
            WriteIniValue("idletime") = tb_idletime.Text
        End If

    End Sub

    ''' <summary>
    ''' 登入會啟用Timer開始更新訊息，也會寫入ini內的資料
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btn_login_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_login.Click

        ' Local field checks run before the network round trip in CheckAccountPassword. Settings
        ' are saved and polling started only after all three checks pass.
        lb_msg.Text = ""
        If Not CheckTextbox() Then
            Exit Sub
        End If
        If Not CheckIdletime() Then
            Exit Sub
        End If
        If Not CheckAccountPassword() Then
            Exit Sub
        End If

        WriteInfo()
        SetTimerStart()
        ' Hiding leaves the tray icon as the only visible part while Timer1 polls.
        Me.Hide()

    End Sub

    ''' <summary>
    ''' 登出會停止更新訊息
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btn_logout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_logout.Click

        ' Only Timer1 and Timer2 stop; Timer3, started by Initialize when getPersonID is 1, keeps
        ' running.
        SetTimerStop()
        lb_msg.Text = "已登出"
        Me.Message = ""

    End Sub

    ''' <summary>
    ''' Each poll first re-runs Initialize, then fetches messages with the credentials saved in the
    ''' ini. Any failure, including a non-numeric guid, is reported in Label_message together with
    ''' the URL from GetUrl.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Initialize()
        Try
            GetMsg()
            Me.Message = ""
        Catch ex As Exception
            Me.Message = "無法取得OA主機服務 URL" + vbCrLf + GetUrl
        End Try
    End Sub

    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        ' Minimizing, whether done by the user or by FormMain_FormClosing, hides the form so only
        ' the tray icon remains.
        If (Me.WindowState = FormWindowState.Minimized) Then
            ''''隱藏視窗
            Me.Hide()
        End If

    End Sub

    ''' <summary>
    ''' Reverses the hide done on minimize.
    ''' </summary>
    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick

        Me.ShowInTaskbar = True ''顯示工作列
        Me.Show() ''顯示視窗
        Me.WindowState = FormWindowState.Normal

    End Sub

    Private ReadOnly Property GetUrl() As String
        Get
            ' Builds the login JSON from the text boxes, Base64-encodes it and places it in
            ' session_id. It only feeds error text and is never requested.
            Dim str As String = "{""account"":""" & tb_account.Text & """,""password"":""" & tb_password.Text & """,""idletime"":""" & tb_idletime.Text & """,""type"":""0"""",""revision"":""" & Revision & """}"
            Dim portalurl As Object = Encrypt.Base64Encode(str)
            Dim url As String = ""
            url = String.Format("{0}/im/Portal_service_im.php?&session_id={1} ", tb_portalurl.Text, portalurl)
            Return url
        End Get
    End Property

    Private ReadOnly Property GetUserInfoJsonpFromIni() As String
        Get
            ' Credentials come from the ini, but the host comes from tb_portalurl, which
            ' Initialize has just refilled from the ini. The reply is returned raw; GetJsonString
            ' extracts the object from it.
            Dim str As String = "{""account"":""" & GetIniValue("account") & """,""password"":""" & GetIniValue("password") & """,""idletime"":""" & GetIniValue("idletime") & """,""type"":""0"",""revision"":""" & Revision & """}"
            Dim portalurl As Object = Encrypt.Base64Encode(str)
            Dim url As String = ""
            url = String.Format("{0}/im/Portal_service_im.php?session_id={1}", tb_portalurl.Text, portalurl)
            Dim oClient As WebClient = New WebClient
            Dim sJsonp As String = oClient.DownloadString(url).ToString
            Return sJsonp
        End Get
    End Property

    Private ReadOnly Property GetUserInfoJsonpFromTbox() As String
        Get
            ' Same payload as GetUserInfoJsonpFromIni, but taken from the text boxes, because at
            ' login the values are not yet saved.
            Dim str As String = "{""account"":""" & tb_account.Text & """,""password"":""" & tb_password.Text & """,""idletime"":""" & tb_idletime.Text & """,""type"":""0"",""revision"":""" & Revision & """}"
            Dim portalurl As Object = Encrypt.Base64Encode(str)
            Dim url As String = ""

            ''加上reversion後，登入時密碼確認只會比對全碼及半圖，如果密碼中間有全形文字會出錯
            url = String.Format("{0}/im/Portal_service_im.php?revision={2}&session_id={1}", tb_portalurl.Text, portalurl, Revision)

            Dim oClient As WebClient = New WebClient
            ' DownloadString throws on network or HTTP errors; the callers' Catch blocks turn that
            ' into an error message with a URL.
            Dim sJsonp As String = oClient.DownloadString(url).ToString
            Return sJsonp
        End Get
    End Property

    ''' <summary>
    ''' Cuts from the first "{" through the first "}", which strips a JSONP wrapper but stops at the
    ''' first closing brace, so only flat objects survive. Example: in cb({"a":1}), "{" is at 4 and
    ''' "}" at 10, so Mid(jsonp, 4, 7) returns {"a":1}. Input with no "{", such as the empty string
    ''' DecryptDES returns on failure, gives Mid a start of 0 and throws.
    ''' </summary>
    Protected Function GetJsonString(ByVal jsonp As String) As String
        Dim intFrom As Integer = InStr(1, jsonp, "{")
        Dim intTo As Integer = InStr(1, jsonp, "}")
        Dim jsonstring As String = Mid(jsonp, intFrom, intTo - intFrom + 1)
        Return jsonstring
    End Function

    ''' <summary>
    ''' jsonp字串取回指定Key的Value
    ''' </summary>
    ''' <param name="key">jsonp內所含的Key</param>
    ''' <param name="jsonstring">jsonp字串</param>
    ''' <returns>指定的Value</returns>
    ''' <remarks></remarks>
    Protected Function GetJsonKeyValue(ByVal key As String, ByVal jsonstring As String) As String
        ' Plain string scan rather than a JSON parser: it splits on commas, strips braces and
        ' quotes, and takes the first item containing key anywhere, so a key found inside another
        ' key or value can match first. Example: {"guid":"12","msg":"hi"} with key "msg" gives
        ' items guid:12 and msg:hi, returning "hi". Values containing commas or colons are cut
        ' short, and an absent key returns "".
        Dim outValue As String = ""
        Dim aryItems As String() = jsonstring.Split(","c)
        For i As Integer = 0 To aryItems.Length - 1
            Dim item As String = aryItems(i)
            item = item.Replace("{", "")
            item = item.Replace("}", "")
            item = item.Replace("""", "")
            If (item.IndexOf(key) >= 0) Then
                outValue = item.Split(":"c)(1)
                Exit For
            End If
        Next
        Return outValue.Trim
    End Function

    ''' <summary>
    ''' 跳訊息視窗
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetMsg()

        ' One download; guid and msg are both read from the same reply.
        Dim value As String = GetUserInfoJsonpFromIni
        Dim guid As String = GetJsonKeyValue("guid", GetJsonString(value))
        Dim msg As String = GetJsonKeyValue("msg", GetJsonString(value))
        ' guid is a string, so the comparison converts it to a number, and an empty or non-numeric
        ' guid throws to Timer1_Tick's Catch. Only positive guids not yet in HasInclude raise a
        ' balloon, so repeated polls returning the same message stay silent until Timer2 clears
        ' the table.
        If guid > 0 Then ' ''登入訊息
            If HasInclude.ContainsKey(guid) = False Then
                ShowBalloonTip = msg
                HasInclude.Add(guid, guid)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Ends the program by disposing the tray icon and the form directly instead of calling Close.
    ''' </summary>
    Private Sub mnuexit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuexit.Click

        Me.WindowState = FormWindowState.Minimized '最小化視窗
        Me.NotifyIcon1.Dispose() '移除圖示 (Mono's NotifyIcon doesn't join the components container that Dispose clears)
        Me.Dispose() '關閉視窗 (Close would be cancelled under Mono, whose WindowState reads Minimized only once the window manager has acted)

    End Sub

    ''' <summary>
    ''' 改寫Closing事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub FormMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' A close of a window that isn't minimized is cancelled and turned into a minimize, which
        ' Form1_Resize turns into a hide, plus a balloon saying the program is still running. A
        ' close of an already minimized window passes through.
        If (Me.WindowState <> FormWindowState.Minimized) Then
            e.Cancel = True ''取消關閉視窗
            Me.WindowState = FormWindowState.Minimized '' 開始最小化視窗
            Me.NotifyIcon1.Tag = String.Empty
            ShowBalloonTip = "程式並未結束，要結束請在圖示上按右鍵，選取結束功能"
        End If

    End Sub

    ''' <summary>
    ''' 跳訊息顯示
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Private WriteOnly Property ShowBalloonTip() As String
        Set(ByVal value As String)

            ' An empty text shows nothing, so an empty msg from the server still has its guid
            ' recorded in HasInclude without a balloon.
            If (value <> "") Then
                Me.NotifyIcon1.ShowBalloonTip(3000, Me.Text, value, ToolTipIcon.Info) '' 3000就是氣球狀訊息視窗停留3秒
            End If

        End Set
    End Property

    ''' <summary>
    ''' 執行登入，所以開始Timer執行
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetTimerStart()

        ' Timer1 drives polling through GetMsg; Timer2 periodically forgets which guids were
        ' shown.
        Me.Timer1.Start()
        Me.Timer2.Start()

    End Sub

    ''' <summary>
    ''' 執行登出，所以停止Timer執行
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetTimerStop()

        Me.Timer1.Stop()
        Me.Timer2.Stop()

    End Sub

    ''' <summary>
    ''' 確定是否都有輸入資料
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckTextbox() As Boolean

        ' A visible idle time must parse as an integer of at least 60: 45 is rejected with the
        ' 60-second message, while 60 passes.
        If tb_portalurl.Text = "" Then
            lb_msg.Text = "入口網URL 尚未輸入。"
            Return False
        End If

        If tb_account.Visible = True And tb_account.Text = "" Then
            lb_msg.Text = "帳號 尚未輸入。"
            Return False
        End If

        If tb_password.Visible = True And tb_password.Text = "" Then
            lb_msg.Text = "密碼 尚未輸入。"
            Return False
        End If

        If tb_idletime.Visible = True Then
            If tb_idletime.Text = "" Then
                lb_msg.Text = "訊息更新時間 尚未輸入。"
                Return False
            Else
                Dim tIdleTime As Integer = Integer.Parse(tb_idletime.Text)
                If tIdleTime < 60 Then
                    lb_msg.Text = "更新時間不可低於60秒。"
                    Return False
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' 登入更新訊息的秒數不可為0
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckIdletime() As Boolean

        If tb_idletime.Visible = True And tb_idletime.Text = "0" Then
            lb_msg.Text = "訊息更新時間 不可為0秒"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' 用ID及密碼確定登入帳號是否存在OA系統內
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckAccountPassword() As Boolean

        ' Decides by the guid in the reply: "-1" means a rejected login, and a positive guid means
        ' accepted, with its msg shown once. Any other numeric value, such as "0", falls through
        ' to the final Return True. A download failure or a non-numeric guid lands in the Catch
        ' and refuses the login.
        Try

            Dim strValue As String = GetUserInfoJsonpFromTbox
            Dim strGuid As String = GetJsonKeyValue("guid", GetJsonString(strValue))
            Dim strMsg As String = GetJsonKeyValue("msg", GetJsonString(strValue))
            If strGuid = -1 Then
                lb_msg.Text = "帳號或密碼錯誤"
                Return False
            ElseIf strGuid > 0 Then
                If HasInclude.ContainsKey(strGuid) = False Then
                    ShowBalloonTip = strMsg
                    HasInclude.Add(strGuid, strGuid)
                End If
                Return True
            End If

        Catch ex As Exception
            Me.Message = "無法取得OA主機服務 URL" + vbCrLf + GetUrl
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' 每小時清除已寫入的秀訊息，所以隔一小時會再跳一次相同訊息
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick

        ' Replacing the table forgets every shown guid at once; the next poll re-shows whatever
        ' message the server still returns.
        HasInclude = New Hashtable

    End Sub

    ''' <summary>
    ''' 顯示訊息
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Message() As String
        Get
            ' Backed by Label_message; the empty string is used throughout to clear a previous
            ' error.
            Return Label_message.Text
        End Get
        Set(ByVal value As String)
            Label_message.Text = value
        End Set
    End Property

    Public Function GetWindowsAccount() As String
        Dim CorrectName As String
        Dim Name As String
        Dim Names As Array

        Name = System.Security.Principal.WindowsIdentity.GetCurrent.Name
        Names = Name.Split("\"c)
        CorrectName = Names(1)

        Return CorrectName
    End Function

    Private ReadOnly Property GetJsonFormatUrl() As String
        Get
            Dim urlStr As String
            ' Unlike the message URLs, this one takes the host from the ini rather than from
            ' tb_portalurl, and the path has no /im segment. The payload is DES-encrypted to hex,
            ' not Base64-encoded.
            urlStr = GetIniValue("portalurl") & "/Portal_service_user.php?session_id="
            Dim strJson As String = "{""account"":""" & GetWindowsAccount() + """}"
            strJson = EncryptDES(strJson, sKey)
            urlStr = urlStr + strJson
            Return urlStr
        End Get
    End Property

    Private ReadOnly Property GetPersonIdJsonp() As String
        Get
            Dim oClient As WebClient = New WebClient
            ' The reply is expected in the same hex DES format. DecryptDES returns "" on any
            ' failure, which then makes GetJsonString throw.
            Dim sJsonp As String = oClient.DownloadString(GetJsonFormatUrl).ToString
            sJsonp = DecryptDES(sJsonp, sKey)
            Return sJsonp
        End Get
    End Property

    Private Sub GetPersonId()
        ' Each GetPersonIdJsonp read performs a fresh download and decryption, so this makes three
        ' requests, and the three fields may come from different replies.
        Dim errorCode As String = GetJsonKeyValue("errorCode", GetJsonString(GetPersonIdJsonp))
        Dim errMsg As String = GetJsonKeyValue("errMsg", GetJsonString(GetPersonIdJsonp))
        Dim personid As String = GetJsonKeyValue("idnumber", GetJsonString(GetPersonIdJsonp))

        ' errorCode is converted to a number for the comparison; only 0 saves the id number, and
        ' any other code shows errMsg in lb_msg.
        If errorCode = 0 Then
            SaveFile("C:\BRIVATOR", personid)
        Else
            lb_msg.Text = errMsg
        End If

    End Sub

    Private Sub SaveFile(ByVal strpathname As String, ByVal personid As String)
        Try
            ' Overwrites the file using the system ANSI code page. Errors are written to the trace
            ' output and shown in Label_message instead of being thrown.
            Dim sw As New StreamWriter(strpathname, False, Encoding.Default)
            sw.Write(personid)
            sw.Close()
        Catch ex As Exception
            Dim strTemp As String = "ERROR FROM [SaveFile]" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
            Trace.WriteLine(strTemp)
            Me.Message = strTemp
        End Try
    End Sub

    ''' <summary>
    ''' Encrypts the ANSI bytes of the text with DES, whose provider defaults are CBC mode with
    ''' PKCS7 padding, and returns uppercase hex, two characters per byte. Example: a 20-byte input
    ''' pads to 24 bytes and yields 48 hex characters.
    ''' </summary>
    Public Shared Function EncryptDES(ByVal pToEncrypt As String, ByVal sKey As String) As String

        Dim des As New DESCryptoServiceProvider() ''DES加密服務提供者
        ''把字串放入byte陣列
        Dim inputByteArray() As Byte = Encoding.Default.GetBytes(pToEncrypt)
        ''建立加密Key
        des.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
        ''建立偏移量
        des.IV = ASCIIEncoding.ASCII.GetBytes(sKey)
        ''寫入Buffer
        Dim ms As New MemoryStream()
        ''建立加密資料流
        Dim encStream As New CryptoStream(ms, des.CreateEncryptor(), CryptoStreamMode.Write)
        ''用加密資料流，寫入加密資料
        encStream.Write(inputByteArray, 0, inputByteArray.Length)
        ' Writes the padded last block; without it the final block would be missing from ms.
        encStream.FlushFinalBlock()
        ''輸出加密後資料
        Dim ret As New StringBuilder()
        For Each b As Byte In ms.ToArray()
            ret.AppendFormat("{0:X2}", b)
        Next
        Return ret.ToString()

    End Function

    ''' <summary>
    ''' Reverses EncryptDES: it parses the hex two characters at a time into bytes, then decrypts
    ''' with the same key-and-IV bytes. Any failure, such as bad hex, a key of the wrong length or
    ''' bad padding, returns "" instead of throwing.
    ''' </summary>
    Public Shared Function DecryptDES(ByVal pToDecrypt As String, ByVal sKey As String) As String

        Try
            Dim des As New DESCryptoServiceProvider() ''DES加密服務提供者
            ' The / operator yields a Double that is converted to Integer. For 48 hex characters,
            ' 48 / 2 - 1 = 23, so the array has indexes 0 to 23, which is 24 bytes.
            Dim len As Integer = pToDecrypt.Length / 2 - 1
            Dim inputByteArray(len) As Byte ''初始化陣列長度
            Dim x, i As Integer
            For x = 0 To len
                i = System.Convert.ToInt32(pToDecrypt.Substring(x * 2, 2), 16)
                inputByteArray(x) = CType(i, Byte)
            Next
            ''建立Key及偏移量
            des.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
            des.IV = ASCIIEncoding.ASCII.GetBytes(sKey)
            ''寫入Buffer
            Dim ms As New MemoryStream()
            ''建立編碼資料流
            Dim decStream As CryptoStream = New CryptoStream(ms, des.CreateDecryptor(), CryptoStreamMode.Write)

            ''用編碼資料流，寫入編碼資料
            decStream.Write(inputByteArray, 0, inputByteArray.Length)
            ' Padding is checked and removed here, so undecryptable input usually fails at this
            ' step and reaches the Catch.
            decStream.FlushFinalBlock()
            ''輸出編碼後資料
            Return System.Text.Encoding.Default.GetString(ms.ToArray())

        Catch e As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Repeats the id lookup on each tick after re-running Initialize. When getPersonID is 1,
    ''' Initialize itself also runs a lookup, so each tick performs it twice.
    ''' </summary>
    Private Sub Timer3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer3.Tick

        Initialize()
        Try
            GetPersonId()
            Me.Message = ""
        Catch ex As Exception
            Me.Message = "(torlevo)無法取得OA主機服務 URL" + vbCrLf + GetJsonFormatUrl
        End Try

    End Sub

    ''' <summary>
    ''' 擋下大於9的字元輸入
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub tb_idletime_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tb_idletime.KeyPress
        ' Characters ordered after '9', such as letters, are swallowed, while digits and control
        ' keys like Backspace pass through.
        If e.KeyChar > "9" And e.KeyChar >= "0" Then
            e.Handled = True
        End If
    End Sub
End Class
