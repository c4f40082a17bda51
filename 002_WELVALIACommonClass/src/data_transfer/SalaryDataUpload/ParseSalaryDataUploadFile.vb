' Reads a salary upload CSV into a list of SalaryDataUploadFileItem objects, reachable by index
' and through Count, and passes the same seven type and code arguments to every item.
Imports LumenWorks.Framework.IO.Csv
Imports System.IO
Imports System.Text
Imports WELVALIA.CommonClass.Utility

Namespace data_transfer.SalaryDataUpload
    <Serializable()> _
Public Class ParseSalaryDataUploadFile
        Protected m_Array As ArrayList

        ''' <summary>
        ''' Load
        ''' </summary>
        ''' <returns>True成功  False 失敗</returns>
        ''' <remarks></remarks>
        Public Overridable Function Load(ByVal file As Stream, ByVal idtype As String, ByVal salarytype As String, ByVal protype As String, ByVal managetype As String, ByVal pointtype As String, ByVal paytype As String, ByVal crkcode As String) As Boolean
            Dim csv As CsvReader

            Try
                Dim sr As New StreamReader(file, Encoding.Default)
                '標題
                sr.ReadLine()
                ' The first line is read and dropped before the CsvReader is built, so the file
                ' has a title line and its second line is taken as the column header.
                csv = New CsvReader(sr, True)
                csv.MissingFieldAction = MissingFieldAction.ReplaceByEmpty

                ' Filled only on the first call; a later Load on the same instance ignores its
                ' arguments and returns True. Count and the indexer need a Load first, because the
                ' list is Nothing until then.
                If m_Array Is Nothing Then
                    m_Array = New ArrayList
                    While csv.ReadNextRecord()
                        m_Array.Add(New SalaryDataUploadFileItem(csv, idtype, salarytype, protype, managetype, pointtype, paytype, crkcode))
                    End While
                End If
            Catch exp As Exception
                ' A failing row ends the load: the earlier rows are kept, the error is logged, and
                ' Load returns False.
                EZFn.Write(exp.ToString())
                Return False
            End Try

            Return True
        End Function

        Default Public Overridable ReadOnly Property Items(ByVal index As Integer) As SalaryDataUploadFileItem
            Get
                Return CType(m_Array(index), SalaryDataUploadFileItem)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Array.Count
            End Get
        End Property
    End Class
End Namespace
