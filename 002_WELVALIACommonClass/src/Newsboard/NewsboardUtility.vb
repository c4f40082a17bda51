' Reads notice-board records that apply to a dn and a publish target as of today, and the
' attachment rows of one notice by its guid, through stored procedures. The two GetNewsRecords
' overloads send the same parameters and differ only in how the database instance is obtained.
Imports WELVALIA.CommonClass.Db
Namespace Newsboard


    ''' <summary>
    ''' Each call starts a new command on the "WELVALIA" connection and returns the whole result as a
    ''' DataTable.
    ''' </summary>
    Public Class NewsboardUtility
#Region "公告欄-被授權到的記錄"
        ''' <summary>
        ''' 公告欄-被授權到的記錄
        ''' </summary>
        ''' <param name="dn"></param>
        ''' <param name="publishTarget"></param>
        ''' <returns></returns>
        ''' <remarks>
        '''exec [WELVALIA.CommonClass.Newsboard.NewsboardUtility_1] @__dn= ,@__dated= ,@__IsOrder= ,@__publicTarget=
        ''' </remarks>
        Public Shared Function GetNewsRecords(ByVal dn As String, ByVal publishTarget As Integer, Optional ByVal IsOrder As Boolean = False) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.Newsboard.NewsboardUtility_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__dn", dn)
            ' DateTime.Today is the server's date with a zero time part, so the query always sees
            ' the current day.
            db.ParametersAdd("@__dated", DateTime.Today)
            ' The flag is sent as the text "true" or "false", since Boolean.ToString gives "True"
            ' or "False" and that is lowered.
            db.ParametersAdd("@__IsOrder", IsOrder.ToString().ToLower())
            db.ParametersAdd("@__publicTarget", publishTarget)
            Return db.GetDataTable("")
        End Function
        Public Shared Function GetNewsRecords(ByVal dn As String, ByVal publishTarget As Integer, ByVal instanceString As String, Optional ByVal IsOrder As Boolean = False) As DataTable
            ' The first optional argument keeps its default, and instanceString goes as the second
            ' one to pick the database instance.
            Dim db As GenericDb = GenericDb.GetDbInstance(, instanceString)
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.Newsboard.NewsboardUtility_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__dn", dn)
            db.ParametersAdd("@__dated", DateTime.Today)
            db.ParametersAdd("@__IsOrder", IsOrder.ToString().ToLower())
            db.ParametersAdd("@__publicTarget", publishTarget)
            Return db.GetDataTable("")
        End Function

#End Region

#Region "公告欄-附檔"
        ''' <summary>
        ''' 取消息附檔的檔案資料
        ''' </summary>
        ''' <param name="guid"></param>
        ''' <returns></returns>
        ''' <remarks>
        '''exec [WELVALIA.CommonClass.Newsboard.NewsboardUtility_2] @__guid=
        ''' </remarks>
        Public Shared Function GetFileList(ByVal guid As String) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.Newsboard.NewsboardUtility_2]"
            db.CommandType = CommandType.StoredProcedure
            ' The guid is passed on as a string, unchanged.
            db.ParametersAdd("@__guid", guid)
            Return db.GetDataTable("")
        End Function
#End Region

    End Class
End Namespace
