' Maps overtime note origins 1, 2 and 3 to processors for Zenlator records through a single
' GetObject override.
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.humanly
Namespace CardLog
Public Class OvrecordMethodTemplateZenlator : Inherits OvrecordMethodTemplateBase

    Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub

    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        Dim ua As Integer
        Select Case origin
            Case 1

                ' Card-free is tested before Isvacation, so a card-free holiday gets
                ' OvrecordProcessor3 and the holiday processor only sees records that need
                ' clocking. Workdays get the generic OvrecordProcessor2, with no hours threshold.
                If IfCardFreeVal Then
                    Return (New OvrecordProcessor3(Wkrecord, ClasssetVal))
                ElseIf HumanlyUtility.Isvacation(Wkrecord.Uid, Wkrecord.Day) Then
                    Return New OvrecordProcessorHoliday(Wkrecord, ClasssetVal)
                Else
                    Return (New OvrecordProcessor2(Wkrecord, ClasssetVal))
                End If
            Case 2
                ' Origin 2 ignores both the card-free flag and the holiday lookup.
                Return (New OvrecordProcessor4(Wkrecord, ClasssetVal))
            ' Origin 3 is accepted here as well as 1 and 2. It goes straight to the Zenlator
            ' holiday calculator without any attendance checks.
            Case 3 ' 例假日加班計算，分別計算加班時間
                Return (New OvrecordProcessorHolidayZenlator(Wkrecord, ClasssetVal))
        End Select
    End Function


End Class
End Namespace
