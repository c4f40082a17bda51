' Holds the ids for moving a flow from an old document id to a new one, and performs the move with
' one stored procedure on the edoc connection. The two document ids are fixed by the constructor.
' The target instance order is set through ToInstord before Action is called.
Namespace Flow.EdocUtility
    Public Class FlowMotify
        Private DidValue As Integer
        Private DidOldValue As Integer
        Private SignerUidValue As Integer
        Private ToInstordValue As Integer
        Private PatternIdValue As Integer

        Public Sub New(ByVal did As Integer, ByVal didOld As Integer)
            DidValue = did
            DidOldValue = didOld
        End Sub

        Public ReadOnly Property Did() As Integer
            Get
                Return DidValue
            End Get
        End Property

        Public ReadOnly Property DidOld() As Integer
            Get
                Return DidOldValue
            End Get
        End Property

        Public Property SignerUid() As Integer
            Get
                Return SignerUidValue
            End Get
            Set(ByVal value As Integer)
                SignerUidValue = value
            End Set
        End Property

        Public Property ToInstord() As Integer
            Get
                Return ToInstordValue
            End Get
            Set(ByVal value As Integer)
                ToInstordValue = value
            End Set
        End Property

        Public Property PatternId() As Integer
            Get
                Return PatternIdValue
            End Get
            Set(ByVal value As Integer)
                PatternIdValue = value
            End Set
        End Property

        ''' <summary>
        ''' Does nothing and returns True when ToInstord is zero or negative; for example, ToInstord
        ''' 0 returns True without touching the database. Otherwise the procedure receives Did,
        ''' DidOld and ToInstord. Only a scalar of exactly 0 gives False, so any other value,
        ''' negative included, gives True.
        ''' </summary>
        Public Function Action() As Boolean

            Dim generic As WELVALIA.CommonClass.Db.GenericDb

            If ToInstord > 0 Then
                generic = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
                generic.NewCommand("edoc")
                generic.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowMotify_1]"

                generic.ParametersAdd("@__did", Me.Did)
                generic.ParametersAdd("@__didOld", Me.DidOld)
                generic.ParametersAdd("@__toInstord", Me.ToInstord)
                generic.CommandType = CommandType.StoredProcedure
                If generic.ExecuteScalar() = 0 Then
                    Return False
                End If
            End If

            Return True
        End Function
    End Class

End Namespace
