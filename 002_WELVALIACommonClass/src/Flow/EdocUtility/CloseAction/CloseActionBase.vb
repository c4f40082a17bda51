' Runs the close-time work of an e-document flow. Execute first calls the organization-wide hook
' from CloseActionCustomBase, then uses reflection to build the flow's own subclass from its
' PatternAction and runs it. Each subclass is chosen per document id, needs a constructor taking
' that id, and has ActionId set before its Action runs. Action runs on a new thread unless the
' debug flag is set, and failures are logged rather than thrown to the caller.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.hum_user
Imports WELVALIA.CommonClass.Registration
Imports WELVALIA.CommonClass.CardLog
Imports WELVALIA.CommonClass.WebService.YM

Namespace Flow.EdocUtility.CloseAction

    Public MustInherit Class CloseActionBase

        Protected m_Did As Integer

        ''' <summary>
        ''' Builds the class named by the pattern and passes did as the only constructor argument.
        ''' An empty Assembly resolves the name with Type.GetType; otherwise the type comes from the
        ''' loaded assembly. Any failure, such as a missing type or no matching constructor, is
        ''' logged and yields Nothing.
        ''' </summary>
        Public Shared Function GetInstance(ByVal obj As PatternAction, ByVal did As Integer) As CloseActionBase
            Dim args() As Object

            ReDim args(0)
            args(0) = did

            Try
                If obj.Assembly = "" Then
                    Return CType(Activator.CreateInstance(System.Type.GetType(obj.ClassName, True), args), CloseActionBase)
                Else
                    Return CType(Activator.CreateInstance(System.Reflection.Assembly.Load(obj.Assembly).GetType(obj.ClassName, True), args), CloseActionBase)
                End If
            Catch ex As Exception
                CronUtility.Log("CloseActionBase.GetInstance()", ex.ToString)
            End Try

            Return Nothing
        End Function

        Public Shared Function GetInstance(ByVal did As Integer) As CloseActionBase
            Dim obj As PatternAction = PatternAction.GetInstance(did)
            Return GetInstance(obj, did)
        End Function

        Public Shared Sub Execute(ByVal did As Integer, ByVal actionId As Integer)
            ' A failing hook is only logged, so the flow's own action still runs afterwards.
            Try
                CloseActionCustomBase.GetInstance().Action(did, actionId)
            Catch ex As Exception
                CronUtility.Log("CloseActionCustomBase.GetInstance()", ex.ToString)
            End Try

            Dim obj As CloseActionBase = GetInstance(did)
            If obj Is Nothing Then Return

            obj.ActionId = actionId

            ' Outside debug, Execute returns before Action finishes. ActionTemplate's catch keeps
            ' an exception on that thread from escaping unhandled.
            If Param.Current.IsDebug Then
                obj.ActionTemplate()
            Else
                Dim t As New System.Threading.Thread(AddressOf obj.ActionTemplate)
                t.Start()
            End If

        End Sub

        ''' <summary>
        ''' Runs the stored procedure for m_Did and returns its scalar as the owner's Integer id;
        ''' CloseActionVac uses it.
        ''' </summary>
        Protected Function GetFlowOwner() As Integer
            Dim DB As GenericDb = GenericDb.GetDbInstance
            DB.NewCommand("edoc")
            DB.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.CloseAction.CloseActionBase_2]"
            DB.CommandType = CommandType.StoredProcedure
            DB.ParametersAdd("@__did", m_Did)

            Return DB.ExecuteScalar
        End Function

        Sub New(ByVal did As Integer)
            m_Did = did
        End Sub

        Private m_ActionId As Integer = 0
        Public Property ActionId() As Integer
            Get
                Return m_ActionId
            End Get
            Set(ByVal Value As Integer)
                m_ActionId = Value
            End Set
        End Property

        Public Sub ActionTemplate()
            Try
                Action()
            Catch ex As Exception
                CronUtility.Log(Me.GetType.FullName, ex.ToString)
            End Try
        End Sub

        Protected MustOverride Sub Action()
    End Class
End Namespace
