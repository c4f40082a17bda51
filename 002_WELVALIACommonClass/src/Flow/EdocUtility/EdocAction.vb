Namespace Flow.EdocUtility
    ''' <summary>
    ''' Both methods open a command on the "edoc" connection of a GenericDb instance, call one
    ''' stored procedure and treat a scalar result greater than zero as success. They keep no state
    ''' between calls, and there is no Try block, so a failing database call reaches the caller.
    ''' </summary>
    Public Class EdocAction
        ''--------------------------------------------------------------------------------------------
        '' 编号:WELVALIA.CommonClass.Flow.Edoc.EdocAction_7
        '' 参数：[@__did,@__uid,@__instord,@__fromGroup,@__toGroup]
        Public Shared Function Action_6(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal fromGroup As Integer, ByVal toGroup As Integer, Optional ByVal content As String = "") As Boolean
            ' All six arguments go straight to the procedure, and content is added as an ntext
            ' parameter even when it keeps its empty default.
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("edoc")
            gdb.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocAction_7]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__did", did)
            gdb.ParametersAdd("@__uid", uid)
            gdb.ParametersAdd("@__instord", instord)
            gdb.ParametersAdd("@__fromGroup", fromGroup) ''重签，回到自己，传自己的instord
            gdb.ParametersAdd("@__toGroup", toGroup)     ''回到目标节点
            gdb.ParametersAddNtext("@__content", content)
            If gdb.ExecuteScalar() > 0 Then
                Return True
            End If
            Return False
        End Function
        ''--------------------------------------------------------------------------------------------
        ' ''' 编号:WELVALIA.CommonClass.Flow.Edoc.EdocAction_10
        ' ''' 参数：[@__did,@__uid,@__instord,@__toInstord,@__uidXml,@__isAction10AllowCheck]
        ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''' <summary>
        ''' 流向子流程、本人加签、前加签、后加签
        ''' </summary>
        Public Shared Function Action_10(ByVal did As Integer, ByVal uid As Integer, ByVal instord As Integer, ByVal toInstord As Integer, ByVal uidXml As Utility.XmlParameter, ByVal noticeXml As Utility.XmlParameter, ByVal exeUrlObj As flow_editor.ExeUrlStruct, ByVal content As String, Optional ByVal isAction10AllowCheck As Boolean = True, Optional ByVal apserial As String = "") As Boolean
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            ' An empty apserial selects procedure EdocAction_10. Any other value selects
            ' EdocAction_11, which gets the same eleven parameters plus @__apserial, so a
            ' parameter added to one branch must also be added to the other.
            If apserial = "" Then
                gdb.NewCommand("edoc")
                gdb.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocAction_10]"
                gdb.CommandType = CommandType.StoredProcedure
                gdb.ParametersAdd("@__did", did)
                gdb.ParametersAdd("@__uid", uid)
                gdb.ParametersAdd("@__instord", instord)
                gdb.ParametersAdd("@__toInstord", toInstord)     ''回到目标节点

                gdb.ParametersAdd("@__content", content)

                ' Both XmlParameter objects are sent as their inner XML text, so neither argument
                ' may be Nothing.
                gdb.ParametersAddNtext("@__uidXml", uidXml.InnerXml)
                gdb.ParametersAddNtext("@__noticeXml", noticeXml.InnerXml)
                ' The flag travels as the lowercase string "true" or "false", not as a bit value.
                gdb.ParametersAdd("@__isAction10AllowCheck", isAction10AllowCheck.ToString.ToLower)
                gdb.ParametersAdd("@__exeUrlObjText", exeUrlObj.Text)
                gdb.ParametersAdd("@__exeUrlObjUrl", exeUrlObj.Url)
                gdb.ParametersAdd("@__exeUrlObjGetValue", exeUrlObj.GetValue)
            Else
                gdb.NewCommand("edoc")
                gdb.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.EdocAction_11]"
                gdb.CommandType = CommandType.StoredProcedure
                gdb.ParametersAdd("@__did", did)
                gdb.ParametersAdd("@__uid", uid)
                gdb.ParametersAdd("@__instord", instord)
                gdb.ParametersAdd("@__toInstord", toInstord)     ''回到目标节点

                gdb.ParametersAdd("@__content", content)

                gdb.ParametersAddNtext("@__uidXml", uidXml.InnerXml)
                gdb.ParametersAddNtext("@__noticeXml", noticeXml.InnerXml)
                gdb.ParametersAdd("@__isAction10AllowCheck", isAction10AllowCheck.ToString.ToLower)
                gdb.ParametersAdd("@__exeUrlObjText", exeUrlObj.Text)
                gdb.ParametersAdd("@__exeUrlObjUrl", exeUrlObj.Url)
                gdb.ParametersAdd("@__exeUrlObjGetValue", exeUrlObj.GetValue)

                gdb.ParametersAdd("@__apserial", apserial)
            End If

            ' The notice below is sent only after the procedure reports a result above zero, so a
            ' failed action never triggers it.
            If gdb.ExecuteScalar() > 0 Then
                ' A notice is sent only when the target node comes before the current one. With
                ' instord 5, toInstord 3 notifies node 3, while toInstord 5 or 7 sends nothing.
                If toInstord < instord Then
                    '会签的申请发送流程提醒。。
                    WELVALIA.CommonClass.Flow.EdocUtility.EnterNotice.Notice(did, toInstord)
                End If
                Return True
            End If
            Return False
        End Function
    End Class
End Namespace
