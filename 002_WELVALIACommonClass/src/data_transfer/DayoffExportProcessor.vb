Imports System
Imports System.Text

Imports WELVALIA.CommonClass.Db

Namespace data_transfer
	''' <summary>
	''' Writes space-separated D rows and a T trailer to yyyyMMdd.txt, then mails it to the
	''' configured address only.
	''' </summary>
	Public Class DayoffExportProcessor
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

		Private ReadOnly Property FileName() As String
			Get
				Return m_DateStr & ".txt"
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
			If dt.Rows.Count = 0 Then
				Return False
			End If

			Dim written As Integer = 0
			For i As Integer = 0 To dt.Rows.Count - 1
				' Rows where Isvacation is true are left out; the serial and the trailer count only
				' the rows written.
				If Not humanly.HumanlyUtility.Isvacation(dt.Rows(i)("uid"), dt.Rows(i)("humnd_date")) Then
					written += 1
					'數字1:辦公機關代號  5
					'空白  
					'數字2:休假人筆數流水號 5
					'空白  
					'外志：辦公機關代號(From 系統管理〉機關基本資料) 3碼
					'空白
					'內志：單位代號(From 系統管理〉機關基本資料)	2碼
					'空白
					'身分證字號	1-10碼	空白
					'休假日期	1-7碼	空白
					'請假類別：A-國旅卡
					'空白
					'休假時段：1
					'空白
					m_Str.Append("D")
					m_Str.Append(" ")
					'數字2:休假人筆數流水號 5
					m_Str.Append(written.ToString("00000"))
					m_Str.Append(" ")
					m_Str.Append(Param.Current.Application("DataTransfer.YMOfficialCode"))
					m_Str.Append(" ")
					m_Str.Append(Param.Current.Application("DataTransfer.YMUnitCode"))
					'身分證字號	1-10碼	空白
					m_Str.Append(" ")
					Dim humn_code As String = dt.Rows(i)("id")
					' Padding the ID to 11 characters puts the date column at a fixed offset.
					' Longer IDs are not cut.
					m_Str.Append(humn_code.PadRight(11))
					m_Str.Append(" ")
					'休假日期	1-7碼	空白
					Dim dtDate As DateTime
					dtDate = dt.Rows(i)("humnd_date")
					' The year is padded to four digits here: 2024-03-05 gives "01130305".
					m_Str.Append((dtDate.Year - 1911).ToString("0000") & dtDate.Month.ToString("00") & dtDate.Day.ToString("00"))
					m_Str.Append(" ")
					'請假類別：A-國旅卡
					m_Str.Append("A")
					m_Str.Append(" ")
					'休假時段：1
					m_Str.Append("1")
					m_Str.Append(" ")
					m_Str.Append(vbNewLine)
				End If
			Next

			' The trailer count is the number of D rows and no newline follows it.
			m_Str.Append("T")
			m_Str.Append(" ")
			m_Str.Append(written.ToString("00000"))


			Return True

		End Function

		Public Function GetResultString() As String
			Return m_Str.ToString
		End Function
		Public Sub SendMail()
			' Empties any file of the same name before the appending writer runs.
			System.IO.File.Create(FilePath).Close()


			Dim oo As New System.IO.StreamWriter(FilePath, True, System.Text.Encoding.Default)
			oo.Write(GetResultString)
			oo.Close()

			Dim ms As New Utility.Mail.MailSender(True)
			ms.SetFrom(Param.Current.PersonnelName, Param.Current.PersonnelEmail)
			ms.AddSendTo(Param.Current.Application("DataTransfer.Email"))
			ms.Subject = m_DateStr & Param.Current.Application("Lorvilix.ClientName") & "國旅卡休假匯出"
			ms.MailBody = ""
			ms.Attach(New Net.Mail.Attachment(IO.File.OpenRead(FilePath), FileName))
			ms.Send()
		End Sub
	End Class
End Namespace
