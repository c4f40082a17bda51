' Stores one overtime record and doubles the granted minutes when the record's source unit is
' listed in an application setting. Update passes the record's Addat and From through CheckAddat,
' and every other value goes to the stored procedure unchanged.
Imports WELVALIA.CommonClass.Db
Namespace CardLog
Public Class UpdateOvrecord_Water
    Inherits UpdateOvrecordBase
    ''' <summary>
    ''' Holds the Overtime.SpOvertimeLaw application setting as a pipe-separated list of unit
    ''' values. It is read again on each access.
    ''' </summary>
    Private Shared ReadOnly Property Mode() As String
        Get
            Return Param.Current.Application("Overtime.SpOvertimeLaw")
        End Get
    End Property

    Public Overrides Function Update(ByVal obj As HumNoteOvertime) As Integer
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.CardLog.UpdateOvrecordVelsarix_1]"
        db.CommandType = System.Data.CommandType.StoredProcedure
        db.ParametersAdd("@__noteid", obj.Noteid)
        db.ParametersAdd("@__addin", obj.InDatetimeObject.ToString)
        db.ParametersAdd("@__addout", obj.OutDatetimeObject.ToString)
        db.ParametersAdd("@__addinseat", obj.InDatetimeObject.Seat)
        db.ParametersAdd("@__addoutseat", obj.OutDatetimeObject.Seat)
        db.ParametersAdd("@__addt", obj.Addt)
        db.ParametersAdd("@__addat", CheckAddat(obj.Addat, obj.From))
        db.ParametersAdd("@__addmt", obj.Addmt)
        Return db.ExecuteNonQuery

    End Function

    Protected Overridable Function CheckAddat(ByVal value As Integer, ByVal origin As Integer) As Integer
        ' Example: a setting of "3|7" with origin 7 and value 120 returns 240. With no match, or
        ' with an empty setting, the value is returned unchanged.
        Dim items As Array = Split(UpdateOvrecord_Water.Mode, "|")
        For i As Integer = 0 To items.Length - 1
            If items(i) = origin Then Return (value * 2)
        Next
        Return value
    End Function
End Class
End Namespace
