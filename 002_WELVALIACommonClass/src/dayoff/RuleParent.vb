' Loads the leave rule rows for one user and one vacation type and exposes the fields of one
' selected row. The constructor runs a stored procedure once and keeps the resulting table. Index,
' set directly or through SetIndexByType, picks the current row, and every field property reads
' that row. When the table is empty, the field properties return neutral defaults (0, False,
' NoLimit, NullDateTime) instead of touching a row.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.appl.dayoff

Namespace dayoff

    Public Class RuleParent

        ''' <summary>
        ''' Filled once in the constructor and never reloaded; every accessor reads from it.
        ''' </summary>
        Private dt_rules As DataTable
        ''' <summary>
        ''' Row position used by every field property; it starts at 0, the first rule. It is not
        ''' range-checked, so callers must keep it within 0 to Count - 1 whenever Count is above 0.
        ''' </summary>
        Private index_val As Integer = 0

        Sub New(ByVal vaid As Integer, ByVal uid As Integer)
            Dim gd As GenericDb = GenericDb.GetDbInstance()
            gd.NewCommand("humanly")
            gd.CommandText = "[WELVALIA.CommonClass.dayoff.Rule_12_1]"
            gd.CommandType = CommandType.StoredProcedure
            gd.ParametersAdd("@__uid", uid)
            gd.ParametersAdd("@__vaid", vaid)
            dt_rules = gd.GetDataTable("")
        End Sub

        Public Overridable ReadOnly Property Rules() As DataTable
            Get
                Return dt_rules
            End Get
        End Property

        ''' <summary>
        ''' Default property, so an instance can be indexed directly, as in rules(0); it does not
        ''' change Index.
        ''' </summary>
        Default Public Overridable ReadOnly Property Rows(ByVal index As Integer) As DataRow
            Get
                Return dt_rules.Rows(index)
            End Get
        End Property

        Public Overridable ReadOnly Property Count() As Integer
            Get
                Return dt_rules.Rows.Count
            End Get
        End Property

        Public Overridable Property Index() As Integer
            Get
                Return index_val
            End Get
            Set(ByVal value As Integer)
                index_val = value
            End Set
        End Property

        Public Overridable ReadOnly Property Days() As Integer
            Get
                If Count = 0 Then Return 0
                Return GenericDb.CastType(dt_rules.Rows(index_val)("humru_days"), CastType.Int32)
            End Get
        End Property

        Public Overridable ReadOnly Property Havehol() As Boolean
            Get
                If Count = 0 Then
                    Return False
                ElseIf dt_rules.Rows(index_val)("humru_havehol").ToString = "1" Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public Overridable ReadOnly Property Type() As dayoff.range.RangeType
            Get
                If Count = 0 Then Return dayoff.range.RangeType.NoLimit
                Return CType(dt_rules.Rows(index_val)("humru_type"), dayoff.range.RangeType)
            End Get
        End Property

        Public Overridable WriteOnly Property SetIndexByType() As Object
            Set(ByVal Value As Object)
                ' Scans every row and keeps the last match, so with rows typed 1, 2, 1 and Value
                ' 1, Index becomes 2. If nothing matches, Index keeps its previous value. The
                ' comparison is late-bound on Object.
                Dim i As Integer = 0
                For i = 0 To dt_rules.Rows.Count - 1
                    If Value = dt_rules.Rows(i)("humru_type") Then Index = i
                Next
            End Set
        End Property

        Public Overridable ReadOnly Property Limit() As Integer
            Get
                If Count = 0 Then Return 0
                Return GenericDb.CastType(dt_rules.Rows(index_val)("humru_limit"), CastType.Int32)
            End Get
        End Property

        Public Overridable ReadOnly Property BeforeDays() As Integer
            Get
                If Count = 0 Then
                    Return 0
                Else
                    ' Any exception while reading or converting humru_other2 falls back to 0 days.
                    Try
                        Return GenericDb.CastType(dt_rules.Rows(index_val)("humru_other2"), CastType.Int32)
                    Catch ex As Exception
                        Return 0
                    End Try
                End If
            End Get
        End Property

        Public Overridable ReadOnly Property Sdate() As DateTime
            Get
                If Count = 0 Then Return TimeCalculate.NullDateTime
                ' The column value is converted to DateTime on return, so a DBNull in this column
                ' raises instead of giving a default.
                Return dt_rules.Rows(index_val)("humru_sdate")
            End Get
        End Property

        Public Overridable ReadOnly Property Edate() As DateTime
            Get
                If Count = 0 Then Return TimeCalculate.NullDateTime
                Return dt_rules.Rows(index_val)("humru_edate")
            End Get
        End Property

        Public Overridable ReadOnly Property SCalendarDate() As String
            Get
                ' With no rules, Sdate is NullDateTime, so that value is what gets formatted.
                Return humanly.HumanlyUtility.DbAutoDate(Sdate)
            End Get
        End Property

        Public Overridable ReadOnly Property ECalendarDate() As String
            Get
                Return humanly.HumanlyUtility.DbAutoDate(Edate)
            End Get
        End Property


        Public Overridable ReadOnly Property SdateOffset() As Integer
            Get
                If Count = 0 Then Return 0
                Return GenericDb.CastType(dt_rules.Rows(index_val)("humru_sdateOffset"), CastType.Int32)
            End Get
        End Property
    End Class
End Namespace
