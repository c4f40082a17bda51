' Reads a CSV stream with a header row into RestdayNode records held in the inherited m_Array, and
' serves them by zero-based index as typed nodes. Each node keeps six trimmed string fields. Only
' idno is required: if that column can't be read, the exception stops Load, which then returns
' False. The other five columns fall back to empty strings without logging. The values are never
' parsed, so turning them into numbers or dates is left to callers.
Imports System.Text
Imports System.IO
Imports WELVALIA.CommonClass.Utility
Imports LumenWorks.Framework.IO.Csv


Namespace data_process.RestdayImport

    <Serializable()> _
    Public Class RestdayImportBase
        Inherits CommonClass.data_process.BatchTranDeptBase.BatchTranDeptBase

        ''' <summary>
        ''' This works like the oil import: it builds only once, and on failure it logs, returns
        ''' False and keeps no records.
        ''' </summary>
        Public Overridable Shadows Function Load(ByVal file As Stream) As Boolean
            Try
                Dim doc As New CsvReader(New StreamReader(file, System.Text.Encoding.Default), True)
                doc.MissingFieldAction = LumenWorks.Framework.IO.Csv.MissingFieldAction.ReplaceByEmpty
                If m_Array Is Nothing Then
                    Dim list As New ArrayList
                    While doc.ReadNextRecord()
                        ' Records are added in file order, so a row's position in the list is its
                        ' Items index.
                        list.Add(New RestdayNode(doc))
                    End While
                    m_Array = list
                End If
            Catch ex As Exception
                Write(ex.ToString())
                Return False
            End Try
            Return True
        End Function

        Default Public Overridable Shadows ReadOnly Property Items(ByVal index As Integer) As RestdayNode
            Get
                ' Index 0 is the first data row after the header.
                Return CType(m_Array(index), RestdayNode)
            End Get
        End Property


    End Class

    <Serializable()> _
    Public Class RestdayNode

        Private IdNoValue As String
        Private Day2Value As String
        Private Day1Value As String
        Private DaysValue As String
        Private PlandayValue As String
        Private UsePayValue As String

        Public Sub New(ByVal doc As CsvReader)
            Init(doc)
        End Sub

        Protected Sub Init(ByVal doc As CsvReader)
            ' If idno is absent, this throws out of the constructor, and Load returns False for
            ' the whole file.
            IdNoValue = doc("idno").Trim()
            Try
                ' Each optional column has its own Try, so one unreadable column doesn't blank the
                ' others.
                Day2Value = doc("day2").Trim()
            Catch ex As Exception
                Day2Value = String.Empty
            End Try
            Try
                Day1Value = doc("day1").Trim()
            Catch ex As Exception
                Day1Value = String.Empty
            End Try

            Try
                Me.DaysValue = doc("days").Trim()
            Catch ex As Exception
                DaysValue = String.Empty
            End Try

            Try
                PlandayValue = doc("planday").Trim()
            Catch ex As Exception
                PlandayValue = String.Empty
            End Try

            Try
                UsePayValue = doc("usepay").Trim()
            Catch ex As Exception
                UsePayValue = String.Empty
            End Try
        End Sub

        Public ReadOnly Property IdNo() As String
            Get
                Return IdNoValue
            End Get
        End Property

        Public ReadOnly Property Day2() As String
            Get
                Return Day2Value
            End Get
        End Property

        Public ReadOnly Property Day1() As String
            Get
                Return Day1Value
            End Get
        End Property

        Public ReadOnly Property Days() As String
            Get
                Return DaysValue
            End Get
        End Property

        Public ReadOnly Property Planday() As String
            Get
                Return PlandayValue
            End Get
        End Property

        Public ReadOnly Property Usepay() As String
            Get
                Return UsePayValue
            End Get
        End Property


    End Class

End Namespace
