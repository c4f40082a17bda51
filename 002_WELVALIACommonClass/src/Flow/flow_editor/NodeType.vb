Namespace Flow.flow_editor
    ''' <summary>
    ''' Values 0 to 3 and 6 to 9 have the same meaning as StateTypes; 4 and 5 do not.
    ''' </summary>
    Public Enum NodeType
        Normal = 0              '一般參與者
        Agent = 1               '代理者(以申請者關卡設定之)
        Filler = 2              '填單者(以申請者關卡設定之)
        Applicant = 3           '申請者
        Final = 4               '結案者
        Designate = 5           '指定關卡
        GeneralReplace = 6      '職務代理人
        BusinessUndertaker = 7  '承辦人
        BusinessHead = 8        '經辦單位主管
        ProjectChairMan = 9     '專案審查會主委
    End Enum
End Namespace
