' Reads a CSV stream that has a header row into person nodes, one per record, decoding it with the
' system default encoding.
Imports WELVALIA.CommonClass.Utility

Imports LumenWorks.Framework.IO.Csv
Imports System.Text
Imports System.IO

Namespace data_process.tranPerson
    Public Class tranPersonCSV
        Inherits tranPersonBase

        Public Overrides Function Load(ByVal file As Stream) As Boolean
            Try
                Dim csv As CsvReader = New CsvReader(New StreamReader(file, Encoding.Default), True)
                ' Short rows get empty strings for missing fields instead of raising an error.
                csv.MissingFieldAction = MissingFieldAction.ReplaceByEmpty

                ' Records are read only if the list has not been created yet, so a second Load
                ' call leaves the first result in place.
                If arr Is Nothing Then
                    arr = New ArrayList

                    Do While csv.ReadNextRecord
                        arr.Add(New CSVPersonNode(csv))
                    Loop
                End If

            Catch ex As Exception
                EZFn.Write(ex.ToString)
                Return False
            End Try

            Return True
        End Function

    End Class
End Namespace
