' Holds one attendance time point with a seat string, a closed flag, and a has-value flag that the
' Datetime setter derives from TimeCalculate.IsDateTimeNull. Seat and ToString read as empty while
' no value is held. AddMinutes returns a shifted copy and leaves the original unchanged.
Imports WELVALIA.CommonClass.Utility

Namespace CardLog
    ''' <summary>
    ''' 考勤記錄的一個節點
    ''' </summary>
    Public Class DatetimeObject
        Private __datetime As DateTime
        Private __close As Boolean
        Private __hasValue As Boolean
        Private __seat As String

        Public Sub New()
            __datetime = TimeCalculate.NullDateTime
            __seat = ""
            __close = False
            __hasValue = False
        End Sub

        Public Function Clone() As DatetimeObject
            Dim ret As DatetimeObject = New DatetimeObject()
            ' SetValue recomputes the flag from the datetime, so the next lines copy the source
            ' flags directly to keep the clone identical.
            ret.SetValue(__datetime, __seat)
            ret.__close = __close
            ret.__hasValue = __hasValue
            Return ret
        End Function

        Public Function AddMinutes(ByVal mins As Integer) As DatetimeObject
            Dim ret As DatetimeObject = Me.Clone()
            ' An empty point is not shifted, so its null datetime stays recognisable as null.
            If ret.__hasValue Then
                ret.__datetime = ret.__datetime.AddMinutes(mins)
            End If
            Return ret
        End Function

        ''' <summary>
        ''' 此時間已被關帳
        ''' </summary>
        Public Property IsClosed() As Boolean
            Get
                Return __close
            End Get
            Set(ByVal Value As Boolean)
                __close = Value
            End Set
        End Property

        Public Sub SetValue(ByVal __datetime As System.DateTime, ByVal __seat As String)
            Me.Datetime = __datetime
            Me.Seat = __seat
        End Sub

        Public Sub SetValue(ByVal obj As DatetimeObject)
            ' Passing Nothing only clears the flag. The old datetime and seat stay stored, and
            ' Datetime still returns the old value, but Seat and ToString then read as empty.
            If obj Is Nothing Then
                __hasValue = False
            Else
                Me.Datetime = obj.Datetime
                Me.Seat = obj.Seat
            End If
        End Sub

        ''' <summary>
        ''' 位置
        ''' </summary>
        Public Property Seat() As String
            Get
                ' The seat is kept even without a value, but stays hidden until a non-null
                ' datetime is set.
                If __hasValue Then
                    Return __seat
                End If
                Return ""
            End Get
            Set(ByVal Value As String)
                __seat = Value
            End Set
        End Property

        ''' <summary>
        ''' 設定時間時一併決定是否有值
        ''' </summary>
        Public Property Datetime() As DateTime
            Get
                Return __datetime
            End Get
            Set(ByVal Value As DateTime)
                __datetime = Value
                If TimeCalculate.IsDateTimeNull(Value) Then
                    __hasValue = False
                Else
                    __hasValue = True
                End If
            End Set
        End Property

        Public Overrides Function ToString() As String
            If __hasValue Then
                Return __datetime.ToString("yyyy-MM-dd HH:mm:ss")
            End If
            Return ""
        End Function

        ''' <summary>
        ''' 得到時間
        ''' </summary>
        Public ReadOnly Property TimeSpan() As TimeSpan
            Get
                ' Returns the time of day even when no value is held, so check HasValue first.
                Return __datetime.TimeOfDay
            End Get
        End Property

        ''' <summary>
        ''' 是否有值
        ''' </summary>
        Public ReadOnly Property HasValue() As Boolean
            Get
                If Not __hasValue Then
                    Return False
                End If
                Return True
            End Get
        End Property
    End Class

End Namespace
