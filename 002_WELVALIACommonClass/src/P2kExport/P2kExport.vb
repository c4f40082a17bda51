' Builds fixed-layout text exports of attendance data and sends them as a downloadable plain-text
' file in the current HTTP response. A caller gets a subclass from P2kExportBase.GetInstance, sets
' the six filter properties, and calls GetExport. Each subclass passes those properties to its own
' stored procedure on the "humanly" connection, writes quoted comma-separated lines per returned
' row through Write and Quoted, and finishes with EndWrite. The base constructor sets the response
' headers, so the file name comes from the FileName override before any row is written.
' CardnumSingleton reads an application-level integer whose low four bits set four punch flags.
Imports System.Web
Imports System.Text
Imports System.Data
Imports WELVALIA.CommonClass.CardLog
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.humanly

Namespace P2kExport
    ''' <summary>
    ''' Writes one line per row from OvertimeExport_1 with twelve fields. These are padded
    ''' identifiers, the date and time split out of the overtime in and out values, the minutes
    ''' converted to hours, and three blank fields that keep the layout fixed.
    ''' </summary>
    Public Class OvertimeExport
        Inherits P2kExportBase


        Public Overrides Sub GetExport()

            ' All exports send the same six filter properties as procedure parameters, so the
            ' caller must set them before calling GetExport.
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.P2kExport.OvertimeExport_1]"
            db.ParametersAdd("@__sdate", Me.Sdate)
            db.ParametersAdd("@__edate", Me.Edate)
            db.ParametersAdd("@__keyword", Me.Keyword)
            db.ParametersAdd("@__dnStr", Me.DnStr)
            db.ParametersAdd("@__mode", Me.Mode)
            db.ParametersAdd("@__typeid_str", Me.TypeStr)
            Dim outDb As DataTable = db.GetDataTable("")

            For Each dr As DataRow In outDb.Rows
                ' Widths are byte counts enforced by Quoted. For example, an id of "123" with
                ' width 10 becomes seven spaces followed by 123, inside double quotes.
                Me.Write(Quoted(dr("id"), 10) + ",")
                Me.Write(Quoted(dr("name"), 12) + ",")
                Me.Write(Quoted(dr("workid"), 10) + ",")
                Me.Write(Quoted(dr("humnt_vaid"), 1) + ",")
                ' DatetypeP2k.Change parses each overtime string once per field. DateStr fills the
                ' 7-byte date fields and TimeStr fills the 4-byte time fields below.
                Me.Write(Quoted(DatetypeP2k.Change(CType(dr("humor_addin"), String)).DateStr, 7) + ",")
                Me.Write(Quoted(DatetypeP2k.Change(CType(dr("humor_addout"), String)).DateStr, 7) + ",")
                Me.Write(Quoted(DatetypeP2k.Change(CType(dr("humor_addin"), String)).TimeStr, 4) + ",")
                Me.Write(Quoted(DatetypeP2k.Change(CType(dr("humor_addout"), String)).TimeStr, 4) + ",")
                ' humor_addat is divided by 60 through late binding to give hours. A value of 120
                ' gives 2, which is written as " 2".
                Me.Write(Quoted(dr("humor_addat") / 60, 2) + ",")
                ' Two padded blanks and a final unpadded empty field keep the column count fixed.
                ' The last field ends the line with CRLF.
                Me.Write(Quoted("", 2) + ",")
                Me.Write(Quoted("", 7) + ",")
                Me.Write(Quoted("") + vbCrLf)
            Next

            Me.EndWrite()

        End Sub
    End Class

    ''' <summary>
    ''' Writes one line per leave record from VacationExport_1. The single leave date is used as
    ''' both the start date and the end date.
    ''' </summary>
    Public Class VacationExport
        Inherits P2kExportBase

        Public Overrides Sub GetExport()

            ' The shared class-set lookup is fetched once per export and indexed per row below.
            Dim _hum_classset As HumClasssetSingleton = HumClasssetSingleton.GetSingleton
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.P2kExport.VacationExport_1]"
            db.ParametersAdd("@__sdate", Me.Sdate)
            db.ParametersAdd("@__edate", Me.Edate)
            db.ParametersAdd("@__keyword", Me.Keyword)
            db.ParametersAdd("@__dnStr", Me.DnStr)
            db.ParametersAdd("@__mode", Me.Mode)
            db.ParametersAdd("@__typeid_str", Me.TypeStr)
            Dim outDb As DataTable = db.GetDataTable("")
            Dim vcDate As String
            For Each dr As DataRow In outDb.Rows
                Me.Write(Quoted(dr("id"), 10) + ",")
                Me.Write(Quoted(dr("name"), 12) + ",")
                Me.Write(Quoted(dr("workid"), 10) + ",")
                Me.Write(Quoted(dr("humva_code"), 2) + ",")
                Me.Write(Quoted(dr("humva_name"), 8) + ",")
                ' humnd_date is cast to Date and formatted as yyyy-MM-dd before
                ' DatetypeP2k.Change, so this column must hold a real date, unlike the string
                ' columns parsed elsewhere.
                vcDate = DatetypeP2k.Change(CType(dr("humnd_date"), Date).ToString("yyyy-MM-dd")).DateStr
                Me.Write(Quoted(vcDate, 7) + ",")
                Me.Write(Quoted(vcDate, 7) + ",")
                Me.Write(Quoted(DatetypeP2k.P2kTimeStr(dr("humnd_st")), 4) + ",")
                Me.Write(Quoted(DatetypeP2k.P2kTimeStr(dr("humnd_et")), 4) + ",")
                ' P2kTotalStr converts the total using DayMins of the class set that
                ' HumanlyUtility.GetClasssetid picks for this employee and date. The same total
                ' can therefore export differently under different class sets.
                Me.Write(Quoted(DatetypeP2k.P2kTotalStr(dr("humnd_total"), _hum_classset(HumanlyUtility.GetClasssetid(dr("humnd_uid"), dr("humnd_date"))).DayMins), 7) + ",")
                ' Any positive humnd_allow becomes flag "1"; zero or a negative value becomes "0".
                If dr("humnd_allow") > 0 Then
                    Me.Write(Quoted("1", 1) + ",")
                Else
                    Me.Write(Quoted("0", 1) + ",")
                End If
                Me.Write(Quoted(dr("humnd_workplace"), 20) + ",")
                ' Chr(13) + Chr(10) is the same CRLF that vbCrLf writes in the other exports.
                Me.Write(Quoted("") + Chr(13) + Chr(10))

            Next

            Me.EndWrite()

        End Sub

    End Class

    ''' <summary>
    ''' Writes one line per row from VacationMonthlyStat_1: id, year, month, leave code, then
    ''' DayTotal split into whole days and a scaled remainder.
    ''' </summary>
    Public Class VacationMonthlyStat
        Inherits P2kExportBase


        Public Overrides Sub GetExport()

            Dim _hum_classset As HumClasssetSingleton = HumClasssetSingleton.GetSingleton
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.P2kExport.VacationMonthlyStat_1]"
            db.ParametersAdd("@__sdate", Me.Sdate)
            db.ParametersAdd("@__edate", Me.Edate)
            db.ParametersAdd("@__keyword", Me.Keyword)
            db.ParametersAdd("@__dnStr", Me.DnStr)
            db.ParametersAdd("@__mode", Me.Mode)
            db.ParametersAdd("@__typeid_str", Me.TypeStr)
            Dim outDb As DataTable = db.GetDataTable("")

            For Each dr As DataRow In outDb.Rows
                Me.Write(Quoted(dr("id"), 10) + Utility.Symbol.Comma)
                ' QueryYear passes through GetMinGuoYear and then String2ZeroString with 3 before
                ' being padded to 3 bytes.
                Me.Write(Quoted(Utility.StringUtility.String2ZeroString(Utility.DateChange.GetMinGuoYear(dr("QueryYear")), 3), 3) + Utility.Symbol.Comma)

                Me.Write(Quoted(Utility.StringUtility.String2ZeroString(dr("QueryMonth"), 2)) + Utility.Symbol.Comma)
                Me.Write(Quoted(dr("humva_code"), 2) + Utility.Symbol.Comma)
                ' Whole days are Math.Floor of DayTotal, so 2.5 gives 2, which is written as " 2".
                Me.Write(Quoted(Math.Floor(dr("DayTotal")), 2) + Utility.Symbol.Comma)
                ' The leftover fraction is multiplied by 8 and rounded with Math.Round's default
                ' round-half-to-even rule. With 2.5, the leftover is 0.5, which gives 4. A
                ' leftover of 0.0625 gives 0.5, which rounds to 0.
                Me.Write(Quoted(Math.Round((dr("DayTotal") - Math.Floor(dr("DayTotal"))) * 8), 1) + vbCrLf)

            Next

            Me.EndWrite()

        End Sub

    End Class

    ''' <summary>
    ''' Writes the punch-record file in two passes. The first pass covers regular punches from
    ''' WkrecordExport_1 and the second covers overtime in and out from WkrecordExport_2, so all
    ''' regular lines come before any overtime line.
    ''' </summary>
    Public Class WkrecordExport
        Inherits P2kExportBase

        ''' <summary>
        ''' These field initializers run when the export object is constructed, so the card setting
        ''' is read then rather than when GetExport runs.
        ''' </summary>
        Private m_cardnum As Cardnum = New Cardnum(Param.Current.Application("cardnum"))
        Private m_dutycode As Dutycode = New Dutycode
        Public Overrides Sub GetExport()

            Dim db As GenericDb = GenericDb.GetDbInstance

            '上班卡
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.P2kExport.WkrecordExport_1]"
            db.ParametersAdd("@__sdate", Me.Sdate)
            db.ParametersAdd("@__edate", Me.Edate)
            db.ParametersAdd("@__keyword", Me.Keyword)
            db.ParametersAdd("@__dnStr", Me.DnStr)
            db.ParametersAdd("@__mode", Me.Mode)
            db.ParametersAdd("@__typeid_str", Me.TypeStr)
            Dim outDb As DataTable = db.GetDataTable("")

            ' Each regular row yields up to four lines, in the fixed order humwr_amst, humwr_amet,
            ' humwr_pmst, humwr_pmet. A punch is skipped when its card flag is off or its column
            ' is empty.
            For Each row As DataRow In outDb.Rows
                Me.ExportAmst(row)
                Me.ExportAmet(row)
                Me.ExportPmst(row)
                Me.ExportPmet(row)
            Next

            '特殊加班卡
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.P2kExport.WkrecordExport_2]"
            db.ParametersAdd("@__sdate", Me.Sdate)
            db.ParametersAdd("@__edate", Me.Edate)
            db.ParametersAdd("@__keyword", Me.Keyword)
            db.ParametersAdd("@__dnStr", Me.DnStr)
            db.ParametersAdd("@__mode", Me.Mode)
            db.ParametersAdd("@__typeid_str", Me.TypeStr)

            outDb = db.GetDataTable("")

            ' Each overtime row yields an in line and then an out line, and each is written only
            ' when its value is present.
            For Each row As DataRow In outDb.Rows
                Me.ExportAddin(row)
                Me.ExportAddout(row)
            Next

            Me.EndWrite()

        End Sub

        ''' <summary>
        ''' Writes a six-field line: record type "01", work id, date, time, the dutycode entry at
        ''' index 1, and an empty trailer. The other punch writers share this layout and differ only
        ''' in the column, the flag checked and the dutycode index: 2, 4 and 8 for the other
        ''' punches, 5 and 6 for overtime.
        ''' </summary>
        Private Sub ExportAmst(ByVal row As DataRow)
            If Not Me.m_cardnum.NeedAmst Then
                Return
            End If

            ' An empty punch produces no line at all, so the file holds no placeholder for a
            ' missing punch.
            If row("humwr_amst") = "" Then
                Return
            End If

            ' Quoted is called without a length here, so these fields are quoted but neither
            ' padded nor truncated.
            Me.Write(Quoted("01") + ",")
            Me.Write(Quoted(row("workid")) + ",")
            If row("humwr_amst") = "" Then
                Me.Write(Quoted("") + ",")
                Me.Write(Quoted("") + ",")
            Else
                Me.Write(Quoted(DatetypeP2k.Change(CType(row("humwr_amst"), String)).DateStr) + ",")
                Me.Write(Quoted(DatetypeP2k.Change(CType(row("humwr_amst"), String)).TimeStr) + ",")
            End If
            Me.Write(Quoted(Me.m_dutycode(1)) + ",")
            Me.Write(Quoted("") + vbCrLf)

        End Sub

        Private Sub ExportAmet(ByVal row As DataRow)

            If Not Me.m_cardnum.NeedAmet Then
                Return
            End If

            If row("humwr_amet") = "" Then
                Return
            End If

            Me.Write(Quoted("01") + ",")
            Me.Write(Quoted(row("workid")) + ",")
            If row("humwr_amet") = "" Then
                Me.Write(Quoted("") + ",")
                Me.Write(Quoted("") + ",")
            Else
                Me.Write(Quoted(DatetypeP2k.Change(CType(row("humwr_amet"), String)).DateStr) + ",")
                Me.Write(Quoted(DatetypeP2k.Change(CType(row("humwr_amet"), String)).TimeStr) + ",")
            End If
            Me.Write(Quoted(Me.m_dutycode(2)) + ",")
            Me.Write(Quoted("") + vbCrLf)

        End Sub

        Private Sub ExportPmst(ByVal row As DataRow)
            If Not Me.m_cardnum.NeedPmst Then
                Return
            End If

            If row("humwr_pmst") = "" Then
                Return
            End If

            Me.Write(Quoted("01") + ",")
            Me.Write(Quoted(row("workid")) + ",")
            If row("humwr_pmst") = "" Then
                Me.Write(Quoted("") + ",")
                Me.Write(Quoted("") + ",")
            Else
                Me.Write(Quoted(DatetypeP2k.Change(CType(row("humwr_pmst"), String)).DateStr) + ",")
                Me.Write(Quoted(DatetypeP2k.Change(CType(row("humwr_pmst"), String)).TimeStr) + ",")
            End If
            Me.Write(Quoted(Me.m_dutycode(4)) + ",")
            Me.Write(Quoted("") + vbCrLf)
        End Sub

        Private Sub ExportPmet(ByVal row As DataRow)
            If Not Me.m_cardnum.NeedPmet Then
                Return
            End If


            If row("humwr_pmet") = "" Then
                Return
            End If

            Me.Write(Quoted("01") + ",")
            Me.Write(Quoted(row("workid")) + ",")
            If row("humwr_pmet") = "" Then
                Me.Write(Quoted("") + ",")
                Me.Write(Quoted("") + ",")
            Else
                Me.Write(Quoted(DatetypeP2k.Change(CType(row("humwr_pmet"), String)).DateStr) + ",")
                Me.Write(Quoted(DatetypeP2k.Change(CType(row("humwr_pmet"), String)).TimeStr) + ",")
            End If
            Me.Write(Quoted(Me.m_dutycode(8)) + ",")
            Me.Write(Quoted("") + vbCrLf)
        End Sub

        ''' <summary>
        ''' Overtime punches have no card-flag check. Only an empty value suppresses the line.
        ''' </summary>
        Private Sub ExportAddin(ByVal row As DataRow)

            If row("humor_addin") = "" Then
                Return
            End If

            Me.Write(Quoted("01") + ",")
            Me.Write(Quoted(row("workid")) + ",")
            If row("humor_addin") = "" Then
                Me.Write(Quoted("") + ",")
                Me.Write(Quoted("") + ",")
            Else
                Me.Write(Quoted(DatetypeP2k.Change(CType(row("humor_addin"), String)).DateStr) + ",")
                Me.Write(Quoted(DatetypeP2k.Change(CType(row("humor_addin"), String)).TimeStr) + ",")
            End If
            Me.Write(Quoted(Me.m_dutycode(5)) + ",")
            Me.Write(Quoted("") + vbCrLf)

        End Sub

        Private Sub ExportAddout(ByVal row As DataRow)

            If row("humor_addout") = "" Then
                Return
            End If

            Me.Write(Quoted("01") + ",")
            Me.Write(Quoted(row("workid")) + ",")
            If row("humor_addout") = "" Then
                Me.Write(Quoted("") + ",")
                Me.Write(Quoted("") + ",")
            Else
                Me.Write(Quoted(DatetypeP2k.Change(CType(row("humor_addout"), String)).DateStr) + ",")
                Me.Write(Quoted(DatetypeP2k.Change(CType(row("humor_addout"), String)).TimeStr) + ",")
            End If
            Me.Write(Quoted(Me.m_dutycode(6)) + ",")
            Me.Write(Quoted("") + vbCrLf)

        End Sub

        ''' <summary>
        ''' This override makes the download WkrecordExport.txt, while the other exports keep the
        ''' base name P2kExport.txt.
        ''' </summary>
        Protected Overrides ReadOnly Property FileName() As String
            Get
                Return "WkrecordExport"
            End Get
        End Property

    End Class


    Public MustInherit Class P2kExportBase

        Private m_sdate As String
        Private m_edate As String
        Private m_keyword As String
        Private m_dnStr As String
        Private m_mode As String
        Private m_typestr As String

        ''' <summary>
        ''' Construction has a side effect: inside a web request it sets the response headers before
        ''' GetExport is ever called.
        ''' </summary>
        Public Sub New()
            Me.Initialize()
        End Sub

        ''' <summary>
        ''' Maps each ExportType to its subclass. Any other value throws, with a message saying no
        ''' such export type exists.
        ''' </summary>
        Public Shared Function GetInstance(ByVal type As ExportType) As P2kExportBase

            Select Case type
                Case type.Overtime : Return New OvertimeExport
                Case type.Vacation : Return New VacationExport
                Case type.Wkrecord : Return New WkrecordExport
                Case type.VacationStatistics : Return New VacationMonthlyStat
                Case Else
                    Throw New Exception("無此型態匯出")
            End Select

        End Function


        ''' <summary>
        ''' Initialize runs from the constructor, so FileName resolves to the subclass override.
        ''' Encoding.Default is the same encoding Quoted uses to count bytes, so the padded widths
        ''' hold in the sent file.
        ''' </summary>
        Protected Sub Initialize()

            ' Outside a web request, Initialize, Write and EndWrite all return without output,
            ' although GetExport still runs its queries.
            If HttpContext.Current Is Nothing Then
                Return
            End If

            HttpContext.Current.Response.ContentType = "text/plain"
            HttpContext.Current.Response.AppendHeader("Content-Disposition", "attachment;filename=" + Me.FileName + ".txt")
            HttpContext.Current.Response.ContentEncoding = Encoding.Default

        End Sub

        Protected Sub EndWrite()

            If HttpContext.Current Is Nothing Then
                Return
            End If
            ' Response.End stops the request once the buffered output is sent, so it must be the
            ' last call in GetExport.
            HttpContext.Current.Response.End()

        End Sub

        Protected Overridable ReadOnly Property FileName() As String
            Get
                Return "P2kExport"
            End Get
        End Property

        Public MustOverride Sub GetExport()

        Protected Sub Write(ByVal content As String)

            If HttpContext.Current Is Nothing Then
                Exit Sub
            End If

            HttpContext.Current.Response.Write(content)

        End Sub

        ''' <summary>
        ''' With a zero length, the content is only wrapped in double quotes. Otherwise it is cut or
        ''' padded to exactly that many bytes in Encoding.Default before quoting.
        ''' </summary>
        Protected Shared Function Quoted(ByVal content As String, Optional ByVal length As Integer = 0) As String

            If length = 0 Then
                Return """" + content + """"
            End If
            ' Characters are trimmed from the end until the byte count fits. With multibyte
            ' characters the result can fall short: two 2-byte characters with length 3 are cut to
            ' one, leaving 2 bytes, which the next loop pads.
            Dim size As Integer = Encoding.Default.GetByteCount(content)
            While size > length
                content = content.Substring(0, content.Length - 1)
                size = Encoding.Default.GetByteCount(content)
            End While

            Dim sb As New StringBuilder
            ' Padding goes on the left, which right-aligns the text. For example, "ab" with length
            ' 5 becomes three spaces followed by ab.
            While size < length
                sb.Append(" ")
                size = size + 1
            End While

            sb.Append(content)

            Return """" + sb.ToString + """"

        End Function

        Public Property Sdate() As String
            Get
                Return Me.m_sdate
            End Get
            Set(ByVal value As String)
                Me.m_sdate = value
            End Set
        End Property

        Public Property Edate() As String
            Get
                Return Me.m_edate
            End Get
            Set(ByVal value As String)
                Me.m_edate = value
            End Set
        End Property

        Public Property Keyword() As String
            Get
                Return Me.m_keyword
            End Get
            Set(ByVal value As String)
                Me.m_keyword = value
            End Set
        End Property

        Public Property DnStr() As String
            Get
                Return Me.m_dnStr
            End Get
            Set(ByVal value As String)
                Me.m_dnStr = value
            End Set
        End Property

        Public Property Mode() As String
            Get
                Return Me.m_mode
            End Get
            Set(ByVal value As String)
                Me.m_mode = value
            End Set
        End Property

        Public Property TypeStr() As String
            Get
                Return Me.m_typestr
            End Get
            Set(ByVal value As String)
                Me.m_typestr = value
            End Set
        End Property

    End Class

End Namespace


Namespace Param
    ''' <summary>
    ''' A single shared instance is created on the first read of Cardnum. Because the constructor is
    ''' private, Cardnum is the only way to obtain one.
    ''' </summary>
    Public Class CardnumSingleton
        Private Shared item As CardnumSingleton

        Public Shared ReadOnly Property Cardnum() As CardnumSingleton
            Get
                If item Is Nothing Then
                    item = New CardnumSingleton
                End If
                Return item
            End Get
        End Property

        Public ReadOnly Property CardnumValue() As Integer
            Get
                Return Me.__cardnum
            End Get
        End Property

        Private Sub New()

        End Sub

        ''' <summary>
        ''' The application value is parsed on every read, so the flags follow the current setting.
        ''' A value that is not an integer string makes Integer.Parse throw.
        ''' </summary>
        Private ReadOnly Property __cardnum() As Integer
            Get
                Return Integer.Parse(WELVALIA.CommonClass.Param.Current.Application("cardnum"))
            End Get
        End Property

        ''' <summary>
        ''' Bit 1 drives NeedAmst, bit 2 NeedAmet, bit 4 NeedPmst and bit 8 NeedPmet. A setting of 5
        ''' turns on only NeedAmst and NeedPmst.
        ''' </summary>
        Public ReadOnly Property NeedAmst() As Boolean
            Get
                If (Me.__cardnum And 1) = 1 Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Public ReadOnly Property NeedAmet() As Boolean
            Get
                If (Me.__cardnum And 2) = 2 Then
                    Return True
                End If
                Return False

            End Get
        End Property

        Public ReadOnly Property NeedPmst() As Boolean
            Get
                If (Me.__cardnum And 4) = 4 Then
                    Return True
                End If
                Return False

            End Get
        End Property

        Public ReadOnly Property NeedPmet() As Boolean
            Get
                If (Me.__cardnum And 8) = 8 Then
                    Return True
                End If
                Return False

            End Get
        End Property

        ''' <summary>
        ''' Counts the flags set among the low four bits and ignores higher bits. A setting of 21
        ''' (16 + 4 + 1) gives 2, and 15 gives 4.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Dim needed As Integer = 0
                If Me.NeedAmst Then
                    needed = needed + 1
                End If
                If Me.NeedAmet Then
                    needed = needed + 1
                End If
                If Me.NeedPmst Then
                    needed = needed + 1
                End If
                If Me.NeedPmet Then
                    needed = needed + 1
                End If
                Return needed

            End Get
        End Property

    End Class

End Namespace
