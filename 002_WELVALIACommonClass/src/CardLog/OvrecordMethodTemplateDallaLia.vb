' Chooses an overtime calculator for each note origin, for records handled through the three-card
' base. Only GetObject is overridden. Its origin-1 branch builds DallaLia-specific holiday and
' workday processors, while origin 2 goes to the shared OvrecordProcessor4.
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.Utility
Namespace CardLog
''' <summary>
''' DallaLia inherits the three-card base, and its workday calculator is the three-card variant.
''' </summary>
Public Class OvrecordMethodTemplateDallaLia : Inherits OvrecordMethodTemplateBase3Card

    Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub

    ''' <summary>
    ''' The card-free flag wins over the holiday lookup: a card-free record returns
    ''' OvrecordProcessor3 without calling Isvacation. Any origin other than 1 or 2 throws, and the
    ''' message carries the origin.
    ''' </summary>
    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        Dim ua As Integer
        If Param.Current.IsDebug Then
            EZFn.DeBugWrite("DallaLia Ovrecord Processor : " & origin)
        End If
        Select Case origin
            Case 1
                If IfCardFreeVal Then
                    Return (New OvrecordProcessor3(Wkrecord, ClasssetVal))
                Else
                    ' A non-holiday that needs clocking always uses OvrecordProcessor23CardDallaLia,
                    ' with no hours check.
                    If humanly.HumanlyUtility.Isvacation(Wkrecord.Uid, Wkrecord.Day) Then
                        Return New OvrecordProcessorHolidayDallaLia(Wkrecord, ClasssetVal)
                    Else
                        Return (New OvrecordProcessor23CardDallaLia(Wkrecord, ClasssetVal))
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
