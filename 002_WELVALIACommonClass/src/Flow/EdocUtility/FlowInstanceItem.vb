Imports WELVALIA.CommonClass.Utility

Namespace Flow.EdocUtility
    ''' <summary>
    ''' Read-only view of one flow row joined with leave-note columns. Each property reads its
    ''' column on every access; a null value throws an InvalidCastException and a missing column
    ''' throws an ArgumentException.
    ''' </summary>
    Public Class FlowInstanceItem
        ''' <summary>
        ''' Holds the row by reference, so every property reads the row as it is at call time, and
        ''' edits made to the row after construction show up in later reads.
        ''' </summary>
        Private RowValue As DataRow

        ''' <summary>
        ''' The row is not checked; passing Nothing only fails later, with a NullReferenceException
        ''' on the first property read.
        ''' </summary>
        Public Sub New(ByVal row As DataRow)
            RowValue = row
        End Sub

        Public ReadOnly Property ApplicantUid() As Integer
            Get
                ' The column value is converted to Integer implicitly, so text such as "12"
                ' becomes 12, and a fractional value is rounded (2.5 gives 2, 3.5 gives 4).
                Return RowValue("flow_uid")
            End Get
        End Property

        Public ReadOnly Property CreatorUid() As Integer
            Get
                Return RowValue("flow_creator")
            End Get
        End Property

        Public ReadOnly Property CreateTime() As Date
            Get
                ' Converted to Date implicitly; a text column must hold a date string the current
                ' culture can parse.
                Return RowValue("flow_createtime")
            End Get
        End Property

        Public ReadOnly Property CloseType() As Integer
            Get
                Return RowValue("flow_closeType")
            End Get
        End Property

        Public ReadOnly Property HumNoteVaid() As Integer
            Get
                Return RowValue("humnt_vaid")
            End Get
        End Property
        ''' <summary>
        ''' Reads humnt_sd; HumNoteSdt below reads the separate humnt_sdatetime column.
        ''' </summary>
        Public ReadOnly Property HumNoteSdate() As Date
            Get
                Return RowValue("humnt_sd")
            End Get
        End Property
        Public ReadOnly Property HumNoteSdt() As Date
            Get
                Return RowValue("humnt_sdatetime")
            End Get
        End Property

        Public ReadOnly Property HumNoteEdt() As Date
            Get
                Return RowValue("humnt_edatetime")
            End Get
        End Property
        ''' <summary>
        ''' Returned as text, not a Date; callers comparing dates must parse it.
        ''' </summary>
        Public ReadOnly Property HumNoteLimitDate() As String
            Get
                ' A non-text column value comes back as its string form rather than failing.
                Return RowValue("humnt_limitdate")
            End Get
        End Property

        Public ReadOnly Property HumNoteLimitReason() As String
            Get
                Return RowValue("humnt_reason")
            End Get
        End Property

        Public ReadOnly Property HumNoteOrigin() As Integer
            Get
                Return RowValue("humnt_origin")
            End Get
        End Property

        Public ReadOnly Property HumNoteFrom() As Integer
            Get
                Return RowValue("humnt_from")
            End Get
        End Property
        Public ReadOnly Property HumNoteFlag() As Integer
            Get
                Return RowValue("humnt_flag")
            End Get
        End Property

        Public ReadOnly Property HumNoteId() As Integer
            Get
                Return RowValue("humnt_id")
            End Get
        End Property

        Public ReadOnly Property HumNoteTotal() As Integer
            Get
                Return RowValue("humnt_total")
            End Get
        End Property

    End Class


End Namespace

Namespace Flow.EdocUtility
    ''' <summary>
    ''' All variables of one document, read once at construction. Keys are case-sensitive.
    ''' </summary>
    Public Class FlowInstanceVars
        Private DidValue As Integer
        ''' <summary>
        ''' Maps each var_name to its FlowInstanceVarsItem. It is filled only by Initialize, so the
        ''' set of variables is fixed once construction ends.
        ''' </summary>
        Private ItemsValue As New Hashtable
        ''' <summary>
        ''' Shared by every instance and returned for any missing key; its Val is Nothing, and
        ''' changing it changes every later missing-key lookup.
        ''' </summary>
        Private Shared NullVarItem As New FlowInstanceVarsItem(Nothing)

        ''' <summary>
        ''' Every instance runs its own stored-procedure query during construction. Two instances
        ''' built for the same did each query the database, and a database failure surfaces from
        ''' this constructor.
        ''' </summary>
        Public Sub New(ByVal did As Integer)
            DidValue = did
            Initialize()
        End Sub

        Public Function ContainsKey(ByVal key As String) As Boolean
            Return ItemsValue.ContainsKey(key)
        End Function
        Default Public ReadOnly Property Items(ByVal key As String) As FlowInstanceVarsItem
            Get
                ' A found key returns the stored item itself, so setting Val on it changes this
                ' instance's value for that key. The cast is safe because only
                ' FlowInstanceVarsItem objects are ever added.
                If ContainsKey(key) Then Return CType(ItemsValue(key), FlowInstanceVarsItem) Else Return NullVarItem
            End Get
        End Property

        Private Sub Initialize()
            ' A fresh command is created for each load, and the document id is passed as the only
            ' parameter, @__did.
            Dim command As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance
            command.NewCommand("edoc")
            command.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.FlowInstanceVars_1]"
            command.CommandType = CommandType.StoredProcedure
            command.ParametersAdd("@__did", DidValue)
            ' The result must contain var_name and var_value columns; the loop below reads both by
            ' name for every row.
            Dim tempFlowPatternTallyInfos As DataTable = command.GetDataTable("")

            Dim strVaritem As String
            For Each row As DataRow In tempFlowPatternTallyInfos.Rows
                ' A null name or value makes CType throw. When a name repeats, the last row's
                ' value wins.
                strVaritem = CType(row("var_name"), String)
                Dim strValue As String = CType(row("var_value"), String)
                ' Repeated names are updated through Items, which returns the stored object, so
                ' the Hashtable entry changes in place. Calling Add for a key already present
                ' would throw an ArgumentException.
                If ContainsKey(strVaritem) Then
                    Items(strVaritem).Val = strValue
                Else
                    Dim varsItem As New FlowInstanceVarsItem
                    varsItem.Name = strVaritem
                    varsItem.Val = strValue

                    ' The same string serves as the Hashtable key and as the item's Name, so
                    ' Items(x).Name equals x for every stored entry.
                    ItemsValue.Add(strVaritem, varsItem)
                End If
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Pairs a variable name with its text value. Both start as empty strings, so an item built
    ''' with the parameterless constructor reads "" rather than Nothing.
    ''' </summary>
    Public Class FlowInstanceVarsItem
        Private NameValue As String = ""
        Private ValValue As String = ""

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets only Val and leaves Name as "". Passing Nothing replaces the "" default, which is
        ''' what sets the shared missing-key item apart from a blank item.
        ''' </summary>
        Public Sub New(ByVal val As String)
            ValValue = val
        End Sub

        Public Property Name() As String
            Get
                Return NameValue
            End Get
            Set(ByVal value As String)
                NameValue = value
            End Set
        End Property

        Public Property Val() As String
            Get
                Return ValValue
            End Get
            Set(ByVal value As String)
                ValValue = value
            End Set
        End Property
    End Class
End Namespace


Namespace Flow.EdocUtility
    ''' <summary>
    ''' One summary row exposed as text; a null column throws an InvalidCastException on read.
    ''' </summary>
    Public Class FlowInstanceViewVars
        ''' <summary>
        ''' Held by reference like the row in FlowInstanceItem, so reads reflect the row's current
        ''' contents.
        ''' </summary>
        Private RowValue As DataRow

        Public Sub New(ByVal row As DataRow)
            RowValue = row
        End Sub

        Public ReadOnly Property Hours() As String
            Get
                ' A numeric hours column is returned as its string form, for example 8.5 becomes
                ' "8.5", so callers doing arithmetic must parse it back.
                Return RowValue("hours")
            End Get
        End Property

        Public ReadOnly Property HolidayHours() As String
            Get
                Return RowValue("holiday_hours")
            End Get
        End Property

        ''' <summary>
        ''' Returns whatever text the query produced for range; the value is not split or checked
        ''' here.
        ''' </summary>
        Public ReadOnly Property Range() As String
            Get
                Return RowValue("range")
            End Get
        End Property

        Public ReadOnly Property Reason() As String
            Get
                Return RowValue("reason")
            End Get
        End Property

        Public ReadOnly Property Place() As String
            Get
                Return RowValue("place")
            End Get
        End Property

        Public ReadOnly Property Memo() As String
            Get
                Return RowValue("memo")
            End Get
        End Property

        Public ReadOnly Property VacationName() As String
            Get
                Return RowValue("vacation_name")
            End Get
        End Property

        Public ReadOnly Property DepartmentName() As String
            Get
                Return RowValue("department_name")
            End Get
        End Property

    End Class

End Namespace
