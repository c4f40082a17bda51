' Reads a CSV stream whose first row holds column names into a list of OilDataNode records, one
' per data row, and returns them by index as typed nodes. Load fills the inherited m_Array and the
' default Items property casts its entries back, so Items can only be used after Load has built
' the list. Each node keeps the plate, amount, price and a combined transaction date-time as
' trimmed strings. When an optional column can't be read, its value becomes an empty string.
Imports System.Text
Imports System.IO
Imports WELVALIA.CommonClass.Utility
Imports LumenWorks.Framework.IO.Csv


Namespace data_process.OilDataImport

    <Serializable()> _
    Public Class OilDataImportBase
        Inherits CommonClass.data_process.BatchTranDeptBase.BatchTranDeptBase

        ''' <summary>
        ''' The list is built only when m_Array is Nothing. A second call reads nothing from the
        ''' stream and still returns True. On an exception the error is logged and False is
        ''' returned, and m_Array is left as it was before the call.
        ''' </summary>
        Public Overridable Shadows Function Load(ByVal file As Stream) As Boolean
            Try
                ' Passing True makes the reader treat the first record as a header, which is what
                ' lets each node look up fields by column name. The text is decoded with the
                ' system's default code page.
                Dim doc As New CsvReader(New StreamReader(file, System.Text.Encoding.Default), True)
                ' A row with fewer fields than the header yields empty strings for the missing
                ' fields instead of raising an error.
                doc.MissingFieldAction = LumenWorks.Framework.IO.Csv.MissingFieldAction.ReplaceByEmpty
                If m_Array Is Nothing Then
                    Dim list As New ArrayList
                    While doc.ReadNextRecord()
                        list.Add(New OilDataNode(doc))
                    End While
                    m_Array = list
                End If
            Catch ex As Exception
                Write(ex.ToString())
                Return False
            End Try
            Return True
        End Function

        Default Public Overridable Shadows ReadOnly Property Items(ByVal index As Integer) As OilDataNode
            Get
                ' The index is the zero-based position among data rows, so the first row after the
                ' header is 0.
                Return CType(m_Array(index), OilDataNode)
            End Get
        End Property

    End Class


    <Serializable()> _
    Public Class OilDataNode

        Private PlateNoValue As String
        Private LiterValue As String
        Private PriceValue As String
        Private DateValue As String

        Public Sub New(ByVal doc As CsvReader)
            Init(doc)
        End Sub

        Protected Sub Init(ByVal doc As CsvReader)

            ' CarNum has no guard: if the column is absent, the exception reaches Load, which
            ' returns False for the whole batch.
            PlateNoValue = doc("CarNum").Trim()
            Try
                LiterValue = doc("Amount").Trim()
            Catch ex As Exception
                LiterValue = string.Empty
            End Try

            Try
                PriceValue = doc("Price").Trim()
            Catch ex As Exception
                ' Of the optional columns, only a price failure is logged.
                Write(ex.ToString)
                PriceValue = string.Empty
            End Try


            Try
                ' TransTime is padded to six digits, so 93351 becomes 093351. Any failure in
                ' parsing the date or the time leaves Dates empty.
                DateValue = ProcessDatetime(doc("TransDate"), doc("TransTime").ToString.PadLeft(6, "0"))
            Catch ex As Exception
                DateValue = String.Empty
            End Try

        End Sub

        Protected Function ProcessDatetime(ByVal dates As String, ByVal times As String) As String
            ' dates = 20101001 times = 093351
            Dim ddt As DateTime = DateTime.ParseExact(dates, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
            ' Mid is 1-based, so for 093351 the three slices are 09, 33 and 51, which become hour,
            ' minute and second.
            Dim ndt As New DateTime(ddt.Year, ddt.Month, ddt.Day, Integer.Parse(Mid(times, 1, 2)), Integer.Parse(Mid(times, 3, 2)), Integer.Parse(Mid(times, 5, 2)))
            ' No format is given, so the text follows the current culture of the machine.
            Return ndt.ToString()

        End Function

        Public ReadOnly Property PlateNo() As String
            Get
                Return PlateNoValue
            End Get
        End Property

        Public ReadOnly Property Liter() As String
            Get
                Return LiterValue
            End Get
        End Property

        Public ReadOnly Property Price() As String
            Get
                Return PriceValue
            End Get
        End Property

        Public ReadOnly Property Dates() As String
            Get
                Return DateValue
            End Get
        End Property


    End Class

End Namespace
