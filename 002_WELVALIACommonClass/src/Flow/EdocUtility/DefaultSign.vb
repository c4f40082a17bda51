' Applies automatic proxy signing and signer replacement to a document's flow stages, driven by
' the default-sign settings of one user and pattern. Action walks the stored default-sign rows.
' For each stage that currently has a signer, it first performs the proxy step and then the
' replacement step, each driven by DefaultSignDetail rows of its own type. The settings table is
' queried once and cached, and the HaveChangeSigner methods reuse it to report whether any
' replacement is configured.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility

Namespace Flow.EdocUtility
    Public Class DefaultSign
        Private DidValue As Integer
        Private PatternIdValue As Integer
        Private SignedUidValue As Integer

        Public Sub New(patternId As Integer, uid As Integer, Optional did As Integer = 0)
            DidValue = did
            PatternIdValue = patternId
            SignedUidValue = uid
        End Sub

        ''' <summary>
        ''' 自動代理或後續自動換簽最終簽核關卡
        ''' </summary>
        Public Function Action() As Boolean
            ' Rows are processed in table order. The first failing step marks the document through
            ' Action_2 with "fail" and returns False, and the remaining rows are not processed. A
            ' stage whose signed uid is 0 is skipped entirely. Both steps run for the same row,
            ' and each one succeeds without acting when it has no detail rows.
            For Each dr As DataRow In DefaultSignInstordList.Rows
                '代理/換簽
                Dim signedUid = GetSignedUid(DidValue, dr("fdfs_instord"))
                If signedUid > 0 Then
                    '代理
                    If Not DefaultSigner(DidValue, dr("fdfs_instord"), dr("fdfs_id"), signedUid) Then
                        '失敗、停止簽核
                        SignAction.ActionBase.Action_2(DidValue, SignedUidValue, 0, "fail")
                        If Param.Current.IsDebug Then
                            EZFn.Write("---------DefaultSignAction---------")
                            EZFn.Write("fdfs_id=" & dr("fdfs_id").ToString)
                            EZFn.Write("SignedUid=" & GetSignedUid(DidValue, dr("fdfs_instord")))
                            EZFn.Write("fdfs_instord=" & dr("fdfs_instord").ToString)
                        End If
                        Return False
                    End If

                    '換簽
                    If Not ChangeSigner(DidValue, dr("fdfs_instord"), dr("fdfs_id")) Then
                        '失敗、停止簽核
                        SignAction.ActionBase.Action_2(DidValue, SignedUidValue, 0, "fail")
                        If Param.Current.IsDebug Then
                            EZFn.Write("---------ChangeSignAction---------")
                            EZFn.Write("fdfs_id=" & dr("fdfs_id").ToString)
                            EZFn.Write("SignedUid=" & GetSignedUid(DidValue, dr("fdfs_instord")))
                            EZFn.Write("fdfs_instord=" & dr("fdfs_instord").ToString)
                        End If
                        Return False
                    End If
                End If
            Next

            Return True

        End Function

        ''' <summary>
        ''' Cached on first read, so later calls on the same instance reuse the table even if the
        ''' settings change.
        ''' </summary>
        Private DefaultSignInstordListValue As DataTable
        Public ReadOnly Property DefaultSignInstordList As DataTable
            Get
                If DefaultSignInstordListValue Is Nothing Then
                    DefaultSignInstordListValue = GetDefaultSignInstordList()
                End If
                Return DefaultSignInstordListValue
            End Get
        End Property

        Private Function GetDefaultSignInstordList() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")
            db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.DefaultSign_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__fdfs_uid", SignedUidValue)
            ' Uses the pattern's master when GetPatternMaster returns a positive id, otherwise the
            ' pattern itself. For example, pattern 15 with master 8 queries 8, and with master 0
            ' it queries 15. IIf evaluates both branches, so the master lookup runs twice.
            db.ParametersAdd("@__patternId", IIf(FlowPatternUtility.GetPatternMaster(PatternIdValue) > 0, FlowPatternUtility.GetPatternMaster(PatternIdValue), PatternIdValue))

            Return db.GetDataTable("")
        End Function

        ''' <summary>
        ''' Returns fsu_uid from the first row for the stage, or 0 when there is none, which Action
        ''' treats as no current signer.
        ''' </summary>
        Private Function GetSignedUid(did As Integer, instord As Integer) As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")
            db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.DefaultSign_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__did", did)
            db.ParametersAdd("@__instord", instord)
            Dim dt As DataTable = db.GetDataTable("")
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("fsu_uid")
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Builds a root element with one parameter whose value attribute is 1, passed as the
        ''' after-notice argument of Action_10.
        ''' </summary>
        Private ReadOnly Property GetAfterNoticeXML As Utility.XmlParameter
            Get
                Dim p As New Utility.XmlParameter("root")
                p.AddParam()
                p.AddParamValue("value", 1, Utility.XmlParameterElementMode.Attribute)
                Return p
            End Get
        End Property

        Private Function DefaultSigner(did As Integer, instord As Integer, fdfsId As Integer, signedUid As Integer) As Boolean
            Dim dsd As New DefaultSignDetail(fdfsId, DefaultSignDetail.DetailType.DefaltSign)
            Dim dsdList As DataTable = dsd.DefaultSignDetailList

            If dsdList.Rows.Count = 0 Then
                Return True
            End If

            ' Proxy signing moves the stage from instord to instord + 1 on behalf of signedUid,
            ' using the uid parameter built by DefaultSignDetail. The Boolean result of Action_10
            ' becomes this method's result.
            Return EdocAction.Action_10(did, signedUid, instord, instord + 1, dsd.XmlParameterObjectUid, GetAfterNoticeXML, _
                                        New Flow.flow_editor.ExeUrlStruct, "", False, "")
        End Function

        Private Function ChangeSigner(did As Integer, instord As Integer, fdfsId As Integer) As Boolean
            Dim dsd As New DefaultSignDetail(fdfsId, DefaultSignDetail.DetailType.ChangeSign)
            Dim dsdList As DataTable = dsd.DefaultSignDetailList

            If dsdList.Rows.Count = 0 Then
                Return True
            End If

            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")
            db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.DefaultSign_3]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__did", did)
            db.ParametersAdd("@__instord", instord)
            ' Only the first detail row's uid is used as the replacement signer.
            db.ParametersAdd("@__changeUid", dsdList.Rows(0)("fdfsd_uid"))

            ' Success means the procedure returned a scalar greater than 0.
            If db.ExecuteScalar > 0 Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' True as soon as any configured stage has at least one change-sign detail row. The result
        ''' does not depend on the document id.
        ''' </summary>
        Public Function HaveChangeSigner() As Boolean
            For Each dr As DataRow In DefaultSignInstordList.Rows
                Dim dsd As New DefaultSignDetail(dr("fdfs_id"), DefaultSignDetail.DetailType.ChangeSign)
                Dim dsdList As DataTable = dsd.DefaultSignDetailList

                If dsdList.Rows.Count > 0 Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Same test as HaveChangeSigner, limited to rows whose fdfs_instord equals the given
        ''' stage.
        ''' </summary>
        Public Function HaveChangeSignerInstord(instord As Integer) As Boolean
            For Each dr As DataRow In DefaultSignInstordList.Rows
                If dr("fdfs_instord") = instord Then
                    Dim dsd As New DefaultSignDetail(dr("fdfs_id"), DefaultSignDetail.DetailType.ChangeSign)
                    Dim dsdList As DataTable = dsd.DefaultSignDetailList

                    If dsdList.Rows.Count > 0 Then
                        Return True
                    End If
                End If
            Next

            Return False
        End Function
    End Class
End Namespace
