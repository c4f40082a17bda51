' Builds the left-hand module menu for one user. GetModuleList asks AuthorizeBase for the module
' ids the uid is authorized for and packs them as XML. It hands that XML to a stored procedure,
' which returns the displayable module rows. RenderJavascript turns those rows into a cmDraw
' script. Each entry opens subap_frame.aspx with the module's ap_idx in the 'subap_frame' frame.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Login

Namespace GrantItem

    ''' <summary>
    ''' 取模組群組
    ''' </summary>
    ''' <remarks>只有顯示用，不做新增、修改、更新</remarks>
    Public Class ModuleGroup
        ''' <summary>
        ''' Fixed at construction and used only to fetch authorized module ids.
        ''' </summary>
        Private m_Uid As Integer

        Public Shared Function GetInstance(ByVal uid As Integer) As ModuleGroup
            Return New ModuleGroup(uid)
        End Function

        Public Sub New(ByVal uid As Integer)
            Me.m_Uid = uid
        End Sub

        ''' <summary>
        ''' 依uid、目前的模組和已有授權的模組取出可顯示的模組
        ''' </summary>
        Public Function GetModuleList() As DataTable
            Dim xmlp As New XmlParameter("root")
            Dim ids() As Integer = WELVALIA.CommonClass.Login.AuthorizeBase.GetInstance.GetAuthorizeModuleId(Me.m_Uid)
            ' Each id becomes one element with an "id" attribute. With no authorized ids, the XML
            ' carries no elements.
            For i As Integer = 0 To ids.Length - 1
                xmlp.AddParam()
                xmlp.AddParamValue("id", CStr(ids(i)), XmlParameterElementMode.Attribute)
            Next
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.GrantItem.ModuleGroup_1]"
            db.CommandType = CommandType.StoredProcedure

            ' Sent as ntext, so a long id list is not held to a fixed string parameter length.
            db.ParametersAddNtext("@__xml", xmlp.InnerXml)
            Return db.GetDataTable("")
        End Function

        ''' <summary>
        ''' 畫左邊選單用
        ''' </summary>
        Public Function RenderJavascript() As String
            Dim subAp As DataTable
            ' Queries the database on every call, since GetModuleList is not cached.
            subAp = Me.GetModuleList()
            Dim strbuff As New Text.StringBuilder

            strbuff.Append("<script>")
            strbuff.Append("var myMenu = [")

            For i As Integer = 0 To subAp.Rows.Count - 1
                ' Icon and name go through JsEncode so quotes and backslashes stay inside the
                ' single-quoted literals. ap_idx is appended to the URL as is.
                strbuff.Append("['" & JsEncode(subAp.Rows(i)("ap_iconout")) & "', '" & JsEncode(subAp.Rows(i)("ap_name")) & "', 'subap_frame.aspx?apid=" & subAp.Rows(i)("ap_idx") & "', 'subap_frame', '" & JsEncode(subAp.Rows(i)("ap_name")) & "']")

                If i <> (subAp.Rows.Count - 1) Then
                    strbuff.Append(",_cmSplit,")
                End If
            Next

            strbuff.Append("];")

            ' Uses the cmThemeOffice2003 theme, unlike LinkGroup, which draws with cmThemeOffice.
            strbuff.Append("cmDraw ('myMenuID', myMenu, 'hbr', cmThemeOffice2003);")
            strbuff.Append("</script>")

            Return strbuff.ToString
        End Function

        Private Shared Function JsEncode(ByVal value As Object) As String
            ' Convert.ToString turns both DBNull and Nothing into "", so empty columns render as
            ' empty strings.
            Return System.Web.HttpUtility.JavaScriptStringEncode(Convert.ToString(value))
        End Function
    End Class

End Namespace
