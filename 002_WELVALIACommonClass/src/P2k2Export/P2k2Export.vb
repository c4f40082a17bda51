' Writes attendance records as fixed-width, quoted, comma-separated text lines, sent for download
' in the current web response. GetInstance picks a P2k2ExportBase subclass, whose constructor sets
' the response headers. The caller then sets the filter properties, and GetExport runs one stored
' procedure with them, writes one line per row and finishes with EndWrite. DatetypeP2k2 turns
' stored date, time and minute values into the export's date, HHmm and day.hour text. Quoted pads
' or cuts each field to a byte width measured in the same Encoding.Default the response uses.
Imports System.Web
Imports System.Text
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.humanly

Namespace P2k2Export


#Region "日期、時間分離與轉換"

    ''' <summary>
    ''' Keeps the pieces of one "date time" string split on a space; DateStr converts the first
    ''' piece and TimeStr the second.
    ''' </summary>
    Public Class DatetypeP2k2
        Private Sub Initialize(ByVal dateTimeStr As String)
            '分離日期時間字串
            m_str = EZFn.StringToArray(dateTimeStr, " ")
        End Sub

        Public Sub New(ByVal dateTimeStr As String)
            Initialize(dateTimeStr)
        End Sub

        Public Shared Function Change(ByVal dateTimeStr As String) As DatetypeP2k2
            Return New DatetypeP2k2(dateTimeStr)
        End Function

        Private m_str() As String

        Public ReadOnly Property DateStr() As String
            Get
                Return DateChange.Change(m_str(0), Datetype.AnnoDomini).DateStr
            End Get
        End Property

        Public ReadOnly Property TimeStr() As String
            Get
                Return P2k2TimeStr(m_str(1))
            End Get
        End Property

        ''' <summary>
        ''' Joins the first two ':' pieces, so "08:30" and "08:30:00" both give "0830". When the
        ''' split yields fewer than two pieces, the index throws and "0000" is returned.
        ''' </summary>
        Public Shared Function P2k2TimeStr(ByVal timeStr As String) As String
            Dim str() As String
            Dim result As String

            str = EZFn.StringToArray(timeStr, ":")

            Try
                result = str(0) & str(1)
            Catch ex As IndexOutOfRangeException
                result = "0000"
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Gives whole days, a dot, then whole hours of the remainder; leftover minutes under an
        ''' hour are dropped. E.g. 600 minutes with 480 per day gives Fix(1.25) = 1 and 120 \ 60 =
        ''' 2, so "1.2"; 510 minutes gives "1.0".
        ''' </summary>
        Public Shared Function P2k2TotalStr(ByVal totalMins As Integer, ByVal dayMins As Integer) As String
            Return Fix(totalMins / dayMins) & "." & (totalMins Mod dayMins) \ 60
        End Function

    End Class

#End Region


#Region "加班匯出"

    Public Class OvertimeExport
        Inherits P2k2ExportBase

        ''' <summary>
        ''' When id is True, the id column goes into the work-id field on every row; otherwise id is
        ''' used there only where workid is empty. The numbers in the trailing comments mark each
        ''' field's position in the line, which ends with vbNewLine.
        ''' </summary>
        Public Overrides Sub GetExport(ByVal id As Boolean)

            Dim db As GenericDb = GenericDb.GetDbInstance()

            db.NewCommand("humanly")


            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.humanly.data_transfer.P2k2Export.OvertimeExport_1]"

            db.ParametersAdd("@__sdate", Sdate)
            db.ParametersAdd("@__edate", Edate)
            db.ParametersAdd("@__typeid_str", TypeStr)
            db.ParametersAdd("@__postid_str", PostCodeStr)
            db.ParametersAdd("@__keyword", Keyword)
            db.ParametersAdd("@__workid", WorkId)
            db.ParametersAdd("@__dn_str", DnStr)
            db.ParametersAdd("@__target", Mode)

            Dim dt As DataTable = db.GetDataTable("")

            For Each dr As DataRow In dt.Rows
                Write(Quoted(dr.Item("id"), 10) & ",")      '0

                Write(Quoted(dr.Item("name"), 12) & ",")           '1-1
                If dr.Item("workid") = "" Or id Then
                    Write(Quoted(dr.Item("id"), 10) & ",")
                Else
                    Write(Quoted(dr.Item("workid"), 10) & ",")     '1-2
                End If

                Write(Quoted(dr.Item("humnt_vaid"), 1) & ",")   '2

                ' Date and start time come from humor_addin, while the end time and, in the last
                ' field, the end date come from humor_addout, so an overtime that crosses midnight
                ' keeps both dates.
                Write(Quoted(DatetypeP2k2.Change(dr.Item("humor_addin")).DateStr, 7) & ",")    '3
                Write(Quoted(DatetypeP2k2.Change(dr.Item("humor_addin")).TimeStr, 4) & ",")          '4
                Write(Quoted(DatetypeP2k2.Change(dr.Item("humor_addout")).TimeStr, 4) & ",")          '5

                ' Minutes become hours in a 2-byte field; e.g. 120 minutes is written as "2 ".
                Write(Quoted(dr.Item("humor_addat") / 60, 2) & ",")              '6

                ' Fields 7 and 8 are written as blank, space-padded placeholders of 2 and 7 bytes.
                Write(Quoted("", 2) & ",")                          '7

                Write(Quoted("", 7) & ",")               '8
                Write(Quoted(DatetypeP2k2.Change(dr.Item("humor_addout")).DateStr, 7) & vbNewLine)    '9
            Next
            EndWrite()
        End Sub

    End Class

#End Region

#Region "請假單匯出"

    Public Class VacationExport
        Inherits P2k2ExportBase

        ''' <summary>
        ''' Uses the same parameters and id rule as OvertimeExport, against VacationExport_1; the
        ''' singleton supplies each row's class-set DayMins for the total field.
        ''' </summary>
        Public Overrides Sub GetExport(ByVal id As Boolean)

            Dim w As HumClasssetSingleton = HumClasssetSingleton.GetSingleton
            Dim db As GenericDb = GenericDb.GetDbInstance()

            db.NewCommand("humanly")


            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.humanly.data_transfer.P2k2Export.VacationExport_1]"

            db.ParametersAdd("@__sdate", Sdate)
            db.ParametersAdd("@__edate", Edate)
            db.ParametersAdd("@__typeid_str", TypeStr)
            db.ParametersAdd("@__postid_str", PostCodeStr)
            db.ParametersAdd("@__keyword", Keyword)
            db.ParametersAdd("@__workid", WorkId)
            db.ParametersAdd("@__dn_str", DnStr)
            db.ParametersAdd("@__target", Mode)

            Dim dt As DataTable = db.GetDataTable("")

            For Each dr As DataRow In dt.Rows

                Write(Quoted(dr.Item("id"), 10) & ",")                  ' 0

                Write(Quoted(dr.Item("name"), 12) & ",")                ' 1-1

                If dr.Item("workid") = "" Or id Then

                    Write(Quoted(dr.Item("id"), 10) & ",")

                Else

                    Write(Quoted(dr.Item("workid"), 10) & ",")          ' 1-2

                End If

                Write(Quoted(dr.Item("humva_code"), 2) & ",")           ' 2

                Write(Quoted(dr.Item("humva_name"), 8) & ",")           ' 3

                '適用日
                Dim hnd_date As Date = dr.Item("humnd_date")

                ' humnd_date is formatted as yyyy-MM-dd with no time part, and only DateStr is
                ' read from the result.
                Dim time_str As String = DatetypeP2k2.Change(hnd_date.ToString("yyyy-MM-dd")).DateStr


                Write(Quoted(time_str, 7) & ",")                        ' 4
                '異動日
                Write(Quoted(time_str, 7) & ",")                        ' 5

                Write(Quoted(DatetypeP2k2.P2k2TimeStr(dr.Item("humnd_st")), 4) & ",")                        ' 6
                Write(Quoted(DatetypeP2k2.P2k2TimeStr(dr.Item("humnd_et")), 4) & ",")                        ' 7

                ' Total minutes become days and hours using the day length of the class set that
                ' applied to the user on that date, so the same minutes can give different text
                ' under different schedules.
                Write(Quoted(DatetypeP2k2.P2k2TotalStr(dr.Item("humnd_total"), _
                    w.Item(HumanlyUtility.GetClasssetid(dr.Item("humnd_uid"), dr.Item("humnd_date"))).DayMins), 7) & ",")      ' 8

                ' humnd_allow is compared as a number, and any positive value writes "1".
                If dr.Item("humnd_allow") > 0 Then

                    Write(Quoted("1", 1) & ",")                         ' 9
                Else

                    Write(Quoted("0", 1) & ",")

                End If

                Write(Quoted(dr.Item("humnd_workplace"), 20) & ",")     ' 10

                '產假
                If dr.Item("humnd_vaid") = 6 And dr.Item("humnt_flag") = 1 Then

                    Write(Quoted("1", 1) & ",")                    ' 11
                Else

                    Write(Quoted("0", 1) & ",")

                End If

                '陪產假
                If dr.Item("humnd_vaid") = 20 And dr.Item("humnt_flag") = 1 Then

                    Write(Quoted("1", 1) & vbNewLine)              ' 12
                Else

                    Write(Quoted("0", 1) & vbNewLine)

                End If
            Next
            EndWrite()
        End Sub

    End Class

#End Region

#Region "已整合匯出"

    ''' <summary>
    ''' Holds the filter values shared by every export and the response handling; subclasses only
    ''' build the query and write the lines.
    ''' </summary>
    Public MustInherit Class P2k2ExportBase

        Private m_sdate As String
        Private m_edate As String
        Private m_keyword As String
        Private m_dnStr As String
        Private m_mode As String
        Private m_typestr As String
        Private m_PostCodeStr As String
        Private m_workid As String

        ''' <summary>
        ''' Only the Vacation type looks at fileType: Xml gives VacationExportXml and anything else
        ''' the text version. Any unlisted type throws.
        ''' </summary>
        Public Shared Function GetInstance(ByVal type As ExportType, ByVal fileType As ExportFileTypes) As P2k2ExportBase

            Select Case type

                Case ExportType.Overtime

                    Return New OvertimeExport

                Case ExportType.Vacation

                    Select Case fileType

                        Case ExportFileTypes.Xml

                            Return New VacationExportXml

                        Case Else

                            Return New VacationExport

                    End Select

                Case ExportType.Wkrecord

                    Return New WkrecordExport

                Case ExportType.VacationStatistics

                    Return New VacationMonthlyStat

                Case Else
                    Throw New Exception("無此型態匯出")
            End Select

        End Function

        ' 建構

        Public Sub New()

            Initialize()

        End Sub

        ' 方法

        ''' <summary> 除了設定檔案類型與名稱，也會檢持有重複利用初始化的功能 </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub Initialize()

            ' Runs from the constructor, so the headers are set before any Write. Because FileName
            ' is overridable, a subclass's name goes into the attachment header. Outside a web
            ' request nothing is set.
            If Not HttpContext.Current Is Nothing Then

                HttpContext.Current.Response.ContentType = "text/plain"

                HttpContext.Current.Response.AppendHeader("Content-Disposition", _
                "attachment;filename=" & Me.FileName & ".txt")

                HttpContext.Current.Response.ContentEncoding = System.Text.Encoding.Default

            End If

        End Sub

        Public MustOverride Sub GetExport(ByVal id As Boolean)

        ''' <summary>
        ''' Response.End stops the request, so this must be the last call in GetExport.
        ''' </summary>
        Protected Sub EndWrite()

            If Not HttpContext.Current Is Nothing Then

                HttpContext.Current.Response.End()

            End If

        End Sub

        ' 屬性

        Protected Overridable ReadOnly Property FileName() As String
            Get
                Return "P2k2Export"
            End Get
        End Property

        ''' <summary> write html-code to the client </summary>
        ''' <param name="content"></param>
        ''' <remarks></remarks>
        Protected Sub Write(ByVal content As String)

            ' Without an HTTP context the text is discarded, which lets the classes run outside a
            ' web request.
            If HttpContext.Current Is Nothing Then

            Else

                HttpContext.Current.Response.Write(content)

            End If

        End Sub

        ''' <summary>
        ''' Length 0 means no width. Otherwise characters are removed from the end until the byte
        ''' count fits, then spaces are added until it equals the width; e.g. "ABC" at 2 gives "AB"
        ''' and "A" at 3 gives "A  ". A double-byte character that would overshoot is dropped whole,
        ''' and padding then fills the byte it leaves.
        ''' </summary>
        Protected Shared Function Quoted(ByVal content As String, Optional ByVal length As Integer = 0) As String

            If length = 0 Then Return """" & content & """"

            Dim contentLength As Integer = System.Text.Encoding.Default.GetByteCount(content)

            While contentLength > length

                content = content.Substring(0, content.Length - 1)

                contentLength = System.Text.Encoding.Default.GetByteCount(content)

            End While

            Dim sb As New StringBuilder
            sb.Append(content)

            While contentLength < length

                sb.Append(" ")

                contentLength = contentLength + 1

            End While

            Return """" & sb.ToString & """"

        End Function

        ''' <summary>
        ''' Sdate through PostCodeStr are plain stores; each GetExport passes them unchanged as
        ''' stored-procedure parameters, so they must be set before GetExport is called.
        ''' </summary>
        Public Property Sdate() As String
            Get
                Return m_sdate
            End Get
            Set(ByVal value As String)
                m_sdate = value
            End Set
        End Property

        Public Property Edate() As String
            Get
                Return m_edate
            End Get
            Set(ByVal value As String)
                m_edate = value
            End Set
        End Property

        Public Property Keyword() As String
            Get
                Return m_keyword
            End Get
            Set(ByVal value As String)
                m_keyword = value
            End Set
        End Property

        Public Property WorkId() As String
            Get
                Return m_workid
            End Get
            Set(ByVal value As String)
                m_workid = value
            End Set
        End Property

        Public Property DnStr() As String
            Get
                Return m_dnStr
            End Get
            Set(ByVal value As String)
                m_dnStr = value
            End Set
        End Property

        Public Property Mode() As String
            Get
                Return m_mode
            End Get
            Set(ByVal value As String)
                m_mode = value
            End Set
        End Property

        Public Property TypeStr() As String
            Get
                Return m_typestr
            End Get
            Set(ByVal value As String)
                m_typestr = value
            End Set
        End Property

        Public Property PostCodeStr() As String
            Get
                Return m_PostCodeStr
            End Get
            Set(ByVal value As String)
                m_PostCodeStr = value
            End Set
        End Property

    End Class


#End Region
End Namespace
