' Loads one user's card log between two date-times from the dcard connection as soon as it is
' constructed, and reports the earliest and latest sign times. Both properties read the rows in
' the order the procedure returns them. Both return TimeCalculate.NullDateTime when the range
' holds no rows.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility

Namespace CardLog
    Public Class CardLog
        Protected UidValue As Integer
        Protected SdatetimeValue As DateTime
        Protected EdatetimeValue As DateTime
        Protected CardLogDatatable As DataTable = New DataTable
        Sub New(ByVal uid As Integer, ByVal sdt As DateTime, ByVal edt As DateTime)
            UidValue = uid
            SdatetimeValue = sdt
            EdatetimeValue = edt
            Initialize()
        End Sub
        ''' <summary>
        ''' Replaces the table with the query result. Because it is protected, a subclass can change
        ''' the uid or the range fields and call it again to reload.
        ''' </summary>
        Protected Sub Initialize()
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("dcard")
            db.CommandText = "[WELVALIA.CommonClass.CardLog.CardLog_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", UidValue)
            db.ParametersAdd("@__sdt", SdatetimeValue)
            db.ParametersAdd("@__edt", EdatetimeValue)
            CardLogDatatable = db.GetDataTable("")
        End Sub
        ''' <summary>
        ''' The last row is taken as the latest, which holds only when the procedure returns rows
        ''' ordered by crdcl_signtime ascending.
        ''' </summary>
        Public ReadOnly Property LatestDatetime() As DateTime
            Get
                If (CardLogDatatable.Rows.Count() > 0) Then
                    Return CardLogDatatable.Rows(CardLogDatatable.Rows.Count() - 1)("crdcl_signtime")
                End If
                Return TimeCalculate.NullDateTime
            End Get
        End Property
        Public ReadOnly Property EarlestDatetime() As DateTime
            Get
                If (CardLogDatatable.Rows.Count() > 0) Then
                    Return CardLogDatatable.Rows(0)("crdcl_signtime")
                End If
                Return TimeCalculate.NullDateTime
            End Get
        End Property

    End Class
End Namespace
