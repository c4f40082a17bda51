' Looks up the custom leave limit that applies to a user, vacation type and application date
' range. The constructor only stores the keys. The first read of any property runs the stored
' procedure and caches its table, and later reads reuse that table. All values come from the first
' row.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Namespace dayoff
    Public Class VacationLimit
        Private VaidValue As Integer
        Private UidValue As Integer
        ''' <summary>
        ''' Public and writable, but only the values present at the first property read reach the
        ''' database, because the table is cached after that.
        ''' </summary>
        Public ApplDateValue As DateTime
        Public ApplEndDateValue As DateTime

        Private VacationLimitListValue As DataTable

        Sub New(ByVal vaid As Integer, ByVal uid As Integer, ByVal applDate As DateTime, ByVal applEndDate As DateTime)
            Me.VaidValue = vaid
            Me.UidValue = uid
            Me.ApplDateValue = applDate
            Me.ApplEndDateValue = applEndDate
        End Sub

        ''' <summary>
        ''' Lazy loader: it returns the cached table, or queries once and caches the result. A
        ''' failing query leaves the cache as Nothing, so the next read tries again.
        ''' </summary>
        Private Property VacationLimitList() As DataTable
            Get
                If Not Me.VacationLimitListValue Is Nothing Then
                    Return Me.VacationLimitListValue
                End If
                Me.VacationLimitListValue = GetVacationLimitDataTable()
                Return Me.VacationLimitListValue
            End Get
            Set(ByVal value As DataTable)
                Me.VacationLimitListValue = value
            End Set
        End Property


        Private Function GetVacationLimitDataTable() As DataTable
            Dim gd As GenericDb = GenericDb.GetDbInstance()
            gd.NewCommand("humanly")
            gd.CommandText = "[WELVALIA.CommonClass.dayoff.range.VacationLimit_1]"
            gd.CommandType = CommandType.StoredProcedure
            gd.ParametersAdd("@__vaid", Me.VaidValue)
            gd.ParametersAdd("@__uid", Me.UidValue)
            gd.ParametersAdd("@__applDate", Me.ApplDateValue)
            gd.ParametersAdd("@__applendDate", Me.ApplEndDateValue)
            ' In debug mode the application start date is written out before the query runs.
            If param.Current.IsDebug Then
                Utility.EZFn.Write("ApplDateValue=" & Me.ApplDateValue)
            End If
            Return gd.GetDataTable("")
        End Function

        Public ReadOnly Property Sdate() As DateTime
            Get
                ' Reads row 0 without checking the count, so callers must test Count > 0 first.
                Return Me.VacationLimitList.Rows(0).Item("humvl_sdate")
            End Get
        End Property
        Public ReadOnly Property Edate() As DateTime
            Get
                Return Me.VacationLimitList.Rows(0).Item("humvl_edate")
            End Get
        End Property
        Public ReadOnly Property Days() As Double
            Get
                ' Unlike Sdate and Edate, an empty result gives 0 days instead of failing.
                If Me.VacationLimitList.Rows.Count > 0 Then
                    Return Me.VacationLimitList.Rows(0).Item("humvl_days")
                Else
                    Return 0
                End If
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.VacationLimitList.Rows.Count
            End Get
        End Property

    End Class
End Namespace
