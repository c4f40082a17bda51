Imports Microsoft.VisualBasic

Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports System.Data
Imports System.Web.HttpContext

Namespace humanly
    Public Class Vacationdesc
        Public Shared Function GetValue(ByVal vdid As Integer) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[CommonClass.humanly.Vacationdesc_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__vdid", vdid)
            Return db.ExecuteScalar()
        End Function


        ''' <summary>
        ''' Integer.Parse throws on empty or non-numeric text.
        ''' </summary>
        Public Shared Function GetValue(ByVal vdid As String) As Integer
            ' Parses the text and delegates to the Integer overload, so "12" and 12 run the same
            ' query; Integer.Parse also accepts surrounding whitespace and a leading sign.
            Return GetValue(Integer.Parse(vdid))

        End Function
        ''' <summary>
        ''' Runs [CommonClass.humanly.Vacationdesc_2] with no parameters and flattens the result
        ''' table into one delimited string of ids.
        ''' </summary>
        Public Shared Function RestVacationVaidList() As String
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[CommonClass.humanly.Vacationdesc_2]"
            db.CommandType = CommandType.StoredProcedure

            ' Returns the humva_id column of every row joined by "|", so callers must split on
            ' that character.
            Dim vdids As String = StringUtility.Datatable2SplitString(db.GetDataTable(""), "|", "humva_id")


            Return vdids
        End Function

    End Class

End Namespace
