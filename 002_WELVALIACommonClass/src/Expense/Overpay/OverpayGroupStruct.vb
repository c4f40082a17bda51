' Carries one overpay group's fields into InsertOverpayGroup; Vdate starts at the shared null date
' and the numbers at zero.
Namespace Expense.Overpay
Public Class OverpayGroupStruct
    Public Uid As Int32 = 0
    Public Sdatetime As DateTime
    Public Edatetime As DateTime
    Public Vdate As DateTime = Utility.TimeCalculate.NullDateTime
    Public Verify As Int32 = 0
    Public TotalMoney As Int32 = 0

End Class
End Namespace
