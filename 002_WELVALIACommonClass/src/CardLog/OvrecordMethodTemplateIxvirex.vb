Imports WELVALIA.CommonClass.hum_classset
Namespace CardLog
''' <summary>
''' Ixvirex sends holidays and full-hour days to OvrecordProcessorHoliday. Shorter non-holiday days
''' use OvrecordProcessor3_Ixvirex even though card-free is false.
''' </summary>
Public Class OvrecordMethodTemplateIxvirex : Inherits OvrecordMethodTemplateBase

    ''' <summary>
    ''' Forwards all arguments to the base constructor; the class only changes which processor
    ''' GetObject returns.
    ''' </summary>
    Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub


    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        Dim ua As Integer
        Select Case origin
            Case 1
                ' Checked before the holiday test, so card-free days get OvrecordProcessor3 even
                ' on holidays.
                If IfCardFreeVal Then
                    Return (New OvrecordProcessor3(Wkrecord, ClasssetVal))
                Else
                    ' Isvacation is called with an extra third argument of 0 alongside the user id
                    ' and day.
                    If WELVALIA.CommonClass.humanly.HumanlyUtility.Isvacation(Wkrecord.Uid, Wkrecord.Day, 0) Then
                        Return New OvrecordProcessorHoliday(Wkrecord, ClasssetVal)
                    ElseIf Wkrecord.Outps >= (ClasssetVal.ClassSetObj.Aminps + ClasssetVal.ClassSetObj.Pminps) Then
                        ' Inclusive test: with Aminps 200 and Pminps 300 the threshold is 500, so
                        ' Outps 500 lands here and 499 goes to OvrecordProcessor3_Ixvirex.
                        Return New OvrecordProcessorHoliday(Wkrecord, ClasssetVal)
                    Else
                        Return (New OvrecordProcessor3_Ixvirex(Wkrecord, ClasssetVal))
                    End If
                End If
            ' Origin 2 ignores card-free and holiday status and always returns OvrecordProcessor4.
            Case 2
                Return (New OvrecordProcessor4(Wkrecord, ClasssetVal))
            Case Else
                Throw New Exception("no origin: " & origin)
        End Select
    End Function


End Class
End Namespace
