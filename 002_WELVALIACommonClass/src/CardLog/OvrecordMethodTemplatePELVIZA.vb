' Selects the overtime processor for one record by note origin through the GetObject override, and
' logs the runtime type name on every call.
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility
Namespace CardLog
''' <summary>
''' Routing matches BRATAREX: holidays and full-hour days share OvrecordProcessorHoliday, and only
''' shorter days use OvrecordProcessor2PELVIZA.
''' </summary>
Public Class OvrecordMethodTemplatePELVIZA : Inherits OvrecordMethodTemplateBase


    Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub

    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        ' Me.GetType reports the runtime type, so a subclass of this template would log its own
        ' name here.
        EZFn.DeBugWrite("TypeName=" & Me.GetType.Namespace & "." & Me.GetType.Name)

        Dim ua As Integer
        Select Case origin
            Case 1
                ' Card-free records skip both the holiday lookup and the hours check.
                If IfCardFreeVal Then
                    Return (New OvrecordProcessor3(Wkrecord, ClasssetVal))
                Else
                    If HumanlyUtility.Isvacation(Wkrecord.Uid, Wkrecord.Day) Then
                        Return New OvrecordProcessorHoliday(Wkrecord, ClasssetVal)
                    ElseIf Wkrecord.Outps >= (ClasssetVal.ClassSetObj.Aminps + ClasssetVal.ClassSetObj.Pminps) Then
                        Return New OvrecordProcessorHoliday(Wkrecord, ClasssetVal)
                    Else
                        Return (New OvrecordProcessor2PELVIZA(Wkrecord, ClasssetVal))
                    End If
                End If


            Case 2
                Return (New OvrecordProcessor4(Wkrecord, ClasssetVal))
            Case Else
                Throw New Exception("no origin: " & origin)
        End Select
    End Function


End Class
End Namespace
