' Reads a whole on-duty upload CSV into a list of OnDutyDataUploadFileItem objects, which callers
' reach by index and through Count.
Imports LumenWorks.Framework.IO.Csv
Imports System.IO
Imports System.Text
Imports WELVALIA.CommonClass.Utility

Namespace data_transfer.OnDutyDataUploadUnit
    <Serializable()> _
Public Class ParseOnDutyDataUploadFile
        Protected m_Array As ArrayList

        ''' <summary>
        ''' Load
        ''' </summary>
        ''' <returns>True成功  False 失敗</returns>
        ''' <remarks></remarks>
        Public Overridable Function Load(ByVal file As Stream) As Boolean
            Dim csv As CsvReader

            Try
                ' The first row is taken as the header, which is what lets each item read columns
                ' by name; text is decoded with the system default code page.
                csv = New CsvReader(New StreamReader(file, Encoding.Default), True)
                csv.MissingFieldAction = MissingFieldAction.ReplaceByEmpty

                ' The list is filled only on the first call; later calls on the same instance read
                ' nothing and return True. Count and the indexer need Load to have run first,
                ' because the list is Nothing until then.
                If m_Array Is Nothing Then
                    m_Array = New ArrayList
                    csv.MoveTo(0)
                    While csv.ReadNextRecord()
                        m_Array.Add(New OnDutyDataUploadFileItem(csv))
                    End While
                End If

            Catch exp As Exception
                ' A bad row stops the loop: the rows read before it stay in the list, the error is
                ' logged, and Load returns False.
                EZFn.Write(exp.ToString())
                Return False
            End Try

            Return True
        End Function

        Default Public Overridable ReadOnly Property Items(ByVal index As Integer) As OnDutyDataUploadFileItem
            Get
                Return CType(m_Array(index), OnDutyDataUploadFileItem)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Array.Count
            End Get
        End Property

    End Class
End Namespace
