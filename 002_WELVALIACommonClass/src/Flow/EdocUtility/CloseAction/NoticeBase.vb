' Provides the data behind close notices, plus two small helpers used around closing. NoticeBase
' loads one row for a document id through a stored procedure in its constructor and exposes that
' row's columns as properties. Subclasses supply the mail template and title. The constructor also
' looks up the document's priority, which RenderPriority turns into a title prefix.
' NotifyReceiverNumStruct decodes a bit mask of who to notify, and PatternAction reads a
' document's close pattern id and assembly name and builds a class name from the id.
Imports Antlr.StringTemplate
Imports WELVALIA.CommonClass.Flow.EdocUtility.SignAction
Imports WELVALIA.CommonClass.Db

Namespace Flow.EdocUtility.CloseAction
    Public MustInherit Class NoticeBase
        Private ActionTypeValue As ActionBase.ActionTypes

        ''' <summary>
        ''' The id is stored before QueryData runs because QueryData reads m_Fid. Priority is
        ''' fetched once here and kept in PriorityVal for RenderPriority.
        ''' </summary>
        Sub New(did As Integer)
            m_Fid = did
            PriorityVal = Priority.GetPriorityByDid(did)

            QueryData
        End Sub

        Public Property ActionType As ActionBase.ActionTypes
            Get
                Return ActionTypeValue
            End Get
            Set(ByVal value As ActionBase.ActionTypes)
                ActionTypeValue = value
            End Set
        End Property

        ''' <summary>
        ''' Holds the first row returned for the document. Every row-backed property below reads it,
        ''' so they can be used only after the constructor has found data.
        ''' </summary>
        Protected m_Row As DataRow

        Protected m_tpl As StringTemplate
        Protected m_tplSigner As StringTemplate


        Protected m_MailTitle As Text.StringBuilder
        Protected m_MailTitleSigner As Text.StringBuilder

        Protected MustOverride ReadOnly Property EmailTemplate As StringTemplate

        Protected MustOverride ReadOnly Property MailTitle As String

        Public ReadOnly Property VacationName As String
            Get
                Return m_Row("vacation_name")
            End Get
        End Property

        Public ReadOnly Property Range As String
            Get
                Return m_Row("range")
            End Get
        End Property

        Public ReadOnly Property Reason As String
            Get
                Return m_Row("reason")
            End Get
        End Property

        Public ReadOnly Property Place As String
            Get
                Return m_Row("place")
            End Get
        End Property

        Public ReadOnly Property CloseType As String
            Get
                Return m_Row("ct_name")
            End Get
        End Property

        Public ReadOnly Property Email As String
            Get
                Return m_Row("email")
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return m_Row("name")
            End Get
        End Property

        Public ReadOnly Property Content As String
            Get
                Dim ret As String = m_Row("fvw_content")
                ' Turns the site-relative download link inside the stored content into an absolute
                ' one. The leading slash is dropped and SystemUrl is put in front, so SystemUrl is
                ' expected to end with a slash. For example, with a SystemUrl ending in "/",
                ' "/WELVALIA/common/tmp_file_download.aspx" becomes that base followed by
                ' "WELVALIA/common/tmp_file_download.aspx". Every occurrence in the content is
                ' replaced.
                ret = ret.Replace("/WELVALIA/common/tmp_file_download.aspx", Param.Current.Application("SystemUrl") & "WELVALIA/common/tmp_file_download.aspx")
                Return ret
            End Get
        End Property

        Protected PriorityVal As Integer
        ''' <summary>
        ''' Returns the priority name in brackets only when EnterNotice.IsRenderPriority is exactly
        ''' "1". Any other value yields an empty string, so callers can put the result in front of a
        ''' title without checking.
        ''' </summary>
        Protected Function RenderPriority() As String
            Dim sb As New Text.StringBuilder

            If Param.Current.Application("EnterNotice.IsRenderPriority") = "1" Then
                sb.Append("[" + Priority.GetPriorityName(PriorityVal) + "]")
            End If

            Return sb.ToString
        End Function

        Protected m_Fid As Integer


        Private Sub QueryData()
            Dim dt As DataTable = GetNoticeData(m_Fid)

            ' When the procedure returns no rows, m_Row stays Nothing and the row-backed
            ' properties cannot be read. When several rows come back, only the first is used.
            If (dt.Rows.Count = 0) Then

            Else
                m_Row = dt.Rows(0)
            End If
        End Sub

        Private Function GetNoticeData(did As Integer) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseNotice_1]"
            db.ParametersAdd("@__did", did)

            Dim dt As DataTable = db.GetDataTable("")
            Return dt
        End Function

        Public ReadOnly Property IsSendAdminMailAtException As Boolean
            Get
                ' True only when the setting is exactly "1". A missing or different value gives
                ' False.
                If Param.Current.Application("CloseNotice.IsSendAdminMailAtException") = "1" Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' Setting Fid after construction does not reload m_Row, which stays the row loaded for the
        ''' original id.
        ''' </summary>
        Public Property Fid As Integer
            Get
                Return m_Fid
            End Get
            Set(ByVal value As Integer)
                m_Fid = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' The listed values are bit flags that combine by addition. For example, 5 = 4 + 1 makes
    ''' IsNotifyApplicant and IsNotifyCurrentInstordSigner true while IsNotifyProgressInstordSigner
    ''' stays false. 6 sets only the two signer flags.
    ''' </summary>
    Public Class NotifyReceiverNumStruct
        '0:不通知任何人
        '1:通知申請人
        '2:通知進度簽核者
        '4:通知當前簽核者

        Private NotifyReceiverNumValue As Integer

        Sub New(notifyReceiverNum As Integer)
            NotifyReceiverNumValue = notifyReceiverNum
        End Sub

        Public Property NotifyReceiverNum As Integer
            Get
                Return NotifyReceiverNumValue
            End Get
            Set(ByVal value As Integer)
                NotifyReceiverNumValue = value
            End Set
        End Property

        Public ReadOnly Property IsNotifyApplicant As Boolean
            Get
                ' Each flag test masks a single bit, so other set bits do not affect it. For
                ' example, 3 And 1 = 1 gives True.
                If (NotifyReceiverNumValue And 1) = 1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public ReadOnly Property IsNotifyProgressInstordSigner As Boolean
            Get
                If (NotifyReceiverNumValue And 2) = 2 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public ReadOnly Property IsNotifyCurrentInstordSigner As Boolean
            Get
                If (NotifyReceiverNumValue And 4) = 4 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
    End Class
    Public Class PatternAction
        Private PatternIdVal As Integer
        Private AssemblyVal As String

        ''' <summary>
        ''' Reads the close pattern row for a document. GetInstance uses the fpa_patternid and
        ''' fpa_assembly columns of the first row.
        ''' </summary>
        Public Shared Function GetPatternid(did As Integer) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")
            db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseActionBase_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__did", did)
            Dim dt As DataTable = db.GetDataTable("")
            Return dt
        End Function

        ''' <summary>
        ''' Returns Nothing when the document has no close pattern row, so callers must check before
        ''' use.
        ''' </summary>
        Public Shared Function GetInstance(did As Integer) As PatternAction
            Dim dt As DataTable = PatternAction.GetPatternid(did)
            If dt.Rows.Count = 0 Then
                Return Nothing
            Else
                Return New PatternAction(dt.Rows(0)("fpa_patternid"), dt.Rows(0)("fpa_assembly"))
            End If
        End Function

        Public ReadOnly Property PatternId As Integer
            Get
                Return PatternIdVal
            End Get
        End Property

        Public ReadOnly Property Assembly As String
            Get
                Return AssemblyVal
            End Get
        End Property

        Public ReadOnly Property ClassName As String
            Get
                ' Appends the pattern id to a fixed prefix. For example, PatternId 12 gives a name
                ' ending in "CloseAction_12".
                Return "WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseAction_" & PatternId.ToString
            End Get
        End Property

        Sub New(patternId As Integer, assembly As String)
            PatternIdVal = patternId
            AssemblyVal = assembly
        End Sub
    End Class
End Namespace
