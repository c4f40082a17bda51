' Builds a fixed-layout day-off export with a header line, detail lines and a trailer, using two
' stored procedures. One returns new entries filtered by uid and the other returns entries to
' delete. New entries come first with category A and deletions follow with category D, and the
' serial number runs on across both lists. SendMail writes the text to a file named after the
' configured unit code and today's date, then mails it, so ProcessAction has to run first; m_Str
' is never cleared.
Imports System
Imports System.Text

Imports WELVALIA.CommonClass.Db

Namespace data_transfer
	Public Class DayoffExportProcessorESunBankBrimedor
		Private m_DateStr As String
		Private m_Str As StringBuilder
		Sub New()
			m_DateStr = DateTime.Today.ToString("yyyyMMdd")
			m_Str = New StringBuilder
		End Sub
		Private ReadOnly Property FilePath() As String
			Get
				Return Param.Current.Application("DataTransfer.FileDir") & FileName
			End Get
		End Property

		Private ReadOnly Property GetUnitCodeForESunBank() As String
			Get
				Return Param.Current.Application("DataTransfer.UnitCodeForESunBank").ToString()
			End Get
		End Property

		Public ReadOnly Property FileName() As String
			Get
				' Unit code, then yyyyMMdd, then 01I.txt; unlike the other members that build the
				' path, this one is Public.
				Return GetUnitCodeForESunBank & m_DateStr & "01I.txt"
			End Get
		End Property

		Public Function ProcessAction(ByVal uid As Integer) As Boolean
			Dim dtAdd As DataTable = GetDayOffAdd(uid)
			Dim dtDelete As DataTable = GetDayOffDelete()
			' Both queries run before the check, and False is returned only when both are empty.
			Dim rowCount As Integer = dtAdd.Rows.Count + dtDelete.Rows.Count
			If rowCount = 0 Then
				Return False
			End If
			m_Str.Append("H " + GetUnitCodeForESunBank + " " + m_DateStr + " I P")
			m_Str.Append(vbNewLine)
			For i As Integer = 0 To dtAdd.Rows.Count - 1
				m_Str.Append("D")
				m_Str.Append(" ")
				'數字2:休假人筆數流水號 5
				m_Str.Append((i + 1).ToString("00000"))
				m_Str.Append(" ")
				m_Str.Append(Param.Current.Application("DataTransferBrimedor.OfficialCode"))
				m_Str.Append(" ")
				m_Str.Append(Param.Current.Application("DataTransferBrimedor.UnitCode"))
				'身分證字號	1-10碼	空白
				m_Str.Append(" ")
				Dim humn_code As String = dtAdd.Rows(i)("id")
				' Padding to 11 leaves a 10-character id with one trailing space; longer ids are
				' not cut.
				m_Str.Append(humn_code.PadRight(11))
				m_Str.Append(" ")
				'休假日期	1-7碼	空白
				Dim dtDate As DateTime
				dtDate = dtAdd.Rows(i)("humnd_date")
				' The four-digit year minus 1911, plus month and day: 2024-03-05 gives 01130305.
				m_Str.Append((dtDate.Year - 1911).ToString("0000") & dtDate.Month.ToString("00") & dtDate.Day.ToString("00"))
				m_Str.Append(" ")
				'請假類別：A-國旅卡
				m_Str.Append("A")
				m_Str.Append(" ")
				'休假時段：1
				m_Str.Append("1")
				m_Str.Append(" ")
				m_Str.Append(vbNewLine)
			Next
			For i As Integer = 0 To dtDelete.Rows.Count - 1
				m_Str.Append("D")
				m_Str.Append(" ")
				'數字2:休假人筆數流水號 5
				m_Str.Append((dtAdd.Rows.Count + i + 1).ToString("00000"))
				m_Str.Append(" ")
				m_Str.Append(Param.Current.Application("DataTransferBrimedor.OfficialCode"))
				m_Str.Append(" ")
				m_Str.Append(Param.Current.Application("DataTransferBrimedor.UnitCode"))
				'身分證字號	1-10碼	空白
				m_Str.Append(" ")
				Dim humn_code As String = dtDelete.Rows(i)("id")
				m_Str.Append(humn_code.PadRight(11))
				m_Str.Append(" ")
				'休假日期	1-7碼	空白
				Dim dtDate As DateTime
				dtDate = dtDelete.Rows(i)("humnd_date")
				m_Str.Append((dtDate.Year - 1911).ToString("0000") & dtDate.Month.ToString("00") & dtDate.Day.ToString("00"))
				m_Str.Append(" ")
				'請假類別：D-核銷作廢
				m_Str.Append("D")
				m_Str.Append(" ")
				'休假時段：1
				m_Str.Append("1")
				m_Str.Append(" ")
				m_Str.Append(vbNewLine)
			Next
			m_Str.Append("T")
			m_Str.Append(" ")
			' The trailer count equals all detail lines, added plus deleted, and no newline
			' follows it.
			m_Str.Append(rowCount.ToString("00000"))
			Return True
		End Function
		Private Function GetDayOffAdd(ByVal uid As Integer) As DataTable
			Dim dao As GenericDb = GenericDb.GetDbInstance
			dao.NewCommand("humanly")
			dao.CommandText = "[WELVALIA.humanly.data_transfer.DayoffExportProcessorESunBankBrimedor_1]"
			dao.CommandType = CommandType.StoredProcedure

			dao.ParametersAdd("@__postCode_str", Param.Current.Application("DataTransferBrimedor.PostCodeString"))
			dao.ParametersAdd("@__uid", uid)
			Return dao.GetDataTable("")
		End Function
		Private Function GetDayOffDelete() As DataTable
			Dim dao As GenericDb = GenericDb.GetDbInstance
			dao.NewCommand("humanly")
			dao.CommandText = "[WELVALIA.humanly.data_transfer.DayoffExportProcessorESunBankBrimedor_2]"
			dao.CommandType = CommandType.StoredProcedure

			' Uses the same configured post code list as GetDayOffAdd, but no uid is passed.
			dao.ParametersAdd("@__postCode_str", Param.Current.Application("DataTransferBrimedor.PostCodeString"))
			Return dao.GetDataTable("")
		End Function
		Public Function GetResultString() As String
			Return m_Str.ToString
		End Function

		Public Sub SendMail()
			' Creating the file first empties any earlier same-day file, so the append-mode writer
			' starts fresh.
			System.IO.File.Create(FilePath).Close()
			Dim oo As New System.IO.StreamWriter(FilePath, True, System.Text.Encoding.Default)
			oo.Write(GetResultString)
			oo.Close()

			Dim ms As New Utility.Mail.MailSender(True)
			ms.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
			ms.AddSendTo(Param.Current.Application("DataTransfer.Email"))
			ms.Subject = m_DateStr & "乙鄉公所國旅卡休假匯出"
			ms.MailBody = ""
			ms.Attach(New Net.Mail.Attachment(IO.File.OpenRead(FilePath), FileName))
			ms.Send()
		End Sub
	End Class
End Namespace
