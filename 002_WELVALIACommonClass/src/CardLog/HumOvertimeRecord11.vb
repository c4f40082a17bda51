' Recalculates the overtime records for one employee and day by matching overtime notes against
' that day's work record. UpdateOvrecord works out the card-free status and the class set when
' they are not given, builds the template subclass named by the
' CardLogProcessor.OvrecordMethodTemplate setting, and calls Calculate. The base constructor loads
' the work record, and only when it has data does ProcessStart collect the notes inside the
' widened sign window. Calculate then asks GetObject for a processor for each note's origin and
' runs its ProcessTemplate; the subclasses change only the routing in GetObject.
Imports System.DirectoryServices


Namespace CardLog

''' <summary>
''' APC特規　
''' </summary>
''' <remarks></remarks>
Public Class OvrecordMethodTemplateDALDARA
    Inherits OvrecordMethodTemplateBase
    ''' <summary>
    ''' Card notes go to the FENREVO holiday processor when the card is free, when the day is a
    ''' vacation day, or when out-punch minutes reach WorkMinutes. The first match wins, and any
    ''' other card note goes to OvrecordProcessor2DALDARA.
    ''' </summary>
    Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As hum_classset.HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub
    ''' <summary>
    ''' Unlike the base, the out-punch test compares Outps with WorkMinutes rather than Aminps plus
    ''' Pminps, and Isvacation is called without its third argument.
    ''' </summary>
    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase

        If Param.Current.IsDebug Then Utility.EZFn.Write("DALDARA Ovrecord Processor : " & origin)
        Select Case origin
            Case CardOrigin.Card
                '放無卡的流程 Ovrecord OK 有卡的跟無卡的代碼一樣 沒關係
                If Me.IfCardFreeVal Then
                    Return New OvrecordProcessorHolidayFENREVO(Me.Wkrecord, Me.ClasssetVal)
                ElseIf humanly.HumanlyUtility.Isvacation(Me.Wkrecord.Uid, Me.Wkrecord.Day) Then
                    Return New OvrecordProcessorHolidayFENREVO(Me.Wkrecord, Me.ClasssetVal)
                ElseIf Me.Wkrecord.Outps >= Me.ClasssetVal.ClassSetObj.WorkMinutes Then
                    Return New OvrecordProcessorHolidayFENREVO(Me.Wkrecord, Me.ClasssetVal)
                Else
                    Return New OvrecordProcessor2DALDARA(Me.Wkrecord, Me.ClasssetVal)
                End If
            Case CardOrigin.Other
                Return New OvrecordProcessor4(Me.Wkrecord, Me.ClasssetVal)
            Case Else
                Throw New Exception("no origin: " & origin)
        End Select
    End Function

End Class
Public Class OvrecordMethodTemplateBase
    ''' <summary>
    ''' Class set for the day, passed unchanged to every processor.
    ''' </summary>
    Protected ClasssetVal As hum_classset.HumClasssetStructWrap
    Protected IfCardFreeVal As Boolean
    Protected Wkrecord As hum_wkrecord.HumWkrecordStruct
    ''' <summary>
    ''' Notes keyed by humnt_id; ProcessStart fills it during construction and Calculate reads it.
    ''' </summary>
    Protected OvertimeHash As New Dictionary(Of Integer, HumNoteOvertime)
    ''' <summary>
    ''' Caches resolved types by setting value; only the type is cached, and a new template is built
    ''' on every call.
    ''' </summary>
    Private Shared MethodTypeDictionary As New Dictionary(Of String, Type)
    Private Shared ReadOnly Property MethodName() As String
        Get
            Return CStr(Param.Current.Application("CardLogProcessor.OvrecordMethodTemplate"))
        End Get
    End Property
    ''' <summary>
    ''' The named type must be in the WELVALIA.CommonClass.CardLog namespace and have a public
    ''' constructor taking (Integer, Date, HumClasssetStructWrap, Boolean); the setting may also
    ''' name this base class. An unknown name throws, which UpdateOvrecord reports as False.
    ''' </summary>
    Private Shared ReadOnly Property GetInstance(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As hum_classset.HumClasssetStructWrap, ByVal ifCardFree As Boolean) As OvrecordMethodTemplateBase
        Get
            If Not MethodTypeDictionary.ContainsKey(MethodName) Then
                MethodTypeDictionary.Add(MethodName, Type.GetType("WELVALIA.CommonClass.CardLog." & MethodName, True))
            End If
            Dim paramAry() As Object = New Object() {uid, dated, classSet, ifCardFree}
            Return CType(Activator.CreateInstance(MethodTypeDictionary(MethodName), paramAry), OvrecordMethodTemplateBase)
        End Get
    End Property
    ''' <summary>
    ''' Any exception from building the template or from Calculate is written to the debug and cron
    ''' logs and turned into False; notes processed before the failure keep their results.
    ''' </summary>
    Public Shared Function UpdateOvrecord(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As hum_classset.HumClasssetStructWrap, ByVal ifCardFree As Boolean) As Boolean
        Try
            GetInstance(uid, dated, classSet, ifCardFree).Calculate()
        Catch ex As Exception
            Utility.EZFn.DeBugWrite("OvrecordMethodTemplateBase.UpdateOvrecord() fail uid=" & uid & " dated=" & dated)
            Utility.EZFn.DeBugWrite("exception:" & ex.ToString)
            WELVALIA.CommonClass.Cron.CronUtility.Log("OvrecordMethodTemplateBase.UpdateOvrecord()", "OvrecordMethodTemplateBase.UpdateOvrecord() fail uid=" & uid & " dated=" & dated)
            WELVALIA.CommonClass.Cron.CronUtility.Log("OvrecordMethodTemplateBase.UpdateOvrecord()", "exception:" & ex.ToString)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Card-free status comes from the employee's card number on that day.
    ''' </summary>
    Public Shared Function UpdateOvrecord(ByVal uid As Integer, ByVal dated As Date) As Boolean
        Return UpdateOvrecord(uid, dated, New Cardnum(humanly.HumanlyUtility.GetCardnum(uid, dated)).IfCardFree)
    End Function
    ''' <summary>
    ''' The class set is looked up for the day and wrapped with the same date.
    ''' </summary>
    Public Shared Function UpdateOvrecord(ByVal uid As Integer, ByVal dated As Date, ByVal ifCardFree As Boolean) As Boolean
        Return UpdateOvrecord(uid, dated, New hum_classset.HumClasssetStructWrap(hum_classset.HumClasssetSingleton.GetHumClassset(uid, dated), dated), ifCardFree)
    End Function

    ''' <summary>
    ''' ProcessStart runs inside this constructor, before any subclass constructor body executes, so
    ''' an override must not rely on state a subclass sets there. With no work-record data no notes
    ''' are loaded, and Calculate has nothing to do.
    ''' </summary>
    Public Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As hum_classset.HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        Me.ClasssetVal = classSet
        Me.IfCardFreeVal = ifCardFree
        Me.Wkrecord = New hum_wkrecord.HumWkrecordStruct(uid, dated)
        If Me.Wkrecord.HaveData Then ProcessStart()
    End Sub
    Protected Overridable Sub ProcessStart()
        ' 取得符合條件的加班單
        Dim signst, signet As Date
        Dim classScheduleObj As New hum_classset.ClasssetSchedule(Me.Wkrecord.Uid, Me.ClasssetVal)

        ' The window runs from the sign start moved earlier by AminpsPlusMinutes to the sign end
        ' moved later by PminpsPlusMinutes. Example: sign times 08:00 to 17:00 with 60 and 240
        ' extra minutes query notes from 07:00 to 21:00.
        signst = Me.ClasssetVal.SignstartDatetime.AddMinutes(-classScheduleObj.AminpsPlusMinutes)

        signet = Me.ClasssetVal.SignendDatetime.AddMinutes(classScheduleObj.PminpsPlusMinutes)
        ' 將日常加班單與輪值加班單結合
        If Param.Current.IsDebug Then
            Utility.EZFn.Write("抓出下面簽核時間內的加班單")
            Utility.EZFn.Write("ClasssetVal.SignstartDatetime:" & signst)
            Utility.EZFn.Write("ClasssetVal.SignendDatetime:" & signet)
            Utility.EZFn.Write("uid:" & Me.Wkrecord.Uid)
        End If
        Dim c As Db.GenericDb = Db.GenericDb.GetDbInstance
        Dim Sql$ = "[WELVALIA.CommonClass.CardLog.OvrecordProcessor_1]"
        c.NewCommand("humanly")
        c.CommandText = Sql
        c.CommandType = CommandType.StoredProcedure
        c.ParametersAdd("@__uid", Me.Wkrecord.Uid)
        c.ParametersAdd("@__sdatetime", signst)
        c.ParametersAdd("@__edatetime", signet)
        Dim dt As DataTable = c.GetDataTable("")

        ' Adds the column that HumNoteOvertime.WkrecordDate reads; Columns.Add with only a name
        ' creates a String column, so the day is stored as text and converted back on read.
        dt.Columns.Add("humwr_date")
        For Each dr As DataRow In dt.Rows
            ' A note returned twice keeps its first row.
            If Me.OvertimeHash.ContainsKey(dr("humnt_id")) Then Continue For
            dr("humwr_date") = Me.Wkrecord.Day
            Me.OvertimeHash.Add(dr("humnt_id"), New HumNoteOvertime(dr))
        Next
    End Sub
    ''' <summary>
    ''' Base routing for card notes: card-free uses OvrecordProcessor3, while a vacation day or an
    ''' Outps of at least Aminps + Pminps uses the holiday processor, and anything else uses
    ''' OvrecordProcessor2. Example: Aminps 240 and Pminps 240 send Outps 480 to the holiday
    ''' processor and 479 to OvrecordProcessor2. Other-origin notes go to OvrecordProcessor4, and an
    ''' unknown origin throws.
    ''' </summary>
    Protected Overridable Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        Select Case origin
            Case CardOrigin.Card
                If Me.IfCardFreeVal Then Return New OvrecordProcessor3(Me.Wkrecord, Me.ClasssetVal)
                If humanly.HumanlyUtility.Isvacation(Me.Wkrecord.Uid, Me.Wkrecord.Day, 0) Then Return New OvrecordProcessorHoliday(Me.Wkrecord, Me.ClasssetVal)
                If Me.Wkrecord.Outps >= Me.ClasssetVal.ClassSetObj.Aminps + Me.ClasssetVal.ClassSetObj.Pminps Then
                    Return New OvrecordProcessorHoliday(Me.Wkrecord, Me.ClasssetVal)
                Else
                    Return New OvrecordProcessor2(Me.Wkrecord, Me.ClasssetVal)
                End If
            Case CardOrigin.Other
                Return New OvrecordProcessor4(Me.Wkrecord, Me.ClasssetVal)
            Case Else
                Throw New Exception("no origin: " & origin)
        End Select
    End Function
    ''' <summary>
    ''' Each note gets a fresh processor chosen by its own Origin. An origin that GetObject rejects
    ''' throws out of the loop, leaving later notes unprocessed and making UpdateOvrecord return
    ''' False.
    ''' </summary>
    Protected Overridable Function Calculate() As Boolean
        For Each noteid As Integer In Me.OvertimeHash.Keys
            Utility.EZFn.DeBugWrite("NoteId=" & noteid)
            Utility.EZFn.DeBugWrite("Origin=" & Me.OvertimeHash(noteid).Origin)
            Utility.EZFn.DeBugWrite("<br>")
            Dim objHumOvTimerecordProcess As OvrecordProcessorBase = GetObject(Me.OvertimeHash(noteid).Origin)
            objHumOvTimerecordProcess.ProcessTemplate(Me.OvertimeHash(noteid))
        Next
    End Function
End Class

' 類卡分為卡+休
Public Class OvrecordMethodTemplateBase3Card
    Inherits OvrecordMethodTemplateBase
    Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As hum_classset.HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub
    ''' <summary>
    ''' No out-punch threshold here: every card note that is neither card-free nor on a vacation day
    ''' goes to OvrecordProcessor23Card.
    ''' </summary>
    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        Select Case origin
            Case CardOrigin.Card
                If Me.IfCardFreeVal Then Return New OvrecordProcessor3(Me.Wkrecord, Me.ClasssetVal)
                If humanly.HumanlyUtility.Isvacation(Me.Wkrecord.Uid, Me.Wkrecord.Day) Then Return New OvrecordProcessorHoliday(Me.Wkrecord, Me.ClasssetVal)
                Return New OvrecordProcessor23Card(Me.Wkrecord, Me.ClasssetVal)
            Case CardOrigin.Other
                Return New OvrecordProcessor4(Me.Wkrecord, Me.ClasssetVal)
            Case Else
                Throw New Exception("no origin: " & origin)
        End Select
    End Function

   
End Class
' 卡特規
Public Class OvrecordMethodTemplateBase3CardLanroro
    Inherits OvrecordMethodTemplateBase

    Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As hum_classset.HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub

    ''' <summary>
    ''' Same routing as OvrecordMethodTemplateBase3Card, with the Lanroro processor for working
    ''' days.
    ''' </summary>
    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        Select Case origin
            Case CardOrigin.Card
                If Me.IfCardFreeVal Then Return New OvrecordProcessor3(Me.Wkrecord, Me.ClasssetVal)
                If humanly.HumanlyUtility.Isvacation(Me.Wkrecord.Uid, Me.Wkrecord.Day) Then Return New OvrecordProcessorHoliday(Me.Wkrecord, Me.ClasssetVal)
                Return New OvrecordProcessor23CardLanroro(Me.Wkrecord, Me.ClasssetVal)
            Case CardOrigin.Other
                Return New OvrecordProcessor4(Me.Wkrecord, Me.ClasssetVal)
            Case Else
                Throw New Exception("no origin: " & origin)
        End Select
    End Function


End Class

' 修改卡機規則
Public Class OvrecordMethodTemplateBase3CardLORSAREX
    Inherits OvrecordMethodTemplateBase
    Sub New(ByVal uid As Integer, ByVal dated As Date, ByVal classSet As hum_classset.HumClasssetStructWrap, ByVal ifCardFree As Boolean)
        MyBase.New(uid, dated, classSet, ifCardFree)
    End Sub
    ''' <summary>
    ''' Card-free notes go to the same card processor as working days instead of OvrecordProcessor3,
    ''' vacation days use this subclass's own holiday processor, and Other-origin notes use
    ''' OvrecordProcessor3 rather than OvrecordProcessor4. Each choice writes the processor type to
    ''' the debug log.
    ''' </summary>
    Protected Overrides Function GetObject(ByVal origin As Integer) As OvrecordProcessorBase
        Select Case origin
            Case CardOrigin.Card
                If Me.IfCardFreeVal Then
                    Utility.EZFn.DeBugWrite("OvrecordProcessorType=OvrecordProcessor23CardLORSAREX")
                    Return New OvrecordProcessor23CardLORSAREX(Me.Wkrecord, Me.ClasssetVal)
                End If
                If humanly.HumanlyUtility.Isvacation(Me.Wkrecord.Uid, Me.Wkrecord.Day) Then
                    Utility.EZFn.DeBugWrite("OvrecordProcessorType=OvrecordProcessorHolidayLORSAREX")
                    Return New OvrecordProcessorHolidayLORSAREX(Me.Wkrecord, Me.ClasssetVal)
                Else
                    Utility.EZFn.DeBugWrite("OvrecordProcessorType=OvrecordProcessor23CardLORSAREX")
                    Return New OvrecordProcessor23CardLORSAREX(Me.Wkrecord, Me.ClasssetVal)
                End If
            Case CardOrigin.Other

                Utility.EZFn.DeBugWrite("OvrecordProcessorType=OvrecordProcessor3")
                Return New OvrecordProcessor3(Me.Wkrecord, Me.ClasssetVal)
            Case Else
                Utility.EZFn.DeBugWrite("OvrecordProcessorType=no origin")
                Throw New Exception("no origin: " & origin)
        End Select
    End Function
End Class


End Namespace
