' Chooses the overtime calculator for a Valnenex record. Only GetObject is overridden, and each
' processor it creates takes this template's record and class set.
Imports WELVALIA.CommonClass.hum_classset

Namespace CardLog
''' <summary>
''' Overtime routing for Valnenex records. Origin 1 is the attendance-based note, origin 2 always
''' goes to OvrecordProcessor4, and any other origin throws.
''' </summary>
Public Class OvrecordMethodTemplateValnenex : Inherits OvrecordMethodTemplateBase

    Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub


    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        Dim ua As Integer
        Select Case origin
            Case 1
                If IfCardFreeVal Then
                    Return (New OvrecordProcessor3(Wkrecord, ClasssetVal))
                Else
                    ' The card-free check has already returned, so this holiday lookup, called
                    ' with a third argument of 0, runs only for records that need clocking.
                    If WELVALIA.CommonClass.humanly.HumanlyUtility.Isvacation(Wkrecord.Uid, Wkrecord.Day, 0) Then
                        Return New OvrecordProcessorHolidayValnenex(Wkrecord, ClasssetVal)
                    ElseIf Wkrecord.Outps >= (ClasssetVal.ClassSetObj.Aminps + ClasssetVal.ClassSetObj.Pminps) Then
                        Return New OvrecordProcessorHolidayFENREVO(Wkrecord, ClasssetVal)
                    Else
                        Return (New OvrecordProcessor2_Valnenex(Wkrecord, ClasssetVal))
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
