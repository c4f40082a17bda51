' Reads leave-note rows from a CSV stream into HumNoteNode objects, checks them in two stages, and
' sends every row with its outcome to a stored procedure. Each node checks its own fields when it
' is built and closes itself on the first failure. TranHumNoteBase then runs database lookups only
' for the nodes still open, and closes those whose employee id or vacation type is not found. Load
' must run before Main, and Main's steps must keep their order because each pass skips the nodes
' closed by the passes before it. A row's final status is its first-stage code if that stage
' failed, and otherwise its database-stage code.
Imports LumenWorks.Framework.IO.Csv

Namespace data_process.TranHumNote

    ''' <summary>
    ''' Holds one CSV record and its validation state. The record is read once in the constructor,
    ''' and afterwards only IsClosed and SecondStatus change.
    ''' </summary>
    Public Class HumNoteNode

        ''' <summary>
        ''' Minutes in one counted day: a day counts as 8 hours, so 480 minutes.
        ''' </summary>
        Private Shared ReadOnly Property DayMins() As Integer
            Get
                Return 8 * 60
            End Get
        End Property

        Private m_Workid, m_Sdatetime, m_Edatetime, m_Days, m_Vacation As String
        Private m_DaysPart() As String = {"0", "0"}    'day and hour
        ''' <summary>
        ''' Once this is true, every later pass in TranHumNoteBase skips the node, so its
        ''' SecondStatus no longer changes.
        ''' </summary>
        Private m_Close As Boolean = False

        ''' <summary>
        ''' Result of the field checks run at construction. It is Ok, or the code of the first check
        ''' that failed.
        ''' </summary>
        Private m_FirstStatus As TranHumNoteErrorCodes = TranHumNoteErrorCodes.Init
        ''' <summary>
        ''' Result of the database stage, set by TranHumNoteBase. It stays Init for nodes that were
        ''' closed in the first stage.
        ''' </summary>
        Private m_SecondStatus As TranHumNoteErrorCodes = TranHumNoteErrorCodes.Init

        Public Sub New(ByVal doc As LumenWorks.Framework.IO.Csv.CsvReader)

            Init(doc)

        End Sub

        ''' <summary>
        ''' Reads the named columns of the reader's current record, so it must be called while the
        ''' reader is on that record. Missing columns arrive as empty strings because Load sets
        ''' MissingFieldAction to ReplaceByEmpty.
        ''' </summary>
        Protected Sub Init(ByVal doc As LumenWorks.Framework.IO.Csv.CsvReader)

            With doc

                m_Workid = .Item("workid")
                m_Sdatetime = .Item("sdatetime")
                m_Edatetime = .Item("edatetime")
                m_Days = .Item("days")
                m_Vacation = .Item("vaid")

            End With

            ' Validation runs at once, so a node is already open or closed when Load adds it to
            ' the list.
            FirstStatusCheck()

        End Sub

        Public Property IsClosed() As Boolean
            Get
                Return m_Close
            End Get
            Set(ByVal value As Boolean)
                m_Close = value
            End Set
        End Property

        Public Function CheckWorkid() As TranHumNoteErrorCodes
            If Workid = "" Then Return TranHumNoteErrorCodes.EmptyUid

            Return TranHumNoteErrorCodes.Ok
        End Function


        Public Function CheckVacation() As TranHumNoteErrorCodes
            If Vacation = "" Then Return TranHumNoteErrorCodes.EmptyVacation

            Return TranHumNoteErrorCodes.Ok
        End Function

        ''' <summary>
        ''' Date.Parse uses the current culture, so the accepted formats depend on the machine, and
        ''' empty text throws and yields SdateError. The parsed value is discarded, and InsertNodes
        ''' later sends the original text.
        ''' </summary>
        Public Function CheckSdatetime() As TranHumNoteErrorCodes
            Try
                Date.Parse(Sdatetime)
            Catch ex As Exception
                Return TranHumNoteErrorCodes.SdateError
            End Try

            Return TranHumNoteErrorCodes.Ok
        End Function

        Public Function CheckEdatetime() As TranHumNoteErrorCodes
            Try
                Date.Parse(Edatetime)
            Catch ex As Exception
                Return TranHumNoteErrorCodes.EdateError
            End Try


            Return TranHumNoteErrorCodes.Ok
        End Function

        ''' <summary>
        ''' Splits Days into a whole-day part and an hour part, then reads TotalMins once to prove
        ''' both parts are integers. Any failure resets the parts to zero so that TotalMins stays
        ''' readable for InsertNodes.
        ''' </summary>
        Public Function CheckDays() As TranHumNoteErrorCodes
            If m_Days = "" Then Return TranHumNoteErrorCodes.DaysError

            Try
                ' With a dot, "2.3" gives the parts "2" and "3", so TotalMins = 2*480 + 3*60 =
                ' 1140. Without a dot, "3" fills only the day part and the hour part keeps "0",
                ' giving 1440.
                If m_Days.Contains(".") Then
                    m_DaysPart = WELVALIA.CommonClass.Utility.EZFn.StringToArray(m_Days, "\.")
                Else
                    m_DaysPart(0) = m_Days
                End If
                ' Reading TotalMins runs Integer.Parse on both parts, so non-numeric text throws
                ' here and is turned into DaysError.
                Dim mins As String = TotalMins
            Catch ex As Exception
                m_DaysPart = New String() {"0", "0"}
                Return TranHumNoteErrorCodes.DaysError
            End Try
            Return TranHumNoteErrorCodes.Ok
        End Function


        Public Property SecondStatus() As TranHumNoteErrorCodes
            Get
                Return m_SecondStatus
            End Get
            Set(ByVal value As TranHumNoteErrorCodes)
                m_SecondStatus = value
            End Set
        End Property

        ''' <summary>
        ''' Reports the first-stage failure if there was one, since the database stage skips those
        ''' nodes. Otherwise it reports the database-stage code, which InsertNodes sends as the
        ''' row's status.
        ''' </summary>
        Public ReadOnly Property Status() As TranHumNoteErrorCodes
            Get
                If m_FirstStatus <> TranHumNoteErrorCodes.Ok Then
                    Return m_FirstStatus
                Else
                    Return m_SecondStatus
                End If
            End Get
        End Property

        ''' <summary>
        ''' Runs the checks in a fixed order and stops at the first failure, closing the node.
        ''' CheckDays runs last, so a node that fails earlier keeps the day parts "0" and "0" and is
        ''' sent with a total of 0.
        ''' </summary>
        Private Function FirstStatusCheck() As TranHumNoteErrorCodes

            m_FirstStatus = CheckWorkid()

            If m_FirstStatus <> TranHumNoteErrorCodes.Ok Then
                IsClosed = True
                Return m_FirstStatus
            End If


            m_FirstStatus = CheckVacation()

            If m_FirstStatus <> TranHumNoteErrorCodes.Ok Then
                IsClosed = True
                Return m_FirstStatus
            End If

            m_FirstStatus = CheckSdatetime()

            If m_FirstStatus <> TranHumNoteErrorCodes.Ok Then
                IsClosed = True
                Return m_FirstStatus
            End If

            m_FirstStatus = CheckEdatetime()

            If m_FirstStatus <> TranHumNoteErrorCodes.Ok Then
                IsClosed = True
                Return m_FirstStatus
            End If

            m_FirstStatus = CheckDays()

            If m_FirstStatus <> TranHumNoteErrorCodes.Ok Then
                IsClosed = True
                Return m_FirstStatus
            End If

            Return m_FirstStatus
        End Function

        Public ReadOnly Property Workid() As String
            Get
                Return m_Workid
            End Get
        End Property
        Public ReadOnly Property Sdatetime() As String
            Get
                Return m_Sdatetime
            End Get
        End Property
        Public ReadOnly Property Edatetime() As String
            Get
                Return m_Edatetime
            End Get
        End Property
        Public ReadOnly Property Days() As String
            Get
                Return m_Days
            End Get
        End Property

        Public ReadOnly Property Vacation() As String
            Get
                Return m_Vacation
            End Get
        End Property

        ''' <summary>
        ''' Each whole day counts as 480 minutes and each hour as 60. The Integer sum is converted
        ''' to the String return type.
        ''' </summary>
        Public ReadOnly Property TotalMins() As String
            Get
                Return Integer.Parse(m_DaysPart(0)) * DayMins + Integer.Parse(m_DaysPart(1)) * 60
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Owns the list of nodes read by Load and runs the database stage over that list in Main.
    ''' </summary>
    Public Class TranHumNoteBase

        ''' <summary>
        ''' Stays Nothing until the first Load, so Items and Count need Load to have run first.
        ''' </summary>
        Private m_Array As ArrayList

        'ALL SQL parameters unqiue array to query and test
        Private m_WorkidArray As ArrayList
        Private m_VacationArray As ArrayList

        ''' <summary>
        ''' Reads every record after the header row and builds one node per record. If reading
        ''' throws, it logs the error and returns False, and any nodes read before the failure stay
        ''' in the list.
        ''' </summary>
        Public Function Load(ByVal file As IO.Stream) As Boolean

            Try

                ' The second CsvReader argument says the first row holds column names, which
                ' HumNoteNode relies on to read fields by name.
                Dim doc As New CsvReader(New IO.StreamReader(file, Text.Encoding.Default), True)
                doc.MissingFieldAction = MissingFieldAction.ReplaceByEmpty
                ' The list is built only once: a second Load on the same instance reads nothing
                ' and still returns True.
                If m_Array Is Nothing Then
                    m_Array = New ArrayList
                    While doc.ReadNextRecord
                        m_Array.Add(New HumNoteNode(doc))
                    End While
                End If

            Catch ex As Exception
                WELVALIA.CommonClass.Utility.EZFn.Write(ex.ToString)
                Return False
            End Try

            Return True
        End Function

        Default Public ReadOnly Property Items(ByVal index As Integer) As HumNoteNode
            Get
                Return m_Array.Item(index)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Array.Count
            End Get
        End Property


        ''' <summary>
        ''' The order matters. Ids are collected before the lookups, and each lookup pass closes the
        ''' nodes it rejects so later passes skip them. ProcessPass then marks the survivors Ok, and
        ''' InsertNodes sends all nodes, failed ones included.
        ''' </summary>
        Public Sub Main()

            GetParam()
            ProcessWorkid()
            ProcessVacation()
            ProcessPass()

            InsertNodes()
        End Sub

        ''' <summary>
        ''' Collects the distinct Workid and Vacation values of nodes still open after the first
        ''' stage, so each kind needs one lookup instead of one query per row. Duplicates are
        ''' removed with linear Contains checks.
        ''' </summary>
        Private Sub GetParam()
            m_WorkidArray = New ArrayList
            m_VacationArray = New ArrayList


            For i As Integer = 0 To Count - 1

                If Items(i).IsClosed Then Continue For

                If Not m_WorkidArray.Contains(Items(i).Workid) Then m_WorkidArray.Add(Items(i).Workid)
                If Not m_VacationArray.Contains(Items(i).Vacation) Then m_VacationArray.Add(Items(i).Vacation)

            Next
        End Sub

        Private Sub ProcessWorkid()

            Dim work_id_al As ArrayList = GetWorkidArrayList()

            For i As Integer = 0 To Count - 1

                If Items(i).IsClosed Then Continue For

                ' An id missing from the result closes the node with NoUid, so ProcessVacation and
                ' ProcessPass skip it.
                If Not work_id_al.Contains(Items(i).Workid) Then
                    Items(i).SecondStatus = TranHumNoteErrorCodes.NoUid
                    Items(i).IsClosed = True
                End If
            Next

        End Sub

        Private Function GetWorkidArrayList() As ArrayList

            Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.data_process.TranHumNote.TranHumNoteBase_3]"
            db.CommandType = CommandType.StoredProcedure
            ' All distinct ids go in one ntext parameter as XML built from the list, each under a
            ' value element.
            db.ParametersAddNtext("@__workidStr", Utility.XmlParameter.FromArrayList(m_WorkidArray, "value").InnerXml)
            Dim dt As DataTable = db.GetDataTable("")

            Dim array As New ArrayList

            For Each dr As DataRow In dt.Rows
                array.Add(dr("workid"))
            Next
            Return array

        End Function

        Private Sub ProcessVacation()

            ' m_VacationArray was gathered before ProcessWorkid, so it may include vacation types
            ' of nodes just closed there. That only adds lookups, because closed nodes are skipped
            ' below.
            Dim vaid_al As ArrayList = GetVacationArrayList()

            For i As Integer = 0 To Count - 1

                If Items(i).IsClosed Then Continue For

                If Not vaid_al.Contains(Items(i).Vacation) Then
                    Items(i).SecondStatus = TranHumNoteErrorCodes.NoVacation
                    Items(i).IsClosed = True
                End If
            Next
        End Sub

        Private Function GetVacationArrayList() As ArrayList
            Dim db As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            ' Vacation types are looked up on the "humanly" connection, while employee ids use
            ' "WELVALIA".
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.data_process.TranHumNote.TranHumNoteBase_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAddNtext("@__vaidStr", Utility.XmlParameter.FromArrayList(m_VacationArray, "value").InnerXml)
            Dim dt As DataTable = db.GetDataTable("")

            Dim array As New ArrayList

            For Each dr As DataRow In dt.Rows
                ' Converted to String so that Contains compares it with each node's Vacation text.
                array.Add(dr("vaid").ToString)
            Next
            Return array
        End Function

        ''' <summary>
        ''' Every node still open here passed both lookups and still has SecondStatus Init, so it
        ''' becomes Ok and is closed.
        ''' </summary>
        Private Sub ProcessPass()
            For i As Integer = 0 To Count - 1

                If Items(i).IsClosed Then Continue For

                If Items(i).SecondStatus = TranHumNoteErrorCodes.Init Then
                    Items(i).SecondStatus = TranHumNoteErrorCodes.Ok
                    Items(i).IsClosed = True
                End If

            Next
        End Sub


        ''' <summary>
        ''' Builds one XML document with an entry for every node, failed ones included, and sends it
        ''' in a single procedure call. Each entry carries the raw date text, TotalMins and the
        ''' numeric Status.
        ''' </summary>
        Private Sub InsertNodes()

            Dim para As New Utility.XmlParameter("root")
            For i As Integer = 0 To Count - 1
                para.AddParam()
                para.AddParamValue("workid", Items(i).Workid, Utility.XmlParameterElementMode.Attribute)
                para.AddParamValue("vaid", Items(i).Vacation, Utility.XmlParameterElementMode.Attribute)
                para.AddParamValue("sdate", Items(i).Sdatetime, Utility.XmlParameterElementMode.Attribute)
                para.AddParamValue("edate", Items(i).Edatetime, Utility.XmlParameterElementMode.Attribute)
                para.AddParamValue("total", Items(i).TotalMins, Utility.XmlParameterElementMode.Attribute)
                ' The status goes out as the enum's integer value, not as its name.
                para.AddParamValue("status", CStr(CInt(Items(i).Status)), Utility.XmlParameterElementMode.Attribute)
            Next

            Dim db = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance

            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.data_process.TranHumNote.TranHumNoteBase_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAddNtext("@__xml", para.InnerXml)
            ' Exceptions from this call are not caught here and reach the caller of Main.
            db.ExecuteNonQuery()

        End Sub
    End Class
End Namespace
