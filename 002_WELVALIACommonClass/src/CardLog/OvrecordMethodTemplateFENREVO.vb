' Chooses the overtime calculator for one record, sending card-free days, holidays and some
' full-hour workdays to OvrecordProcessorHolidayFENREVO. GetObject checks them in that order. Only
' the full-hour branch calls IsNotAway, which queries hum_notedetail and can send that day to
' OvrecordProcessor2FENREVO instead.
Imports WELVALIA.CommonClass.Db, WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.Utility
Namespace CardLog
''' <summary>
''' FENREVO treats card-free days and holidays alike. A full-hour day counts as a holiday only when
''' IsNotAway finds no matching note.
''' </summary>
Public Class OvrecordMethodTemplateFENREVO : Inherits OvrecordMethodTemplateBase

    Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub


    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        Dim ua As Integer
        If Param.Current.IsDebug Then
            EZFn.Write("FENREVO Ovrecord Processor : " & origin)
        End If

        Select Case origin
            Case 1
                If IfCardFreeVal Then
                    Return New OvrecordProcessorHolidayFENREVO(Wkrecord, ClasssetVal)
                Else
                    If HumanlyUtility.Isvacation(Wkrecord.Uid, Wkrecord.Day) Then
                        Return New OvrecordProcessorHolidayFENREVO(Wkrecord, ClasssetVal)
                    ElseIf Wkrecord.Outps >= ClasssetVal.ClassSetObj.WorkMinutes Or Wkrecord.Outps >= (ClasssetVal.ClassSetObj.Ntaminps + ClasssetVal.ClassSetObj.Ntpminps) Then
                        If IsNotAway(Wkrecord.Uid, Wkrecord.Day) Then
                            Return New OvrecordProcessorHolidayFENREVO(Wkrecord, ClasssetVal)
                        Else
                            Return (New OvrecordProcessor2FENREVO(Wkrecord, ClasssetVal))
                        End If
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

    ''' <summary>
    ''' Returns False when at least one hum_notedetail row matches the user, the exact date,
    ''' humnd_vaid 5 and a humnd_verify of 0, 1, 4 or 5, and returns True otherwise. The values go
    ''' in as command parameters, and only the row count is read, never the row contents.
    ''' </summary>
    Private Function IsNotAway(ByVal uid As Integer, ByVal iday As Date) As Boolean

        Dim gdb As GenericDb = GenericDb.GetDbInstance
        gdb.NewCommand("humanly")
        gdb.CommandText = "select * from hum_notedetail where humnd_vaid = 5 and humnd_verify in (0,1,4,5) and humnd_uid = @uid and humnd_date = @iday"
        gdb.CommandType = CommandType.Text
        gdb.ParametersAdd("@uid", uid)
        gdb.ParametersAdd("@iday", iday)
        Dim dt As DataTable = gdb.GetDataTable("")
        If dt.Rows.Count > 0 Then
            Return False ' i am away today
        Else
            Return True
        End If

    End Function
End Class
End Namespace
