' Picks the overtime calculator for one attendance record by note origin. GetObject is the only
' override. Each processor it builds receives Wkrecord and ClasssetVal, and the constructor passes
' every argument unchanged to the base.
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility
Namespace CardLog
Public Class OvrecordMethodTemplateCPU : Inherits OvrecordMethodTemplateBase

    Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub

    ''' <summary>
    ''' For origin 1 the card-free flag is tested before the holiday lookup, so a card-free holiday
    ''' still gets OvrecordProcessor3. Origin 2 ignores both checks, and any other origin throws
    ''' with the origin in the message.
    ''' </summary>
    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        Dim ua As Integer
        If Param.Current.IsDebug Then
            EZFn.Write("CPU Ovrecord Processor : " & origin)
        End If

        Select Case origin
            Case 1
                If IfCardFreeVal Then
                    Return (New OvrecordProcessor3(Wkrecord, ClasssetVal))
                Else
                    If HumanlyUtility.Isvacation(Wkrecord.Uid, Wkrecord.Day) Then
                        Return New OvrecordProcessorHolidayCPU(Wkrecord, ClasssetVal)
                    Else
                        Return (New OvrecordProcessor2CPU(Wkrecord, ClasssetVal))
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
