Namespace dayoff
''' <summary>
''' Field holder for one leave note. The initial values match what Initialize sets.
''' </summary>
Public Class HumNoteStruct

    Public id As Integer = 0 		    'Id
    '请假表头
    Public fid As Integer = 0 		    '表头Id
    Public uid As Integer = 0 		    '用户Id
    Public sd As Date      			    '起始日期
    Public ed As Date  				    '结束日期
    Public sdatetime As Date  		    '开始时间
    Public edatetime As Date   		    '结束时间
    Public vaid As Integer = 0          '假别
    Public st As String = "" 			'起始时间
    Public et As String = "" 			'截止时间
    Public total As Integer = 0 		'合计时间
    Public verify As Integer = 0 		'性质
    Public allow As Double = 0.0 		'可休假时间
    Public oagent As Integer = 0 		'原来的代理
    Public agent As Integer = 0 		'当前的代理
    Public reason As String = "" 		'事由
    Public place As String = "" 		'地点
    Public memo As String = "" 		    '备注
    Public ask As String = "" 		    '询问
    Public limitdate As String = "" 	'截止审批日期
    Public from As Integer = 0  		'来源
    Public origin As Integer = 0 		'原来的Id
    Public money As Integer = 0 		'时间效益
    Public special As String = "" 		'特殊理由
    Public flag As Integer = 0 		    '状态
    Public agent_act As String = "" 	'代理行为
    Public haveflow As String = "" 	    '曾经有流程
    Public filluid As Integer = 0 		'填写人
    Public filltime As Date             '填写时间
    Public admin As Integer = 0       '所属管理员
    Public isoversea As Integer = 0         '是否是境外出差
    Public vacationtype As Integer = 0
    Public vacationdesc As String = ""
    Public gochina As Integer = 0

    '请假填写人所代表的员工部门是否与调休转入时所选择的员工部门一致
    'ps:长假通常使用带薪假兑换,病假或带薪假通常在同一个部门使用
    Public SupportDepid As String = ""  '转入部门depid，层级正确
    Public ProjectId As Integer = 0  '项目编号

    ''' <summary>
    ''' Starts as an empty root element, not an empty string.
    ''' </summary>
    Public userestXML As String = "<root></root>"
    ''' <summary>
    ''' Minutes in a working day; 480 is 8 hours. Initialize resets it to the same value.
    ''' </summary>
    Public dayMins As Integer = 480
    Public guid As String = ""
    Public awayAttend As Integer = 0

    ''' <summary>
    ''' Leaves id, sd, ed, sdatetime, edatetime, filltime, vacationtype, vacationdesc, gochina,
    ''' ProjectId and guid unchanged, so those keep any earlier values.
    ''' </summary>
    Public Sub Initialize()

        fid = 0 		    '表头Id
        uid = 0 		    '用户Id

        vaid = 0
        st = "" 			'起始时间
        et = "" 			'截止时间
        total = 0 		'合计时间
        verify = 0 		'性质
        allow = 0.0 		'可休假时间
        oagent = 0 		'原来的代理
        agent = 0 		'当前的代理
        reason = "" 		'事由
        place = "" 		'地点
        memo = "" 		    '备注
        ask = "" 		    '询问
        limitdate = "" 	'截止审批日期
        from = 0  		'来源
        origin = 0 		'原来的Id
        money = 0 		'时间效益
        special = "" 		'特殊理由
        flag = 0 		    '状态
        agent_act = "" 	'代理行为
        haveflow = "" 	    '曾经有流程
        filluid = 0 		'填写人
        admin = 0

        isoversea = 0

        SupportDepid = ""  '转入部门depid，层级正确

        userestXML = "<root></root>"
        dayMins = 480
        awayAttend = 0
    End Sub
End Class
End Namespace
