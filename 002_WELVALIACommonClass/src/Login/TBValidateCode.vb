' Renders an image whose source is a code-generating page and checks a typed code against the
' value held in Session under "_ValidateCode". Render fills in defaults (border, alternate text,
' tooltip, cursor) just before output and adds a double-click script that reloads the image.
' ValidateCode reads the stored value, removes it, then compares it without regard to case, so
' every stored code can be checked once only. The shared helpers turn Nothing or DBNull into a
' default string and compare strings while treating Nothing as its own value.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Login
    ''' <summary>
    ''' 圖形驗證碼控制項
    ''' </summary>
    ''' <remarks></remarks>
    <System.Web.UI.ToolboxData("<{0}:TBValidateCode runat=server></{0}:TBValidateCode>"), _
      Description("圖形驗證碼控制項")> _
    Public Class TBValidateCode
        Inherits System.Web.UI.WebControls.Image

#Region "private member"
        ''' <summary>儲存驗證碼的 Session Key</summary>
        Private Const SessionKey As String = "_ValidateCode"
        ''' <summary>
        ''' Backing field for ValidateCodeUrl; an empty value makes Render use
        ''' "~/Login/ValidateCode.aspx".
        ''' </summary>
        Private FValidateCodeUrl As String = String.Empty
#End Region

#Region "property"
        ''' <summary>
        ''' 圖形驗證碼產生頁面網址
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <DefaultValue("")> _
        <Description("圖形驗證碼產生頁面網址")> _
        Public Property ValidateCodeUrl() As String
            Get
                Return FValidateCodeUrl
            End Get
            Set(ByVal value As String)
                FValidateCodeUrl = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' 驗證編號
        ''' </summary>
        ''' <param name="Code">驗證碼</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ValidateCode(ByVal Code As String) As Boolean
            ' 判斷 Session 是否存在
            If Me.Page.Session(SessionKey) Is Nothing Then
                ' With no stored code the result is False, even if Code is empty too.
                Return False
            End If
            ' CCStr turns a DBNull stored value into an empty string before it is compared.
            Dim storedCode As String = CCStr(Me.Page.Session(SessionKey))
            ' The stored code is used for one check only and then removed from Session.
            Me.Page.Session.Remove(SessionKey)
            ' The match ignores case, so a stored "AbC7" accepts "abc7"; a Nothing Code never
            ' matches a stored string.
            If SameText(storedCode, Code) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' 產生 Html
        ''' </summary>
        ''' <param name="writer"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            Dim validateCodeUrl As String = Me.ValidateCodeUrl
            If String.IsNullOrEmpty(validateCodeUrl) Then
                ' 未設定網址時使用預設的驗證碼產生頁面
                validateCodeUrl = "~/Login/ValidateCode.aspx"
            End If
            ' Only an unset width is replaced, so a width given in markup is kept.
            If Me.BorderWidth = Unit.Empty Then
                ' 設定邊框寬細為1, 使用戶可明顯看到按鈕邊界
                Me.BorderWidth = Unit.Pixel(1)
            End If
            If Me.AlternateText = String.Empty Then
                ' 設定提示
                Me.AlternateText = "圖形驗證碼"
            End If
            ' 設定鼠標可重新產生驗證碼
            Me.ToolTip = "滑鼠點二下可重新產生驗證碼"
            ' 設定圖片的 Url
            Me.ImageUrl = validateCodeUrl
            ' The script runs only outside the designer; ResolveClientUrl turns the "~/" path into
            ' one the browser can request. The random flag value makes each double-click request a
            ' different URL, so a new image is fetched.
            If Not Me.DesignMode Then
                ' 設定 dblclick 事件, 達到雙擊後重新產生驗證碼
                Dim strEvent As String = String.Format("this.src='{0}?flag='+Math.random();", Me.Page.ResolveClientUrl(validateCodeUrl))
                Me.Attributes("ondblclick") = strEvent
            End If
            ' 設定鼠標指向時顯示的符號
            MyBase.Style.Item(HtmlTextWriterStyle.Cursor) = "pointer"

            ' 以上都該到 Render 事件内進行
            ' ApplyStyle 很奇怪, 在 OnLoad 或是 OnPreRender 中無法設定
            MyBase.Render(writer)
        End Sub

        ''' <summary>
        ''' Returns True for Nothing and for DBNull.Value, and False for anything else.
        ''' </summary>
        Public Shared Function IsNothingOrDBNull(ByVal Value As Object) As Boolean
            If (Not IsNothing(Value)) AndAlso (Not IsDBNull(Value)) Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Non-null values go through CStr; null or DBNull values give DefaultValue.
        ''' </summary>
        Public Shared Function CCStr(ByVal Value As Object, ByVal DefaultValue As String) As String
            If IsNothingOrDBNull(Value) Then
                Return DefaultValue
            Else
                Return CStr(Value)
            End If
        End Function

        Public Shared Function CCStr(ByVal Value As Object) As String
            Return CCStr(Value, String.Empty)
        End Function

        ''' <summary>
        ''' Two Nothing values count as equal, but Nothing and an empty string do not.
        ''' </summary>
        Public Shared Function SameText(ByVal S1 As String, ByVal S2 As String) As Boolean
            If S1 Is Nothing Then
                Return (S2 Is Nothing)
            Else
                Return S1.Equals(S2, StringComparison.CurrentCultureIgnoreCase)
            End If
        End Function
    End Class
End Namespace
