' Offers two shared lookups of a flow pattern by its id. Each runs one stored procedure on the
' edoc connection and converts the single scalar it returns.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db

Imports System.Web

Imports WELVALIA.CommonClassLocale


Namespace Flow.EdocUtility
    Public Class FlowPatternUtility
        ''' <summary>
        ''' Returns the pattern's master value by converting the scalar with CInt. No separate check
        ''' is made that the pattern id exists.
        ''' </summary>
        Public Shared Function GetPatternMaster(ByVal patternid As Integer) As Integer
            Dim dbFlow As GenericDb = GenericDb.GetDbInstance
            dbFlow.NewCommand("edoc")
            dbFlow.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowPatternUtility_1]"
            dbFlow.CommandType = CommandType.StoredProcedure
            dbFlow.ParametersAdd("@__patternid", patternid)
            Return CInt(dbFlow.ExecuteScalar())
        End Function

        ''' <summary>
        ''' Same call shape as GetPatternMaster, using a different procedure, with the scalar
        ''' converted by CStr.
        ''' </summary>
        Public Shared Function GetPatternName(ByVal patternid As Integer) As String

            Dim dbFlow As GenericDb = GenericDb.GetDbInstance
            dbFlow.NewCommand("edoc")

            dbFlow.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowPatternUtility_2]"

            dbFlow.CommandType = CommandType.StoredProcedure
            dbFlow.ParametersAdd("@__patternid", patternid)
            Return CStr(dbFlow.ExecuteScalar())

        End Function

    End Class

End Namespace
