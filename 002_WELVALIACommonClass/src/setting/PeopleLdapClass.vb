Imports System.Web.HttpContext
Imports System.Web.HttpApplicationState
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClassLocale
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Db
Namespace setting
    ''' <summary>
    ''' Read-only view over one directory DataRow. SetRow must be called before any property is
    ''' read. Properties that cast row.Item directly throw on DBNull.
    ''' </summary>
    Public Class PeopleLdapClass
        ''' <summary>
        ''' Wraps one person's DataRow and exposes its columns as typed, read-only properties, all
        ''' reading the single row field that SetRow sets. Some properties return row.Item directly
        ''' and rely on implicit conversion. Others pass the value through GenericDb.CastType, or
        ''' test it for DBNull first. WorkTimeToNow and ArrdateNextPoint derive values from the
        ''' stored dates through DateCalculate and ProcessUtility. Because SetRow only replaces the
        ''' reference, one instance can be pointed at successive rows, and every property reflects
        ''' whichever row was set last.
        ''' </summary>
        Private row As DataRow
        ''' <summary>
        ''' Passing Nothing, or never calling this, makes every property throw a
        ''' NullReferenceException on its first row.Item access.
        ''' </summary>
        Public Sub SetRow(ByVal row As DataRow)
            Me.row = row
        End Sub

        ''' <summary>
        ''' Leaves row as Nothing, so SetRow must follow before any property is used.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The Object from row.Item is converted to Integer late-bound on return, so the column's
        ''' stored type only has to be convertible, not exactly Integer.
        ''' </summary>
        Public ReadOnly Property Uid() As Integer
            Get
                Return row.Item("uid")
            End Get
        End Property

        Public ReadOnly Property Id() As String
            Get
                Return row.Item("id")
            End Get
        End Property

        Public ReadOnly Property WorkId() As String
            Get
                Return row.Item("workid")
            End Get
        End Property

        Public ReadOnly Property Postid() As Integer
            Get
                Return row.Item("postid")
            End Get
        End Property

        ''' <summary>
        ''' 職務類別
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property PostTypeId() As Integer
            Get
                Return row.Item("eippc_typeid")
            End Get
        End Property

        Public ReadOnly Property Dn() As String
            Get
                Return row.Item("dn")
            End Get
        End Property

        ''' <summary>
        ''' Returns the raw column text without interpreting it as a flag.
        ''' </summary>
        Public ReadOnly Property IsSchedule() As String
            Get
                Return row.Item("isSchedule")
            End Get
        End Property

        ''' <summary>
        ''' Raw text of the same column that HaveInterrupt tests, returned as stored.
        ''' </summary>
        Public ReadOnly Property HaveinterruptValue() As String
            Get
                Return row.Item("haveinterrupt")
            End Get
        End Property


        Public ReadOnly Property IfCardFree() As Integer
            Get
                Return row.Item("ifcardfree")
            End Get
        End Property

        Public ReadOnly Property Roleclassid() As Integer
            Get
                Return row.Item("roleclassid")
            End Get
        End Property

        Public ReadOnly Property Sysdnlevel() As Integer
            Get
                Return row.Item("sysdnlevel")
            End Get
        End Property


        Public ReadOnly Property Salary() As Integer
            Get
                Return row.Item("salary")
            End Get
        End Property

        Public ReadOnly Property PostidName() As String
            Get
                Return row.Item("eippc_name")
            End Get
        End Property

        ''' <summary>
        ''' Only the text "1" counts. DBNull converts to an empty string and yields False.
        ''' </summary>
        Public ReadOnly Property HaveInterrupt() As Boolean
            Get
                ' The comparison is an exact string match, so stored values such as "01" or " 1"
                ' yield False.
                If (row.Item("haveinterrupt").ToString = "1") Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public ReadOnly Property Mode() As Integer
            Get
                ' Unlike the properties above, this value goes through GenericDb.CastType with
                ' ToInt instead of a direct implicit cast, as do the integer properties down to
                ' ReduceTime.
                Return GenericDb.CastType(row.Item("eippc_mode"), CastType.ToInt)
            End Get
        End Property

        Public ReadOnly Property Smonth() As Integer
            Get
                Return GenericDb.CastType(row.Item("eipav_smonth"), CastType.ToInt)
            End Get
        End Property

        Public ReadOnly Property Emonth() As Integer
            Get
                Return GenericDb.CastType(row.Item("eipav_emonth"), CastType.ToInt)
            End Get
        End Property

        Public ReadOnly Property Worktime() As Integer
            Get
                Return GenericDb.CastType(row.Item("worktime"), CastType.ToInt)
            End Get
        End Property

        Public ReadOnly Property Emptime() As Integer
            Get
                Return GenericDb.CastType(row.Item("emptime"), CastType.ToInt)
            End Get
        End Property

        Public ReadOnly Property Militarytime() As Integer
            Get
                Return GenericDb.CastType(row.Item("militarytime"), CastType.ToInt)
            End Get
        End Property

        ''' <summary>
        ''' 應減少分鐘數
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ReduceTime() As Integer
            Get
                Return GenericDb.CastType(row.Item("reduceTime"), CastType.ToInt)
            End Get
        End Property

        ''' <summary>
        ''' Throws when the column is DBNull, so check HaveInitialempdate first.
        ''' </summary>
        Public ReadOnly Property Initialempdate() As Date
            Get
                Return row.Item("initialempdate")
            End Get
        End Property

        ''' <summary>
        ''' 參數年:在此年內在'服務總月份'
        ''' </summary>
        ''' <param name="year">代表年</param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public ReadOnly Property WorkTimeToNow(ByVal year As Integer) As Integer
            Get
                ' Every branch ends at today's month and day moved into the given year, e.g. one
                ' year back gives Now.AddYears(-1). The count runs from initialempdate to that
                ' point.
                If Now.Year > year Then
                    ' Y is positive here. Asking for a year two before the current one gives Y = 2
                    ' and an end point of Now.AddYears(-2). On February 29 AddYears lands on
                    ' February 28 when the target year is not a leap year.
                    Dim Y As Integer = Now.Year - year
                    Return DateCalculate.CountMonths(row.Item("initialempdate"), Now.AddYears(-Y))
                Else
                    If Now.Year = year Then
                        ' For the current year the count simply ends today, with no shifting.
                        Return DateCalculate.CountMonths(row.Item("initialempdate"), Now)
                    End If
                    ' For a future year the end point lies ahead of today, so the count includes
                    ' months not yet reached.
                    Dim Y As Integer = year - Now.Year
                    Return DateCalculate.CountMonths(row.Item("initialempdate"), Now.AddYears(Y))
                End If
            End Get
        End Property

        Public ReadOnly Property HaveInitialempdate() As Boolean
            Get
                ' Only a DBNull column counts as missing. Any stored date, however old, gives
                ' True.
                If row.Item("initialempdate") Is DBNull.Value Then
                    Return False
                End If
                Return True
            End Get
        End Property

        Public ReadOnly Property Arrdate() As Date
            Get
                ' Dates from here on are converted with CastType's ToDateTime rather than cast
                ' directly.
                Return GenericDb.CastType(row.Item("arrdate"), CastType.ToDateTime)
            End Get
        End Property

        Public ReadOnly Property Birth() As Date
            Get
                Return GenericDb.CastType(row.Item("birth"), CastType.ToDateTime)
            End Get
        End Property

        Public ReadOnly Property Quitdate() As Date
            Get
                Return GenericDb.CastType(row.Item("quitdate"), CastType.ToDateTime)
            End Get
        End Property

        Public ReadOnly Property InterruptBack() As Date
            Get
                Return GenericDb.CastType(row.Item("interruptBack"), CastType.ToDateTime)
            End Get
        End Property


        ''' <summary>
        ''' Returns the first day of month Smonth in the year after the settlement year that holds
        ''' arrival plus one year. Smonth must be 1 to 12, or New Date throws.
        ''' </summary>
        Public ReadOnly Property ArrdateNextPoint() As DateTime
            Get
                ' Arrdate and Smonth are read from the current row. Only the year is kept from the
                ' arrival date, and the result always falls on day 1.
                Dim d As DateTime = Arrdate
                '考慮到有人工作到月底,還有考慮到結算前的一年
                Dim year As Integer = ProcessUtility.GetAvdayYear(d.AddYears(1), Smonth) + 1
                d = New Date(year, Smonth, 1)
                Return d
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string when the account column is DBNull.
        ''' </summary>
        Public ReadOnly Property Account() As String
            Get
                If (Not (row.Item("eipea_account") Is DBNull.Value)) Then
                    ' The non-null value is converted to String implicitly on return.
                    Return row.Item("eipea_account")
                End If
                Return String.Empty
            End Get
        End Property

    End Class

End Namespace
