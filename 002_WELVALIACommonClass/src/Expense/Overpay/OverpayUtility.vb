' Runs three stored procedures on the "humanly" connection for overpay groups (insert, print and
' verify update) and reads a setting that turns automatic checking on. Each call takes a fresh db
' instance, opens a new command, sets the procedure name and parameters, and returns the
' ExecuteScalar result. InsertOverpayGroup takes its scalar fields from an OverpayGroupStruct and
' the detail rows as XML text.
Namespace Expense.Overpay
Public Class OverpayUtility

    ''' <summary>
    ''' True only when the application setting Expense.AutoCheckOverpay is exactly the string "1";
    ''' any other value gives False.
    ''' </summary>
    Public Shared ReadOnly Property AutoCheck() As Boolean
        Get
            If CommonClass.Param.Current.Application("Expense.AutoCheckOverpay") = "1" Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public Shared Function InsertOverpayGroup(ByVal overpayStruct As OverpayGroupStruct, ByVal xml As Utility.XmlParameter) As Int32
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.Expense.Overpay.OverpayUtility_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__uid", overpayStruct.Uid)
        db.ParametersAdd("@__sdatetime", overpayStruct.Sdatetime)
        db.ParametersAdd("@__edatetime", overpayStruct.Edatetime)
        db.ParametersAdd("@__vdate", overpayStruct.Vdate)
        db.ParametersAdd("@__verify", overpayStruct.Verify)
        db.ParametersAdd("@__totalMoney", overpayStruct.TotalMoney)
        ' InnerXml sends the whole document content as a single ntext value.
        db.ParametersAddNtext("@__xml", xml.InnerXml)
        ' The scalar result is converted implicitly to the Int32 return type.
        Return db.ExecuteScalar
    End Function

    Public Shared Function PrintOverpayGroup(ByVal id As Int32) As Int32
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.Expense.Overpay.OverpayUtility_2]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__id", id)
        Return db.ExecuteScalar
    End Function

    Public Shared Function UpdateVerify(ByVal id As Int32, ByVal verify As Int32) As Boolean
        Dim db As Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.Expense.Overpay.OverpayUtility_3]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__id", id)
        db.ParametersAdd("@__verify", verify)
        ' The scalar result is converted to Boolean by VB rules: nonzero gives True, zero gives
        ' False.
        Return db.ExecuteScalar
    End Function
End Class
End Namespace
