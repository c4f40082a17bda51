' Holds one schedule entry for a day: the date, start and end times as text, a total, a holiday
' flag, an allowance and free-text fields. It derives full start and end datetimes from these.
' CalendarDate moves the date forward one day when addday is 1, and the end rolls to the next day
' when the end time is earlier than the start, so an overnight entry ends after it begins.
Namespace dayoff.range

    <Serializable()> Public Class DetailItem
        Public dated As Date
        Public st As String
        Public et As String
        Public total As Integer
        Public ifholiday As Boolean

        ''' <summary>
        ''' The stored allowance is kept whatever the setting; only the getter hides it.
        ''' </summary>
        Private AllowValue As Integer
        ''' <summary>
        ''' Reads as 0 unless the application setting is "1", so the same object can show different
        ''' allowances under different settings.
        ''' </summary>
        Public Property allow() As Integer
            Get
                If Not IsIncludeHolidayWithAllowance Then Return 0
                Return AllowValue
            End Get
            Set(ByVal Value As Integer)
                AllowValue = Value
            End Set
        End Property

        ''' <summary>
        ''' Only the value 1 shifts CalendarDate; other values have no effect.
        ''' </summary>
        Public addday As Integer
        Public classetAddDay As Integer '班表上註記有被加過一天 不可再加
        Public agent As Integer = 0
        Public workplace As String = ""
        Public workcontent As String = ""
        Public traffic As String = ""
        Public memo As String = ""
        Public Sub New(ByVal dated As Date, ByVal st As String, ByVal et As String, ByVal total As Integer, ByVal ifholiday As Boolean, ByVal allow As Integer)
            Me.dated = dated
            Me.st = st
            Me.et = et
            Me.total = total
            Me.ifholiday = ifholiday
            ' Goes through the property setter, so the value is stored even when the getter would
            ' return 0.
            Me.allow = allow
            Me.addday = 0
            Me.classetAddDay = 0
        End Sub
        Public ReadOnly Property Sdatetime_str() As String
            Get
                Return Me.CalendarDate & " " & Me.st
            End Get
        End Property
        Public ReadOnly Property Edatetime_str() As String
            Get
                ' A start later than the end means the entry crosses midnight: st "22:00" and et
                ' "06:00" give an end of 06:00 on the next day; this branch formats as yyyy-MM-dd
                ' HH:mm:ss, while the other returns et as written.
                If (TimeSpan.Parse(Me.st).CompareTo(TimeSpan.Parse(Me.et)) > 0) Then
                    Return Date.Parse(Me.CalendarDate & " " & Me.et).AddDays(1).ToString("yyyy-MM-dd HH:mm:ss")
                End If
                Return Me.CalendarDate & " " & Me.et
            End Get
        End Property

        Public ReadOnly Property Sdatetime() As Date
            Get
                ' st must be text that TimeSpan and Date can parse, or these properties throw.
                Return Date.Parse(Me.CalendarDate & " " & Me.st)
            End Get
        End Property
        Public ReadOnly Property Edatetime() As Date
            Get
                ' Same midnight rule as Edatetime_str, but returns a Date instead of text.
                If (TimeSpan.Parse(Me.st).CompareTo(TimeSpan.Parse(Me.et)) > 0) Then
                    Return Date.Parse(Me.CalendarDate & " " & Me.et).AddDays(1)
                End If
                Return Date.Parse(Me.CalendarDate & " " & Me.et)
            End Get
        End Property

        Public ReadOnly Property CalendarDate() As String
            Get
                If (Me.addday = 1) Then
                    Return Me.dated.AddDays(1).ToString("yyyy-MM-dd")
                End If
                Return Me.dated.ToString("yyyy-MM-dd")
            End Get
        End Property
        Protected ReadOnly Property IsIncludeHolidayWithAllowance() As Boolean
            Get
                ' The setting is read on every call, so changes apply without rebuilding the item.
                If (Param.Current.Application("NoteDetail.IsIncludeHolidayWithAllowance") = "1") Then
                    Return True
                End If
                Return False
            End Get
        End Property
    End Class

End Namespace
