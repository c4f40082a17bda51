' Streams vacation records as a UTF-8 XML download. Initialize sets the HTTP response headers when
' a web request is present. GetExport writes the XML declaration and the opening NewDataSet tag,
' then hands off to Vacationdata. Vacationdata queries the stored procedure, writes one CPAPO15M
' element per row and closes the root element, after which GetExport calls EndWrite.
Imports System.Web
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Utility.StringUtility
Imports WELVALIA.CommonClass.hum_classset

Namespace P2k2Export

    ''' <summary>
    ''' 休假資料轉檔 Xml Utf-8
    ''' </summary>
    ''' <remarks></remarks>
    Public Class VacationExportXml

        Inherits VacationExport

        ''' <summary>
        ''' Does nothing outside a web request. The UTF-8 encoding set here agrees with the encoding
        ''' named in the declaration that GetExport writes.
        ''' </summary>
        Protected Overrides Sub Initialize()

            If Not HttpContext.Current Is Nothing Then
                HttpContext.Current.Response.ContentType = "text/xml"
                ' Marks the response as a download named after FileName with an .xml extension.
                HttpContext.Current.Response.AppendHeader( _
                    "Content-Disposition", "attachment;filename=" & FileName & ".xml")
                HttpContext.Current.Response.ContentEncoding = Text.Encoding.GetEncoding("UTF-8")
            End If
        End Sub

        Public Overrides Sub GetExport(ByVal id As Boolean)

            '宣告singleton
            Dim hrcs As HumClasssetSingleton
            hrcs = hum_classset.HumClasssetSingleton.GetSingleton()

            '宣告資料庫連線
            Dim comm As GenericDB

            comm = GenericDB.GetDbInstance

            ' The declaration and opening tag must come before Vacationdata, because Vacationdata
            ' writes the records and the closing </NewDataSet> tag.
            Write("<?xml version=""1.0"" encoding=""UTF-8"" ?>" + vbCrLf)
            Write("<NewDataSet>" + vbCrLf)

            Vacationdata()



            EndWrite()


        End Sub

        ''' <summary>
        ''' Sends the inherited filters and Mode to the XML stored procedure. An empty result still
        ''' gives a well-formed document holding only the root element.
        ''' </summary>
        Sub Vacationdata()

            '取得資料庫連線
            Dim comm As GenericDB = GenericDB.GetDbInstance

            '取得日誌資料
            comm.NewCommand("humanly")
            comm.CommandType = CommandType.StoredProcedure
            comm.CommandText = "[WELVALIA.humanly.data_transfer.P2k2Export.VacationExportXml_1]"
            comm.ParametersAdd("@__sdate", Sdate)
            comm.ParametersAdd("@__edate", Edate)
            comm.ParametersAdd("@__typeid_str", TypeStr)
            comm.ParametersAdd("@__postid_str", PostCodeStr)
            comm.ParametersAdd("@__keyword", Keyword)
            comm.ParametersAdd("@__workid", WorkId)
            comm.ParametersAdd("@__dn_str", DnStr)

            ' !!!!!!!!!!!!當心處理模式為"Welvalia.hr"時
            comm.ParametersAdd("@__target", Mode)

            Dim logData As DataTable = comm.GetDataTable("")

            ' Fixed empty elements are written for every record, so each record carries the same
            ' set of tags.
            For Each logData_Row As DataRow In logData.Rows

                Write("<CPAPO15M>" + vbCrLf)
                Write("<POORG>" & Param.Current.Application("DataTransfer.NTCardOfficialCode") & "</POORG>" + vbCrLf)
                Write("<POIDNO>" & XmlText(logData_Row("id")) & "</POIDNO>" + vbCrLf)
                Write("<PONAME>" & XmlText(logData_Row("name")) & "</PONAME>" + vbCrLf)
                Write("<POCARD>" & XmlText(logData_Row("workid")) & "</POCARD>" + vbCrLf)
                Write("<POVTYPE>" & XmlText(logData_Row("humva_code")) & "</POVTYPE>" + vbCrLf)
                ' The start date and the end date both come from mghumnd_date, so each record
                ' covers a single day.
                Write("<POVDATEB>" & XmlText(logData_Row("mghumnd_date")) & "</POVDATEB>" + vbCrLf)
                Write("<POVDATEE>" & XmlText(logData_Row("mghumnd_date")) & "</POVDATEE>" + vbCrLf)
                Write("<POVTIMEB>" & XmlText(logData_Row("s_humnd_st")) & "</POVTIMEB>" + vbCrLf)
                Write("<POVTIMEE>" & XmlText(logData_Row("s_humnd_et")) & "</POVTIMEE>" + vbCrLf)

                ' humnd_total is in minutes. The part before the dot is whole 8-hour days, and the
                ' part after it is the leftover whole hours, not a decimal fraction. Example: 570
                ' minutes is 9.5 hours, Fix(9.5 / 8) = 1 and Fix(9.5 Mod 8) = 1, giving "1.1".
                Write("<POVDAYS>" & Convert.ToString(Fix(logData_Row("humnd_total") / 60 / 8) & "." & Fix(logData_Row("humnd_total") / 60 Mod 8)) & "</POVDAYS>" + vbCrLf)
                Write("<POHOLIDAY>" & 0 & "</POHOLIDAY>" + vbCrLf)
                Write("<POTDATE></POTDATE>" + vbCrLf)
                Write("<POREMARK></POREMARK>" + vbCrLf)
                Write("<POUCARD></POUCARD>" + vbCrLf)
                Write("<PORDAYC></PORDAYC>" + vbCrLf)
                Write("<POVKIND></POVKIND>" + vbCrLf)
                Write("<POVDNAME></POVDNAME>" + vbCrLf)
                Write("<POAREA></POAREA>" + vbCrLf)
                Write("<POPLACE></POPLACE>" + vbCrLf)
                Write("</CPAPO15M>" + vbCrLf)

            Next

            Write("</NewDataSet>")

        End Sub

        ''' <summary>
        ''' Concatenating with String.Empty turns the value into a string. SecurityElement.Escape
        ''' then replaces &lt;, &gt;, &amp;, quote and apostrophe with XML entities.
        ''' </summary>
        Private Function XmlText(ByVal value As Object) As String
            Return System.Security.SecurityElement.Escape(String.Empty & value)
        End Function

    End Class

End Namespace
