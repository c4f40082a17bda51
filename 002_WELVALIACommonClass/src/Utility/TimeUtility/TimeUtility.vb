Namespace Utility.TimeUtility
    Namespace DataBase
        ''' <summary>
        ''' The format strings sdatetime and edatetime are written in, such as "yyyy-MM-dd
        ''' HH:mm:ss", with a 24-hour clock.
        ''' </summary>
        Public Class TimeFormat
            Public Shared ReadOnly Property DateFormat() As String
                Get
                    Return "yyyy-MM-dd"
                End Get
            End Property

            Public Shared ReadOnly Property TimeFormat() As String
                Get
                    Return "HH:mm:ss"
                End Get
            End Property

            Public Shared ReadOnly Property DateTimeFormat() As String
                Get
                    Return DateFormat + " " + TimeFormat
                End Get
            End Property
        End Class
    End Namespace

    ''' <summary>
    ''' A start and end time tagged with an agent uid. Check is True only when the start is strictly
    ''' before the end, and TimeSegment uses it to drop empty pieces.
    ''' </summary>
    Public Class TimeRange
        Private m_Sdatetime As DateTime
        Private m_Edatetime As DateTime
        Private m_AgentUid As Integer
        Public Overloads Property Sdatetime() As DateTime
            Set(ByVal value As DateTime)
                m_Sdatetime = value
            End Set
            Get
                Return m_Sdatetime
            End Get
        End Property
        Public ReadOnly Property SdatetimeString() As String
            Get
                Return m_Sdatetime.ToString(DataBase.TimeFormat.DateTimeFormat)
            End Get
        End Property
        Public Overloads Property Edatetime() As DateTime
            Set(ByVal value As DateTime)
                m_Edatetime = value
            End Set
            Get
                Return m_Edatetime
            End Get
        End Property
        Public Overloads Property AgentUid() As Integer
            Set(ByVal value As Integer)
                m_AgentUid = value
            End Set
            Get
                Return m_AgentUid
            End Get
        End Property
        Public ReadOnly Property EdatetimeString() As String
            Get
                Return m_Edatetime.ToString(DataBase.TimeFormat.DateTimeFormat)
            End Get
        End Property
        Public Function Check() As Boolean
            If Me.Sdatetime >= Edatetime Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Sub New()

        End Sub

        Public Sub New(ByVal agentUid As Integer, ByVal sdatetime As DateTime, ByVal edatetime As DateTime)
            Me.m_AgentUid = agentUid
            Me.m_Sdatetime = sdatetime
            Me.m_Edatetime = edatetime
        End Sub
    End Class
    ''' <summary>
    ''' Splits its outer range around a cut. m_List only grows, so every DoCut call adds three more
    ''' pieces to any already present.
    ''' </summary>
    Public Class TimeSegment
        Private m_Sdatetime As DateTime
        Private m_Edatetime As DateTime
        Private m_AgentUid As Integer
        Private m_List As New ArrayList
        Public Sub New(ByVal agentUid As Integer, ByVal sdatetime As DateTime, ByVal edatetime As DateTime)
            m_AgentUid = agentUid
            m_Sdatetime = sdatetime
            m_Edatetime = edatetime
        End Sub
        Private Sub AddList(ByVal agentUid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime)
            m_List.Add(New TimeRange(agentUid, sdate, edate))
        End Sub
        ''' <summary>
        ''' For example, segment 08:00–17:00 cut at 10:00–12:00 produces uid -1 from 08:00 to 09:59,
        ''' the agent from 10:00 to 12:00, and uid -1 from 12:01 to 17:00. A cut starting at the
        ''' segment start leaves a first piece ending before it begins, which Check rejects later.
        ''' The method returns True in every case.
        ''' </summary>
        Public Function DoCut(ByVal ptrSdatetime As DateTime, ByVal ptrEdatetime As DateTime) As Boolean
            AddList(-1, m_Sdatetime, ptrSdatetime.AddMinutes(-1))
            AddList(m_AgentUid, ptrSdatetime, ptrEdatetime)
            AddList(-1, ptrEdatetime.AddMinutes(1), m_Edatetime)
            Return True
        End Function
        ''' <summary>
        ''' Emits one entry per piece that passes Check, in list order, calling AddParam before the
        ''' agentUid, sdatetime and edatetime attributes are added.
        ''' </summary>
        Public ReadOnly Property InnerXml() As String
            Get
                Dim Xpar As New XmlParameter("root")
                Dim d As TimeRange
                For Each d In m_List
                    If d.Check Then
                        Xpar.AddParam()
                        Xpar.AddParamValue("agentUid", d.AgentUid, XmlParameterElementMode.Attribute)
                        Xpar.AddParamValue("sdatetime", d.SdatetimeString, XmlParameterElementMode.Attribute)
                        Xpar.AddParamValue("edatetime", d.EdatetimeString, XmlParameterElementMode.Attribute)
                    End If
                Next

                Return Xpar.InnerXml

            End Get
        End Property
    End Class
    ''' <summary>
    ''' Initialize must be called first, because until then Sdate and Edate keep their default
    ''' values.
    ''' </summary>
    Public Class WeekRange
        Private m_Ptr As Integer
        Private m_Sdate As DateTime
        Private m_Edate As DateTime
        Public Overloads ReadOnly Property Sdate() As DateTime
            Get
                Return m_Sdate
            End Get
        End Property

        Public Overloads ReadOnly Property Edate() As DateTime
            Get
                Return m_Edate
            End Get
        End Property
        Public Sub Initialize(Optional ByVal ptr As Integer = 0)
            m_Ptr = ptr
            ProcessSedate()

        End Sub

        Private ReadOnly Property PtrDate() As DateTime
            Get
                Return Date.Today.AddDays(m_Ptr * 7)
            End Get
        End Property

        ''' <summary>
        ''' DayOfWeek counts Sunday as 0, so the week runs Sunday to Saturday. If the pointer date
        ''' is a Wednesday (3), Sdate is 3 days earlier and Edate 3 days later, both at midnight
        ''' because they derive from Date.Today.
        ''' </summary>
        Private Sub ProcessSedate()
            Dim k As DateTime = PtrDate
            Dim s As Integer = k.DayOfWeek
            m_Sdate = k.AddDays(0 - k.DayOfWeek)
            m_Edate = k.AddDays(6 - k.DayOfWeek)
        End Sub
    End Class
End Namespace
