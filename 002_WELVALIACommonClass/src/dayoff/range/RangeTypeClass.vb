' Turns RangeType values into display names, using a table read from the database the first time
' it is needed and then kept in a shared field for the life of the process.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db


Namespace dayoff.range
    Public Class RangeTypeClass
        Public Shared RangeTypeHashtableValue As Hashtable
        ''' <summary>
        ''' Each of the five listed types looks up its Integer value; a missing key gives Nothing,
        ''' and any other type gives an empty string.
        ''' </summary>
        Public Shared Function GetRangeTypeName(ByVal type As RangeType) As String
            Select Case type

                Case RangeType.NoLimit
                    Return GetRangeTypeHashtable()(CInt(RangeType.NoLimit))

                Case RangeType.Year
                    Return GetRangeTypeHashtable()(CInt(RangeType.Year))

                Case RangeType.Month
                    Return GetRangeTypeHashtable()(CInt(RangeType.Month))

                Case RangeType.Season
                    Return GetRangeTypeHashtable()(CInt(RangeType.Season))

                Case RangeType.Day
                    Return GetRangeTypeHashtable()(CInt(RangeType.Day))

                Case Else
                    Return ""

            End Select


        End Function


        Public Shared Function GetRangeTypeHashtable() As Hashtable

            ' No lock guards this cache, so concurrent first calls may each load the table; the
            ' last assignment wins.
            If Not RangeTypeHashtableValue Is Nothing Then
                Return RangeTypeHashtableValue
            End If

            Dim table As New Hashtable

            Dim gd As GenericDb = GenericDb.GetDbInstance()

            gd.NewCommand("humanly")
            gd.CommandType = CommandType.StoredProcedure
            gd.CommandText = "[WELVALIA.CommonClass.dayoff.range.RangeType_1]"

            Dim dt As DataTable = gd.GetDataTable("")

            For Each dr As DataRow In dt.Rows
                ' A duplicate humrt_value makes Add throw, which leaves the cache empty so the
                ' next call retries.
                table.Add(dr("humrt_value"), dr("humrt_name"))
            Next

            RangeTypeHashtableValue = table
            Return table
        End Function

    End Class

End Namespace
