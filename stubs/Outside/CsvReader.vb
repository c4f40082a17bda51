' Stand-in for LumenWorks.Framework.IO.Csv (the CsvReader of the LumenWorks framework), which no
' registry serves: a forward-only reader of comma-separated records from a TextReader.
' - Fields are separated by commas; a record ends at CR, LF or CRLF. Empty lines are skipped.
' - A field that starts with a double quote is quoted: it runs to the next lone quote and may hold
'   commas and line breaks; two quotes inside it stand for one. Text after the closing quote, up to
'   the next comma or line end, is added to the field. Nothing is trimmed.
' - With hasHeaders the first record names the fields: Item(name) finds a field by its exact header
'   text (the first column of that name wins), and an unknown name throws. Without headers only
'   Item(index) works. Record indexes count data records from 0; a header row is not counted.
' - FieldCount is the number of fields of the first record (the header row, if any). Reading it
'   before the first ReadNextRecord reads that first record ahead; without headers it is still the
'   record that the first ReadNextRecord returns.
' - A record with fewer fields than FieldCount throws, unless MissingFieldAction is ReplaceByEmpty:
'   then the missing fields read as "". A record with more fields than FieldCount throws.
' - Dispose closes the TextReader.
' - MoveTo(n) reads forward until record n is the current record, so the next ReadNextRecord
'   returns record n + 1; moving back throws.
Namespace LumenWorks.Framework.IO.Csv
    Public Enum MissingFieldAction
        ''' <summary>The default: a record with too few fields throws.</summary>
        ParseError = 0
        ''' <summary>Missing fields at the end of a record read as "".</summary>
        ReplaceByEmpty = 1
    End Enum

    Public Class CsvReader
        Implements IDisposable

        Private Const Quote As Integer = 34
        Private Const Comma As Integer = 44
        Private Const Cr As Integer = 13
        Private Const Lf As Integer = 10

        Private ReadOnly m_Reader As TextReader
        Private ReadOnly m_HasHeaders As Boolean
        Private m_Started As Boolean = False
        Private m_FieldCount As Integer = 0
        Private m_Headers As New Dictionary(Of String, Integer)
        Private m_ReadAhead As List(Of String)
        Private m_Record As List(Of String)
        Private m_RecordIndex As Long = -1
        Private m_Line As Long = 1
        Private m_MissingFieldAction As MissingFieldAction = Csv.MissingFieldAction.ParseError

        Public Sub New(ByVal reader As TextReader, ByVal hasHeaders As Boolean)
            If reader Is Nothing Then Throw New ArgumentNullException("reader")
            m_Reader = reader
            m_HasHeaders = hasHeaders
        End Sub

        Public Property MissingFieldAction() As MissingFieldAction
            Get
                Return m_MissingFieldAction
            End Get
            Set(ByVal value As MissingFieldAction)
                m_MissingFieldAction = value
            End Set
        End Property

        Public ReadOnly Property FieldCount() As Integer
            Get
                Start()
                Return m_FieldCount
            End Get
        End Property

        ''' <summary>The index of the current data record, from 0; -1 before the first.</summary>
        Public ReadOnly Property CurrentRecordIndex() As Long
            Get
                Return m_RecordIndex
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal field As Integer) As String
            Get
                If m_Record Is Nothing Then Throw New InvalidOperationException("There is no current record.")
                If field < 0 OrElse field >= m_FieldCount Then
                    Throw New ArgumentOutOfRangeException("field", field, "The record has " & m_FieldCount & " fields.")
                End If
                Return m_Record(field)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal field As String) As String
            Get
                If Not m_HasHeaders Then Throw New InvalidOperationException("The reader has no header row, so fields have no names.")
                Start()
                Dim index As Integer
                If Not m_Headers.TryGetValue(field, index) Then
                    Throw New ArgumentException("There is no field named '" & field & "'.", "field")
                End If
                Return Me.Item(index)
            End Get
        End Property

        ''' <summary>Moves to the next data record; False at the end of the data.</summary>
        Public Function ReadNextRecord() As Boolean
            Start()
            Dim fields As List(Of String) = m_ReadAhead
            m_ReadAhead = Nothing
            If fields Is Nothing Then fields = ReadRecord()
            If fields Is Nothing Then
                m_Record = Nothing
                Return False
            End If
            If fields.Count > m_FieldCount Then
                Throw New FormatException("The record ending on line " & m_Line & " has " & fields.Count & " fields, more than " & m_FieldCount & ".")
            End If
            If fields.Count < m_FieldCount Then
                If m_MissingFieldAction <> Csv.MissingFieldAction.ReplaceByEmpty Then
                    Throw New FormatException("The record ending on line " & m_Line & " has " & fields.Count & " fields, fewer than " & m_FieldCount & ".")
                End If
                Do While fields.Count < m_FieldCount
                    fields.Add("")
                Loop
            End If
            m_Record = fields
            m_RecordIndex += 1
            Return True
        End Function

        ''' <summary>Reads forward until the given record is the current one; False if the data ends first.</summary>
        Public Function MoveTo(ByVal record As Long) As Boolean
            If record < m_RecordIndex Then
                Throw New InvalidOperationException("Cannot move back from record " & m_RecordIndex & " to record " & record & ".")
            End If
            Do While m_RecordIndex < record
                If Not ReadNextRecord() Then Return False
            Loop
            Return True
        End Function

        ''' <summary>Closes the TextReader that the records are read from.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            m_Reader.Dispose()
        End Sub

        ''' <summary>Reads the first record: the header row, or the first data record kept for ReadNextRecord.</summary>
        Private Sub Start()
            If m_Started Then Return
            m_Started = True
            Dim first As List(Of String) = ReadRecord()
            If first Is Nothing Then Return
            m_FieldCount = first.Count
            If m_HasHeaders Then
                For i As Integer = 0 To first.Count - 1
                    If Not m_Headers.ContainsKey(first(i)) Then m_Headers.Add(first(i), i)
                Next
            Else
                m_ReadAhead = first
            End If
        End Sub

        ''' <summary>Parses one record from the reader, or returns Nothing at the end of the data.</summary>
        Private Function ReadRecord() As List(Of String)
            ' Skip empty lines.
            Do
                Dim c As Integer = m_Reader.Peek()
                If c = -1 Then Return Nothing
                If c <> Cr AndAlso c <> Lf Then Exit Do
                ReadLineEnd()
            Loop

            Dim fields As New List(Of String)
            Dim field As New StringBuilder()
            Do
                If m_Reader.Peek() = Quote Then
                    m_Reader.Read()
                    Do
                        Dim c As Integer = m_Reader.Read()
                        If c = -1 Then Throw New FormatException("A quoted field opened before line " & m_Line & " is never closed.")
                        If c = Quote Then
                            If m_Reader.Peek() <> Quote Then Exit Do
                            m_Reader.Read()
                        ElseIf c = Lf Then
                            m_Line += 1
                        End If
                        field.Append(ChrW(c))
                    Loop
                End If
                Do
                    Dim c As Integer = m_Reader.Peek()
                    If c = -1 OrElse c = Comma OrElse c = Cr OrElse c = Lf Then Exit Do
                    field.Append(ChrW(m_Reader.Read()))
                Loop
                fields.Add(field.ToString())
                field.Length = 0
                If m_Reader.Peek() <> Comma Then Exit Do
                m_Reader.Read()
            Loop
            ReadLineEnd()
            Return fields
        End Function

        ''' <summary>Consumes one line end (CR, LF or CRLF), if there is one.</summary>
        Private Sub ReadLineEnd()
            Dim c As Integer = m_Reader.Peek()
            If c = Cr Then
                m_Reader.Read()
                If m_Reader.Peek() = Lf Then m_Reader.Read()
                m_Line += 1
            ElseIf c = Lf Then
                m_Reader.Read()
                m_Line += 1
            End If
        End Sub
    End Class
End Namespace
