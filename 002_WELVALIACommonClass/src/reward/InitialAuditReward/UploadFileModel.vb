' Parses an uploaded CSV stream into a list of records. ParseDataUploadFile.Load reads the stream
' with the system default encoding, treats the first line as headers, and builds one
' DataUploadFileItem per record. Each item copies five named columns from the reader's current
' record. Items and Count read the list that Load fills, so Load must run first. A column that
' cannot be read stays Nothing, and the item getters report it as 無資料.
Imports System.Collections.Generic
Imports System.Text
Imports LumenWorks.Framework.IO.Csv
Imports System.IO
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Utility.EZFn
Imports Microsoft.VisualBasic

Namespace reward.InitialAuditReward
    <Serializable()> _
    Public Class DataUploadFileItem
        ''' <summary>
        ''' Must be called while the reader is positioned on a record, because Init copies values
        ''' from the current record only.
        ''' </summary>
        Public Sub New(ByVal doc As CsvReader)
            Init(doc)
        End Sub

        Protected Sub Init(ByVal doc As CsvReader)
#Region "姓名"
            ' Each column read is wrapped on its own, so a missing header or a failed read leaves
            ' only that field as Nothing while the others still load. The exception is discarded.
            Try
                ' Trim turns a blank cell into an empty string rather than Nothing, so the getter
                ' then returns the empty string, not 無資料.
                Me.name = doc("姓名").Trim
            Catch ex As Exception
            End Try
#End Region
#Region "身份證號"
            Try
                Me.id = doc("身份證號").Trim
            Catch ex As Exception
            End Try
#End Region
#Region "事由"
            Try
                Me.reason = doc("事由").Trim
            Catch ex As Exception
            End Try
#End Region
#Region "獎懲建議代碼"
            Try
                Me.propose = doc("獎懲建議代碼").Trim
            Catch ex As Exception
            End Try
#End Region
#Region "其他事項"
            Try
                Me.memo = doc("其他事項").Trim
            Catch ex As Exception
            End Try
#End Region
        End Sub
#Region "屬性"
        ''' <summary>
        ''' Falls back to 無資料 only when the column could not be read. The four getters below follow
        ''' the same rule.
        ''' </summary>
        Public ReadOnly Property GetNmae() As String
            Get
                If name Is Nothing Then
                    Return "無資料"
                Else
                    Return name
                End If
            End Get
        End Property

        Public ReadOnly Property GetId() As String
            Get
                If id Is Nothing Then
                    Return "無資料"
                Else
                    Return id
                End If
            End Get
        End Property

        Public ReadOnly Property GetReason() As String
            Get
                If reason Is Nothing Then
                    Return "無資料"
                Else
                    Return reason
                End If
            End Get
        End Property

        Public ReadOnly Property GetMemo() As String
            Get
                If memo Is Nothing Then
                    Return "無資料"
                Else
                    Return memo
                End If
            End Get
        End Property

        Public ReadOnly Property GetPropose() As String
            Get
                If propose Is Nothing Then
                    Return "無資料"
                Else
                    Return propose
                End If
            End Get
        End Property

#End Region

#Region "重要變數宣告 "
        ''' <summary>
        ''' Each stays Nothing when Init cannot read its column.
        ''' </summary>
        Private name As String
        Private id As String
        Private reason As String
        Private propose As String
        Private memo As String
#End Region
    End Class

    ''' <summary>
    ''' CSV File Parser
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
Public Class ParseDataUploadFile

        ''' <summary>
        ''' Each call replaces m_Array with a new list. On any exception the error is logged under
        ''' uploadfile and False is returned, but records read before the failure remain in m_Array.
        ''' </summary>
        Public Overridable Function Load(ByVal file As Stream) As Boolean

            Try
                ' Encoding.Default is the system's ANSI code page, so text saved in a different
                ' encoding will not decode as written.
                Dim sr As StreamReader = New StreamReader(file, System.Text.Encoding.Default)
                Dim doc As CsvReader = New CsvReader(sr, True)
                ' Short records get empty strings for their missing fields instead of raising an
                ' error.
                doc.MissingFieldAction = MissingFieldAction.ReplaceByEmpty
                ' Init array list
                m_Array = New ArrayList

                While doc.ReadNextRecord()
                    m_Array.Add(New DataUploadFileItem(doc))
                End While
            Catch ex As System.Exception
                CronUtility.Log("uploadfile", ex.ToString)
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' The index is zero-based over the records after the header line. An out-of-range index
        ''' throws from the ArrayList.
        ''' </summary>
        Default Public Overridable ReadOnly Property Items(ByVal index As Integer) As DataUploadFileItem
            Get
                Return CType(m_Array(index), DataUploadFileItem)
            End Get
        End Property


        ''' <summary>
        ''' Throws NullReferenceException if Load has not run, because m_Array is only created
        ''' there.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return m_Array.Count
            End Get
        End Property

        ''' <summary>
        ''' Nothing until Load runs.
        ''' </summary>
        Protected m_Array As ArrayList
    End Class
End Namespace
