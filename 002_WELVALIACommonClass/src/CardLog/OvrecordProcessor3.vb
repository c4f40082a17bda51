' Sets the overtime in and out times directly to the application's start and end, without reading
' any card log, attendance or shift data, and always returns True.
Imports WELVALIA.CommonClass.Utility

Namespace CardLog
Public Class OvrecordProcessor3
    Inherits OvrecordProcessorBase
    Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
        MyBase.New(wkrecord, classset)
    End Sub
    Public Overrides Function Process() As Boolean
        EZFn.DeBugWrite("TypeName=" & Me.GetType.Namespace & "." & Me.GetType.Name)
        OverTimeObject.InDatetimeObject.Datetime = OverTimeObject.Sdatetime
        OverTimeObject.OutDatetimeObject.Datetime = OverTimeObject.Edatetime
        Return True
    End Function
End Class
End Namespace
