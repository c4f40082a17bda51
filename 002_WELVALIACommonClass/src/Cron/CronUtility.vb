' Logging helpers for scheduled jobs. Both write a class name, a message and the local time
' through the same stored procedure on the WELVALIA connection. Log always writes. DebugLog writes
' only when the "Cron.debug" application setting is not "0", and it prefixes the message with the
' IP and MAC addresses that GetServiceMachineInfo gathers through a WMI query.
Imports WELVALIA.CommonClass.Db

Namespace Cron
''' <summary>
''' 排程桌面系統專用的工具集
''' </summary>
''' <remarks></remarks>
Public Class CronUtility
    ''' <summary>
    ''' client server使用的log記錄
    ''' </summary>
    ''' <param name="classname">指請求的程式</param>
    ''' <param name="info">提示訊息</param>
    ''' <remarks></remarks>
    Public Shared Sub Log(ByVal classname As String, ByVal info As String)
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.CronService.CronBase_1]"
        db.ParametersAdd("@__classname", classname)
        db.ParametersAdd("@__info", info)
        ' The timestamp comes from the machine running the job, not from the database server.
        db.ParametersAdd("@__ts", Date.Now)
        db.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' client server使用的log記錄
    ''' </summary>
    ''' <param name="classname">指請求的程式</param>
    ''' <param name="info">提示訊息</param>
    ''' <remarks></remarks>
    Public Shared Sub DebugLog(ByVal classname As String, ByVal info As String)
        ' Any value other than the string "0" lets the entry be written.
        If Param.Current.Application("Cron.debug") = "0" Then Exit Sub
        Dim db As GenericDb
        Dim builder As New Text.StringBuilder
        builder.Append("ServiceMainchineInfo:")
        builder.Append(CronUtility.GetServiceMachineInfo)
        ' The info text follows the address list directly, with no separator.
        builder.Append(info)
        db = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.CronService.CronBase_1]"
        db.ParametersAdd("@__classname", classname)
        db.ParametersAdd("@__info", builder.ToString)
        db.ParametersAdd("@__ts", Date.Now)
        db.ExecuteNonQuery()
    End Sub
    Public Shared Function GetServiceMachineInfo() As String
        Using mc As New System.Management.ManagementObjectSearcher("select * from win32_networkadapterconfiguration")
        Dim mo As System.Management.ManagementObject
        Dim builder As New System.Text.StringBuilder

        Using moc As System.Management.ManagementObjectCollection = mc.Get
        For Each mo In moc
            ' Only adapters with IP enabled are listed. Each adds its first IP address and its MAC
            ' address, and entries are joined with no separator, as in "ip(a)|mac(b)ip(c)|mac(d)".
            If CBool(mo("ipenabled")) Then
                builder.Append("ip(" & mo("ipaddress")(0) & ")|mac(" & mo("macaddress") & ")")
            End If
        Next
        End Using

        Return builder.ToString
        End Using
    End Function
End Class
End Namespace
