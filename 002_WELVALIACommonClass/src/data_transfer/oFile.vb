' Holds a file's folder, base name and extension separately, and joins them with a backslash and a
' dot in FullFileName.
Namespace data_transfer
	Public Class oFile
		Private m_FileName As String
		Public Property FileName() As String
			Get
				Return m_FileName
			End Get
			Set(ByVal value As String)
				m_FileName = value
			End Set
		End Property
		Private m_Path As String
		Public Property Path() As String
			Get
				Return m_Path
			End Get
			Set(ByVal value As String)
				m_Path = value
			End Set
		End Property
		Private m_Exten As String
		Public Property Exten() As String
			Get
				Return m_Exten
			End Get
			Set(ByVal value As String)
				m_Exten = value
			End Set
		End Property

		Public ReadOnly Property FullFileName() As String
			Get
				' Path must not end in a backslash, or the result contains two.
				Return m_Path & "\" & m_FileName & "." & m_Exten
			End Get
		End Property
		Public Sub New()

		End Sub
		Public Sub New(ByVal thisFullFileName As String)
			' Splits a full path at its last backslash: C:\a\b.txt gives Exten txt, FileName b and
			' Path C:\a.
			Dim checkName As String = Split(thisFullFileName, "\")(Split(thisFullFileName, "\").Length - 1)
			m_Exten = Split(checkName, ".")(1)
			m_FileName = Replace(checkName, "." & m_Exten, "")
			m_Path = Replace(thisFullFileName, "\" & checkName, "")
		End Sub

	End Class
End Namespace
