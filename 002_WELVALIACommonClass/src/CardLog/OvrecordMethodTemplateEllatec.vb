' Routes each overtime note of an Ellatec record to a calculator by origin. Only GetObject is
' overridden. It writes the chosen processor's name through EZFn.DeBugWrite on every branch,
' whatever Param.Current.IsDebug says.
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.Utility
Namespace CardLog
''' <summary>
''' Ellatec never reads IfCardFreeVal. The card-free case is decided from the record itself, and
''' only after the holiday check.
''' </summary>
Public Class OvrecordMethodTemplateEllatec : Inherits OvrecordMethodTemplateBase

    Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub

    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        Dim ua As Integer
        Select Case origin
            Case 1

                If WELVALIA.CommonClass.humanly.HumanlyUtility.Isvacation(Wkrecord.Uid, Wkrecord.Day) Then
                    EZFn.DeBugWrite("OvrecordProcessorHoliday")
                    Return New OvrecordProcessorHolidayELLATEC(Wkrecord, ClasssetVal)
                ElseIf Wkrecord.Cardnum = 0 And Wkrecord.AmstString = "" Then
                    EZFn.DeBugWrite("OvrecordProcessor3")
                    Return New OvrecordProcessor3Ellatec(Wkrecord, ClasssetVal)
                Else
                    EZFn.DeBugWrite("OvrecordProcessor2")
                    Return (New OvrecordProcessor2_Ellatec(Wkrecord, ClasssetVal))
                End If

            Case 2
                EZFn.DeBugWrite("OvrecordProcessor4")
                Return (New OvrecordProcessor4(Wkrecord, ClasssetVal))
            Case Else
                Throw New Exception("no origin: " & origin)
        End Select
    End Function


End Class
End Namespace
