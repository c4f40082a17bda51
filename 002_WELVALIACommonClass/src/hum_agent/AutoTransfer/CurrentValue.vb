' Tracks who currently holds an item during an agent-transfer walk, together with every uid the
' walk has visited, so callers can stop before revisiting one.
Namespace hum_agent.AutoTransfer

    Public Class CurrentValue
        ''' <summary>
        ''' Holds every uid passed to SetUid, including the first, in order; Contains checks against
        ''' it.
        ''' </summary>
        Private m_List As New ArrayList()
        Private m_CurrentUid As Integer
        Private m_CurrentType As SignType = SignType.Normal
        Private m_HaveSetUid As Boolean = False

        ''' <summary>
        ''' 現在 UID (原來的傳承人uid, 之後將代理人的 uid 置入)
        ''' </summary>
        Public ReadOnly Property CurrentUid() As Integer
            Get
                Return m_CurrentUid
            End Get
        End Property

        Public ReadOnly Property CurrentType() As SignType
            Get
                Return m_CurrentType
            End Get
        End Property

        Public ReadOnly Property HaveSetUid() As Boolean
            Get
                Return m_HaveSetUid
            End Get
        End Property

        ''' <summary>
        ''' Does not check for repeats; callers test Contains first.
        ''' </summary>
        Public Sub SetUid(ByVal uid As Integer, ByVal signType As SignType)
            m_HaveSetUid = True
            m_CurrentUid = uid
            m_CurrentType = signType
            m_List.Add(uid)
        End Sub

        Public Function Contains(ByVal uid As Integer) As Boolean
            Return m_List.Contains(uid)
        End Function

    End Class
End Namespace
