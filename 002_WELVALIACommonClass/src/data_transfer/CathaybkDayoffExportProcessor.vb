' Builds a day-off export of text lines whose fields are separated by "!", one line for each row
' returned by a stored procedure. It then writes the text to a dated file and mails that file as
' an attachment. ProcessAction must run before SendMail, because SendMail writes whatever m_Str
' holds. Rows pile up in m_Str across calls because nothing clears it.
Imports System
Imports System.Text

Imports WELVALIA.CommonClass.Db

Namespace data_transfer
	Public Class CathaybkDayoffExportProcessor
		Private m_DateStr As String
		Private m_Str As StringBuilder
		Private OfficialCode As String
		Private UnitCode As String
		Private SendToMailAddress As String
		Sub New()
			OfficialCode = Param.Current.Application("DataTransfer.NTCardOfficialCode")
			UnitCode = Param.Current.Application("DataTransfer.NTCardOfficialZipCode")
			SendToMailAddress = "cardservice@bank.example"

			' Fixed at construction, so the file name and the mail subject keep this date even if
			' the object is used later.
			m_DateStr = DateTime.Today.ToString("yyyyMMdd")
			m_Str = New StringBuilder
		End Sub
		Private ReadOnly Property FilePath() As String
			Get
				Return Param.Current.Application("DataTransfer.FileDir") & FileName
			End Get
		End Property

		Private ReadOnly Property FileName() As String
			Get
				Return OfficialCode & m_DateStr & "01.txt"
			End Get
		End Property

		Public Function ProcessAction(ByVal uid As Integer, Optional ByVal postTypeString As String = "") As Boolean
			Dim dao As GenericDb = GenericDb.GetDbInstance
			dao.NewCommand("humanly")
			dao.CommandText = "[WELVALIA.humanly.data_transfer.DayoffExport_1]"
			dao.CommandType = CommandType.StoredProcedure

			dao.ParametersAdd("@__typeid_str", postTypeString)
			dao.ParametersAdd("@__uid", uid)
			Dim dt As DataTable = dao.GetDataTable("")
			' Nothing is appended when the query returns no rows, and False tells the caller there
			' is nothing to send.
			If dt.Rows.Count = 0 Then
				Return False
			End If

			For i As Integer = 0 To dt.Rows.Count - 1
				Dim dtDate As DateTime

				m_Str.Append(OfficialCode)
				m_Str.Append("!")
				m_Str.Append(UnitCode)
				m_Str.Append("!")
				m_Str.Append("A")
				m_Str.Append("!")
				Dim humn_code As String = dt.Rows(i)("id")
				m_Str.Append(humn_code)
				m_Str.Append("!")
				dtDate = dt.Rows(i)("humnd_date")
				' The year minus 1911 in three digits, then month and day: 2024-03-05 gives
				' 1130305.
				m_Str.Append((dtDate.Year - 1911).ToString("000") & dtDate.Month.ToString("00") & dtDate.Day.ToString("00"))
				m_Str.Append("!")
				' The sixth field is always a single space.
				m_Str.Append(" ")
				m_Str.Append("!")
				m_Str.Append(vbNewLine)
			Next
			Return True

		End Function
		Public Function GetResultString() As String
			Return m_Str.ToString
		End Function
		Public Sub SendMail()
			' Creating the file first empties any same-day file, so the append-mode writer below
			' starts from nothing instead of adding to it.
			System.IO.File.Create(FilePath).Close()


			Dim oo As New System.IO.StreamWriter(FilePath, True, System.Text.Encoding.Default)
			oo.Write(GetResultString)
			oo.Close()

			Dim ms As New Utility.Mail.MailSender(True)
			ms.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
			ms.AddSendTo(Param.Current.Application("DataTransfer.Email"))
			' The mail goes both to the configured address and to a fixed second address.
			ms.AddSendTo(SendToMailAddress)
			ms.Subject = m_DateStr & "甲鄉公所國旅卡休假匯出"
			ms.MailBody = ""
			ms.Attach(New Net.Mail.Attachment(IO.File.OpenRead(FilePath), FileName))
			ms.Send()
		End Sub
	End Class
End Namespace
