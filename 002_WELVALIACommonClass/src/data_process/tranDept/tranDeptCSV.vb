' Reads a CSV stream with a header row, using the system default encoding, and adds one
' CSVDeptNode per record to the inherited arr. Missing fields read as empty.
Imports Microsoft.VisualBasic
Imports System.IO
Imports LumenWorks.Framework.IO.Csv

Namespace data_process.tranDept
Public Class tranDeptCSV
    Inherits tranDeptBase
    Public Overrides Function Load(ByVal file As Stream) As Boolean
        Try
            Dim csv As New CsvReader(New StreamReader(file, System.Text.Encoding.Default), True)
            csv.MissingFieldAction = MissingFieldAction.ReplaceByEmpty
            ' When arr already exists, Load adds nothing and still returns True. An exception
            ' part-way through returns False and leaves arr partly filled.
            If arr Is Nothing Then

                arr = New ArrayList()

                While csv.ReadNextRecord()
                    arr.Add(New CSVDeptNode(csv))
                End While
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
End Namespace
