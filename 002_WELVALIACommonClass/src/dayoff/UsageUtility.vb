' Static queries that total a user's leave usage by calling stored procedures on the "humanly"
' connection. Each call builds a fresh command, binds the user, the vacation type and either a
' date window or a from value, and reads a single scalar. The vacation type is given either as one
' id or as an XML list of ids. A DBNull scalar is reported as 0 rather than passed on.
' GetApplTempList instead returns a whole table for the user.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Namespace dayoff

    ''' <summary>
    ''' Database usage data
    ''' </summary>
    Public Class UsageUtility

#Region "this method list used time and prepare time"
        ''' <summary>
        ''' Returns the minutes used for one vacation id between sdate and edate. The Object scalar
        ''' is converted to Integer implicitly on return.
        ''' </summary>
        Public Shared Function GetUsedMins(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As Date, ByVal edate As Date) As Integer
            Dim gd As GenericDb = GenericDb.GetDbInstance()
            gd.NewCommand("humanly")
            gd.CommandType = CommandType.StoredProcedure
            gd.CommandText = "[WELVALIA.CommonClass.dayoff.UsageUtiltiy_1]"
            gd.ParametersAdd("@__uid", uid)
            gd.ParametersAdd("@__vaid", vaid)
            gd.ParametersAdd("@__sdate", sdate)
            gd.ParametersAdd("@__edate", edate)
            Dim UsedMinsValue As Object = gd.ExecuteScalar
            ' DBNull is reported as zero usage so that callers can do arithmetic on the result
            ' directly.
            If UsedMinsValue Is DBNull.Value Then
                Return 0
            Else
                Return UsedMinsValue
            End If
        End Function
#End Region

#Region "shift prepareDays vacation_default now"
        ''' <summary>
        ''' Day-based counterpart of GetUsedMins for one vacation id. The scalar goes through CDbl,
        ''' so fractional days such as 0.5 are kept.
        ''' </summary>
        Public Shared Function GetUsedDays(ByVal uid As Integer, ByVal vaid As Integer, ByVal sdate As Date, ByVal edate As Date) As Double
            Dim gd As GenericDb = GenericDb.GetDbInstance()
            gd.NewCommand("humanly")
            gd.CommandType = CommandType.StoredProcedure
            gd.CommandText = "[WELVALIA.CommonClass.dayoff.UsageUtiltiy_2]"
            gd.ParametersAdd("@__uid", uid)
            gd.ParametersAdd("@__vaid", vaid)
            gd.ParametersAdd("@__sdate", sdate)
            gd.ParametersAdd("@__edate", edate)
            ' The parameters are echoed to debug output before the query runs, so they appear even
            ' if the call then fails.
            EZFn.DeBugWrite("uid=" & uid)
            EZFn.DeBugWrite("vaid=" & vaid)
            EZFn.DeBugWrite("sdate=" & sdate)
            EZFn.DeBugWrite("edate=" & edate)
            Dim UsedDaysValue As Object = gd.ExecuteScalar
            If UsedDaysValue Is DBNull.Value Then
                Return 0
            Else
                Return CDbl(UsedDaysValue)
            End If
        End Function

#End Region

#Region "used"
        ''' <summary>
        ''' Overload for several vacation types: the XML's InnerXml is sent as ntext. vaidXml must
        ''' not be Nothing, since InnerXml is read while the command is being built.
        ''' </summary>
        Public Shared Function GetUsedMins(ByVal uid As Integer, ByVal vaidXml As XmlParameter, ByVal sdate As Date, ByVal edate As Date) As Integer
            Dim gd As GenericDb = GenericDb.GetDbInstance()
            gd.NewCommand("humanly")
            gd.CommandType = CommandType.StoredProcedure
            gd.CommandText = "[WELVALIA.CommonClass.dayoff.UsageUtiltiy_3]"
            gd.ParametersAdd("@__uid", uid)
            gd.ParametersAddNtext("@__vaidXml", vaidXml.InnerXml)
            gd.ParametersAdd("@__sdate", sdate)
            gd.ParametersAdd("@__edate", edate)
            Dim UsedMinsValue As Object = gd.ExecuteScalar
            If UsedMinsValue Is DBNull.Value Then
                Return 0
            Else
                Return UsedMinsValue
            End If
        End Function

        ''' <summary>
        ''' Day total for the XML list of vacation types within the window, converted with CDbl.
        ''' </summary>
        Public Shared Function GetUsedDays(ByVal uid As Integer, ByVal vaidXml As XmlParameter, ByVal sdate As Date, ByVal edate As Date) As Double
            Dim gd As GenericDb = GenericDb.GetDbInstance()
            gd.NewCommand("humanly")
            gd.CommandType = CommandType.StoredProcedure
            gd.CommandText = "[WELVALIA.CommonClass.dayoff.UsageUtiltiy_4]"
            gd.ParametersAdd("@__uid", uid)
            gd.ParametersAddNtext("@__vaidXml", vaidXml.InnerXml)
            gd.ParametersAdd("@__sdate", sdate)
            gd.ParametersAdd("@__edate", edate)
            Dim UsedDaysValue As Object = gd.ExecuteScalar
            If UsedDaysValue Is DBNull.Value Then
                Return 0
            Else
                Return CDbl(UsedDaysValue)
            End If
        End Function

#End Region


        ''' <summary>
        ''' Days counted for the XML list of vacation types, filtered by an integer from value
        ''' instead of a date window; DBNull becomes 0.
        ''' </summary>
        Public Shared Function GetReservUsedDays(ByVal uid As Integer, ByVal vaidXml As XmlParameter, ByVal from As Integer) As Double
            Dim gd As GenericDb = GenericDb.GetDbInstance()
            gd.NewCommand("humanly")
            gd.CommandType = CommandType.StoredProcedure
            gd.CommandText = "[WELVALIA.CommonClass.dayoff.UsageUtiltiy_5]"
            gd.ParametersAdd("@__uid", uid)
            gd.ParametersAddNtext("@__vaidXml", vaidXml.InnerXml)
            gd.ParametersAdd("@__from", from)
            Dim UsedDaysValue As Object = gd.ExecuteScalar
            If UsedDaysValue Is DBNull.Value Then
                Return 0
            Else
                Return CDbl(UsedDaysValue)
            End If
        End Function

        ''' <summary>
        ''' Returns the procedure's rows for the user as a table. No empty-value mapping is done
        ''' here, so callers get whatever the table holds, possibly no rows.
        ''' </summary>
        Public Shared Function GetApplTempList(ByVal uid As Integer) As DataTable
            Dim gd As GenericDb = GenericDb.GetDbInstance()
            gd.NewCommand("humanly")
            gd.CommandText = "[WELVALIA.CommonClass.dayoff.UsageUtiltiy_6]"
            gd.CommandType = CommandType.StoredProcedure
            gd.ParametersAdd("@__uid", uid)
            Return gd.GetDataTable("")
        End Function


    End Class
End Namespace
