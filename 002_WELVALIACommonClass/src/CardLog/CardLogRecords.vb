' Wraps a card-log DataTable so that rows can be read by index as CardLogRecord values exposing
' sign time, door id, duty code, IP and mode. The indexer repoints one shared CardLogRecord at the
' requested row instead of creating a new record, so a record obtained earlier changes when the
' indexer is used again.
Imports System.Data
Namespace CardLog
    Public Class CardLogRecords
        Dim Data As DataTable
        Public Sub New(ByVal dt As DataTable)
            Data = dt

        End Sub
        ''' <summary>
        ''' Copy needed values out before indexing again. An index outside the table fails in
        ''' Data.Rows.
        ''' </summary>
        Default ReadOnly Property Items(ByVal index As Integer) As CardLogRecord
            Get
                If Not CurrentIndex = index Then
                    Record.SetRow(Data.Rows(index))
                End If
                Return Record
            End Get
        End Property
        Private Record As New CardLogRecord
        Private CurrentIndex As Integer = -1
        Public Class CardLogRecord
            Private RowVal As DataRow
            Public Sub SetRow(ByVal row As DataRow)
                RowVal = row
            End Sub
            ''' <summary>
            ''' Each property converts the column value implicitly, so a DBNull or a non-convertible
            ''' value throws when read.
            ''' </summary>
            Public ReadOnly Property SignTime() As Date
                Get
                    Return RowVal.Item("crdcl_signtime")
                End Get
            End Property
            Public ReadOnly Property DoorId() As Integer
                Get
                    Return RowVal.Item("crddr_id")
                End Get
            End Property
            Public ReadOnly Property DutyCode() As String
                Get
                    Return RowVal.Item("crdcl_dutycode")
                End Get
            End Property
            Public ReadOnly Property IP() As String
                Get
                    Return RowVal.Item("crdcl_ip")
                End Get
            End Property
            Public ReadOnly Property Mode() As Integer
                Get
                    Return RowVal.Item("mode")
                End Get
            End Property

        End Class
        Public ReadOnly Property Count() As Integer
            Get
                Return Data.Rows.Count
            End Get
        End Property
    End Class
End Namespace
