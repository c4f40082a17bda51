' On close of a cancellation, finds the records this document annuls, reruns each one's own close
' action, then notifies and cleans up. GetAnnul returns rows of humand_did and humand_table.
' Action runs ActionTemplate for each did and sorts the ids into Noteid or Detailid by table.
' ProcessProgressNotice then sends a CancelApplCloseNotice per row unless the config switch is
' "0". Last, ProcessNote passes each collected id list as XML to its own stored procedure.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.CardLog.CardLogUtility
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.Mail
Imports WELVALIA.CommonClass.Flow.EdocUtility.CloseAction
Imports WELVALIA.CommonClass.EDoc.fmUtility
Namespace Flow.EdocUtility.CloseAction
    ''' <summary>
    ''' 取消請假,CloseAction_54 中 1.1   若為平⽇不須還假,
    ''' 假別 “補休,出差,公傷”者需還假
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CloseAction_54
        Inherits CloseActionBase

        Private m_Noteid As UniqueList
        Private m_Detailid As UniqueList

#Region " Constructor "

        Public Sub New(ByVal did As Integer)
            MyBase.New(did)
        End Sub

#End Region

#Region " Public "

        Protected Overrides Sub Action()
            '知會前會簽名
            '找出哪些did 要處理的口頭簽核狀態

            Dim dt As DataTable = GetAnnul()
            For Each dr As DataRow In dt.Rows
                ' GetInstance picks the close-action class for the annulled did, so each annulled
                ' document's own close step runs before any notice or cleanup.
                Dim ct As CloseActionBase = CloseActionBase.GetInstance(dr("humand_did"))
                ct.ActionTemplate()
                ' A table name other than the two known ones, including a null value, is only
                ' logged, and its id goes to neither list.
                Select Case dr("humand_table").ToString()
                    Case "hum_notedetail"
                        Me.Detailid.AddParam(dr("humand_did"))
                        WELVALIA.CommonClass.Utility.EZFn.Write("add detail:" & dr("humand_did"))
                    Case "hum_note"
                        Me.Noteid.AddParam(dr("humand_did"))
                    Case Else
                        WELVALIA.CommonClass.Utility.EZFn.Write("no humand_table")
                End Select
            Next
            '從 117開始是口頭簽核才需要做
            '要知會資料前.先處理撤銷資料
            ProcessProgressNotice(dt)

            '再來把 已經撤銷的口頭簽核資料處理好
            ProcessNote()
        End Sub

        Private Sub ProcessProgressNotice(ByVal dt As DataTable)
            ' Only the exact value "0" skips the notices; any other value sends one notice per
            ' annulled row.
            If Param.Current.Application("Flow.CancelApplProgressNotice") = "0" Then
                '以system config參數(Flow.CancelApplProgressNotice)控制輸出時機是否為[案件撤銷結案] (0:撤銷過程通知既有流程 / 1:撤銷結案)
                Exit Sub '--寄給參與流程會簽者
            End If
            If dt.Rows.Count() = 0 Then
                Exit Sub
            End If
            For Each dr As DataRow In dt.Rows
                ' Each call builds its own notice. An error while loading or rendering escapes
                ' from Notice and aborts Action before ProcessNote runs.
                CancelApplCloseNotice.Notice(dr("humand_did"))
            Next
        End Sub

#End Region


        ''' <summary>
        ''' 口頭簽核狀態為撤銷的 xml 資料
        ''' <list type="bullet">
        ''' <item ><description>初始</description></item>
        ''' <item ><description>1. 對出勤memo hum_note_detail 刪除 is_memo=0</description></item>
        ''' <item ><description>1. 對出勤memo hum_note 刪除 is_memo=1</description></item>
        ''' </list>
        '''
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property Noteid() As UniqueList
            Get
                ' Created on first read, so ProcessNote's Count works even when no row added an
                ' id.
                If m_Noteid Is Nothing Then
                    m_Noteid = New UniqueList
                End If
                Return m_Noteid
            End Get
        End Property
        ''' <summary>
        ''' 口頭簽核狀態為撤銷的 xml 資料 
        ''' <list type="bullet">
        ''' <item ><description>初始</description></item>
        ''' <item ><description>1. 對出勤memo hum_note_detail 刪除 is_memo=0</description></item>
        ''' <item ><description>1. 對出勤memo hum_note 刪除 is_memo=1</description></item>
        ''' </list>
        '''
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property Detailid() As UniqueList
            Get
                If m_Detailid Is Nothing Then
                    m_Detailid = New UniqueList
                End If
                Return m_Detailid
            End Get
        End Property
        '對有撤出的 出勤memo 處理
        Private Sub ProcessNote()
            ' Each procedure runs only when its list holds at least one id. hum_note ids go to
            ' CloseAction_54_2 and hum_notedetail ids go to CloseAction_54_3.
            If Noteid.Count() > 0 Then
                Dim gdb As GenericDb = GenericDb.GetDbInstance()
                gdb.NewCommand("humanly")
                gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseAction_54_2]"
                gdb.CommandType = CommandType.StoredProcedure
                gdb.ParametersAdd("@__xml", Noteid.InnerXml)
                gdb.ExecuteNonQuery()
            End If
            If Detailid.Count() > 0 Then
                Dim gdb As GenericDb = GenericDb.GetDbInstance()
                gdb.NewCommand("humanly")
                gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseAction_54_3]"
                gdb.CommandType = CommandType.StoredProcedure
                gdb.ParametersAdd("@__xml", Detailid.InnerXml)
                gdb.ExecuteNonQuery()
            End If
        End Sub

        ''' <summary>
        ''' Returns the rows for m_Did from CloseAction_54_1 on the "humanly" connection; each row
        ''' must carry humand_did and humand_table.
        ''' </summary>
        Private Function GetAnnul() As DataTable
            Dim gdb As GenericDb = GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseAction_54_1]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__did", m_Did)
            Return gdb.GetDataTable("")
        End Function

    End Class

End Namespace
