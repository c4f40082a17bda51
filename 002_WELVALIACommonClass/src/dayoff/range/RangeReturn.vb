' Result holder for a leave range check, plus a shared lookup that turns numeric result codes into
' message text. A check fills Flag, Pass, Information and TotalHourInfo on a new instance. Message
' reads a code-to-name table from the database once per process and serves every later call from
' that table.
Imports WELVALIA.CommonClass.Db

Namespace dayoff.range

    Public Class RangeReturn
        Public m_flag As Integer
        Public Pass As Boolean
        Public Information As String
        Public m_totalHourInfo As String
        Private Shared __ht As Hashtable
        Private Shared ReadOnly __htLock As New Object

        Public Property Flag() As Integer
            Get
                Return m_flag
            End Get
            Set(ByVal value As Integer)
                m_flag = value
            End Set
        End Property

        Public Property TotalHourInfo() As String
            Get
                Return m_totalHourInfo
            End Get
            Set(ByVal value As String)
                m_totalHourInfo = value
            End Set
        End Property

        ''' <summary>
        ''' Names for the Flag codes, the same numbers other checks set as literals (13 over the
        ''' limit, 14 no rule, 50 over the limit but still saved, ...). Message(Flag) gives the text.
        ''' </summary>
        Public Enum Flags
            PASS = 1
            BaseTimeError = 5
            ZeroMins = 7
            LessThanMinimumMins = 8
            OverBeforeDays = 9
            Overlimit = 13
            RuleLost = 14
            WithoutReference = 15
            OutOfRange = 17
            Formatfail = 19
            InvalidRelation = 20
            WithoutReferenceNote = 21
            InvalidReferenceNote = 22
            Shortage = 50
        End Enum

        ''' <summary>
        ''' Starts with Flag 0, which is not one of Flags, and with Pass False, so a result counts
        ''' as failed until a check sets it.
        ''' </summary>
        Public Sub New()
            Flag = 0
            Pass = False
            Information = ""
        End Sub

        Public Shared ReadOnly Property Message(ByVal index As Integer) As String
            Get
                ' Double-checked lock: the outer test skips locking once the table is loaded, and
                ' the inner test stops a thread that waited for the lock from loading the table a
                ' second time.
                If __ht Is Nothing Then
                    SyncLock __htLock
                        If __ht Is Nothing Then
                            Dim ht As New Hashtable
                            Dim gd As GenericDb = GenericDb.GetDbInstance()
                            gd.NewCommand("humanly")
                            gd.CommandText = "[WELVALIA.CommonClass.dayoff.range.RangeReturn_1]"
                            gd.CommandType = CommandType.StoredProcedure
                            Dim dt As DataTable = gd.GetDataTable("")
                            For Each dr As DataRow In dt.Rows
                                ' Hashtable.Add throws on a duplicate humrs_code. The exception
                                ' leaves __ht unset, so the next call retries the load.
                                ht.Add(dr("humrs_code"), dr("humrs_name"))
                            Next
                            ' The table is published only after it is complete, so readers outside
                            ' the lock never see a half-filled map.
                            __ht = ht
                        End If
                    End SyncLock
                End If

                ' Keys are the boxed database values and index is a boxed Integer, so a match
                ' needs humrs_code to come back as Int32. Example: Message(13) gives the stored
                ' name for 13, while Message(99) with no row gives "Error code 99 not defined!".
                If Not __ht.ContainsKey(index) Then
                    Return "Error code " & index & " not defined!"
                Else
                    Return __ht(index)
                End If
            End Get
        End Property
    End Class
End Namespace
