Namespace Flow.EdocUtility

    ''' <summary>
    ''' 結案型態定義
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum CloseType
        verify = 0
        approve = 1
        cancel = 2
        reject = 3
        ''' <summary>
        ''' delete is 9, not 4; stored codes rely on these exact numbers.
        ''' </summary>
        delete = 9
    End Enum
    Public Enum InsertHumNoteMode
        NoteOnly = 1
        NoteAndDetail = 0
    End Enum
    Public Enum DeleteHumOvertimeNoteTempMode
        HumOvertimeNoteTemp = 0
        HumOvertimeNoteTempJoin = 1
    End Enum
    Public Enum DeleteHumOverseaNoteTempMode
        HumOverseaNoteTemp = 0
        HumOverseaNoteDetialTemp = 1
    End Enum
    ''' <summary>
    ''' Fail_Action_Tmp and Fail_Commit are both 9, so a stored 9 cannot tell them apart and
    ''' ToString may give either name.
    ''' </summary>
    Public Enum EdocStatus
        Init = -1   '未執行
        Fail = 0    '失敗
        Success = 1     '成功
        Fail_State_Tmp = 2  'Temp state 異常
        Fail_Action_Tmp = 9     'Temp action 異常
        Fail_Uid_Tmp = 10   '行動代理人無法找到對應的帳號，異常
        Fail_Vars_Tmp = 3   '建立 Temp vars 時，異常
        Fail_Instance = 4   '建立 instance 時，異常
        Fail_State = 5  'Temp state 轉換時，異常
        Fail_Vars = 6   'Temp vars 轉換時，異常
        Fail_File = 7   'Temp file 轉換時，異常
        Fail_Exitrecord_Tmp = 8 'Temp exitrecord 處理時，異常
        Fail_Commit = 9
    End Enum

    ''' <summary>
    ''' There is no 4 here. NodeType uses 4 for Final, and 5 means Witness here but Designate there.
    ''' </summary>
    Public Enum StateTypes
        General = 0         ' 一般參與者
        Agent = 1           ' 代理者
        Filler = 2          ' 填單者
        Applicant = 3       ' 申請者
        Witness = 5         ' 証明人
        GeneralReplace = 6  ' 職務代理人
        BusinessUndertaker = 7 ' 承辦人
        BusinessHead = 8    '經辦單位主管
        ProjectChairMan = 9 '專案審查會主委
        Creator = Filler    ' the creator fills the form (EdocMultiRole sets m_Creator as Filler)
        Uid = Applicant     ' the applicant's own uid (EdocMultiRole sets m_Uid as Applicant)
    End Enum
End Namespace

Namespace Flow.EdocUtility.EdocCondiction
    Public Interface OperatorInterface
        Function CheckCondiction(ByVal op1 As Object, ByVal op2 As Object) As Boolean
    End Interface
End Namespace
