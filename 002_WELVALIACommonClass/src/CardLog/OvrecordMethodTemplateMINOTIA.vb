' Maps each note origin to an overtime processor through the single GetObject override. The
' constructor only forwards its arguments to the base.
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility
Namespace CardLog
''' <summary>
''' MINOTIA uses the FENREVO calculators for both holidays and workdays, with no hours check.
''' </summary>
Public Class OvrecordMethodTemplateMINOTIA : Inherits OvrecordMethodTemplateBase

    Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub


    ''' <summary>
    ''' Card-free is checked first and yields the generic OvrecordProcessor3, so FENREVO processors
    ''' are built only for records that need clocking. Isvacation then splits holidays from
    ''' workdays, and origins other than 1 and 2 throw. The debug line is written only when
    ''' Param.Current.IsDebug is set.
    ''' </summary>
    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        Dim ua As Integer
        If Param.Current.IsDebug Then
            EZFn.Write("MINOTIA Ovrecord Processor : " & origin)
        End If


        Select Case origin
            Case 1
                If IfCardFreeVal Then
                    Return (New OvrecordProcessor3(Wkrecord, ClasssetVal))
                Else
                    If HumanlyUtility.Isvacation(Wkrecord.Uid, Wkrecord.Day) Then
                        Return New OvrecordProcessorHolidayFENREVO(Wkrecord, ClasssetVal)
                    Else
                        Return (New OvrecordProcessor2FENREVO(Wkrecord, ClasssetVal))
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
