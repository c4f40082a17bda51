' Wraps one overtime record row joined with its leave note and presents it as an IUserestItem. The
' start and end times combine the overtime clock-in and clock-out with the note's own window. When
' a clock value is empty, they fall back to the note's times. Total is derived from the overtime
' hours, the larger of two deductions, and the awards, so assigning to it has no effect. IsExtend
' is fixed at False.
Imports System.Data
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.hum_userest
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Cron

Namespace hum_userest
''' <summary>
''' 加班單item
''' </summary>
Public Class OvrecordItem
    Inherits IUserestItem

    Public Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

#Region "基礎屬性"
    Public Overrides ReadOnly Property Noteid() As Int32
        Get
            Return CType((m_Row("humor_noteid")), Int32)
        End Get
    End Property

    Public Overrides ReadOnly Property Uid() As Int32
        Get
            Return CType((m_Row("humnt_uid")), Int32)
        End Get
    End Property

    ''' <summary>
    ''' 加班日數
    ''' </summary>
    Public ReadOnly Property Addat() As Int32
        Get
            Return CType((m_Row("humor_addat")), Int32)
        End Get
    End Property

    ''' <summary>
    ''' 扣除時數(請假所造成)
    ''' </summary>
    Public ReadOnly Property Addmt() As Int32
        Get
            Return CType((m_Row("humor_addmt")), Int32)
        End Get
    End Property

    ''' <summary>
    ''' 扣除2小時所需補休時數
    ''' </summary>
    Public ReadOnly Property Addmut() As Int32
        Get
            Return CType((m_Row("humor_addmut")), Int32)
        End Get
    End Property

    ''' <summary>
    ''' 功勛獎章
    ''' </summary>
    Public ReadOnly Property ChiefAwards() As Int32
        Get
            Return CType((m_Row("humor_chiefAwards")), Int32)
        End Get
    End Property

    ''' <summary>
    ''' An empty humor_addin means there is no clock-in, so the note's start is used. Otherwise the
    ''' clock-in and the note start both go through TimeCalculate.Greatest_datetime.
    ''' </summary>
    Public Overrides ReadOnly Property Sdatetime() As DateTime
        Get
            Dim result As DateTime
            If m_Row("humor_addin") = "" Then
                Try
                    result = SdatetimeHumNote
                Catch e As Exception
                    ' If the note start cannot be read as a date, the failure is logged with the
                    ' note and record ids, and 1 January 1900 is returned instead of an exception.
                    CronUtility.Log(Me.GetType().ToString, "humor_addin為空值 " & "humor_noteid=" & m_Row("humor_noteid") & " humor_id=" & m_Row("humor_id"))
                    EZFn.DeBugWrite(e.ToString + e.StackTrace)
                    Dim retDate As New DateTime(1900, 1, 1)
                    result = retDate
                End Try
            Else
                result = TimeCalculate.Greatest_datetime(CDate(m_Row("humor_addin")), SdatetimeHumNote)
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Raw note start, used both as the fallback and as the value the clock-in is weighed against.
    ''' </summary>
    Public ReadOnly Property SdatetimeHumNote() As DateTime
        Get
            Return CType((m_Row("humnt_sdatetime")), Date)
        End Get
    End Property

    Public Overrides ReadOnly Property Edatetime() As DateTime
        Get
            Dim result As DateTime
            ' Mirrors Sdatetime. An empty humor_addout falls back to the note end; otherwise
            ' TimeCalculate.Least_datetime decides between the clock-out and the note end.
            If m_Row("humor_addout") = "" Then
                Try
                    result = EdatetimeHumNote
                Catch e As Exception
                    CronUtility.Log(Me.GetType().ToString, "humor_addout為空值 " & "humor_noteid=" & m_Row("humor_noteid") & " humor_id=" & m_Row("humor_id"))
                    EZFn.DeBugWrite(e.ToString + e.StackTrace)
                    Dim retDate As New DateTime(1900, 1, 1)
                    result = retDate
                End Try
            Else
                result = TimeCalculate.Least_datetime(CDate(m_Row("humor_addout")), EdatetimeHumNote)
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property EdatetimeHumNote() As DateTime
        Get
            Return CType((m_Row("humnt_edatetime")), Date)
        End Get
    End Property

    ''' <summary>
    ''' 少的時數
    ''' </summary>
    Public Overrides Property Total() As Integer
        Get
            ' Only the larger of the leave deduction and the two-hour deduction is taken, so the
            ' two never stack. With Addat 8, Addmt 3, Addmut 2 and ChiefAwards 1, the result is 8
            ' - 3 - 1 = 4. The setter discards its value.
            Return Addat - Math.Max(Addmt, Addmut) - ChiefAwards
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    Public Overrides ReadOnly Property IsExtend() As Boolean
        Get
            ' Overtime records never count as extended, and no database query is made for them.
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Vaid() As Integer
        Get
            Return CType((m_Row("humnt_vaid")), Integer)
        End Get
    End Property

#End Region

End Class
End Namespace
