' Loads one row from the CPABT02M table by ID and exposes its B02POINT column. The constructor
' runs the query at once, on a SqlClient connection whose string comes from the "p2k" app setting.
' If no row matches or the query throws, the object is still created, and B02POINT reads as an
' empty string.
Imports System.Configuration
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Param

Namespace CPA.CPABT
    Public Class CPAClassUserData
        Private RowValue As DataRow

        Public ReadOnly Property B02POINT() As String
            Get
                ' RowValue stays Nothing both when no row matched and when the query threw, so
                ' this branch covers both cases.
                If RowValue IsNot Nothing Then
                    Return RowValue.Item("B02POINT")
                Else
                    Return String.Empty
                End If
            End Get
        End Property


        Public Sub New(ByVal id As String)
            NewId(id)
        End Sub
        Private Sub NewId(ByVal id As String)
            Dim db As GenericDb
            Dim dt As New DataTable

            db = GenericDb.GetDbInstance(Global.WELVALIA.CommonClass.Db.DbType.SqlClient, ConfigurationManager.AppSettings.Get("p2k"))
            db.NewCommand("CPA")
            db.CommandType = CommandType.Text
            Dim str As New System.Text.StringBuilder
            str.Append("select * ")
            str.Append("from CPA.dbo.CPABT02M ")
            str.Append("where B02IDNO = @__id")
            db.CommandText = str.ToString()
            db.ParametersAdd("@__id", id)

            Try
                dt = db.GetDataTable("")
                If dt.Rows.Count > 0 Then
                    ' Only the first row is kept if several rows share the same B02IDNO.
                    RowValue = dt.Rows(0)
                End If
            Catch ex As Exception
                Exit Sub
            End Try
        End Sub

    End Class
End Namespace
