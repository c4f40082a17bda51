' Collects shared enumerations and read-only contracts: a database execute mode, a per-user daily
' note detail record, holiday date kinds, and the time settings of a class schedule. None of it
' has behavior, so callers get values from whichever classes implement the interfaces. The
' interfaces expose no setters, so consumers can only read them.
Imports System
Imports System.Data.SqlClient


Namespace setting

    ''' <summary>
    ''' Values start at 1, so an uninitialized ExecuteMode variable holds 0, which matches no
    ''' member.
    ''' </summary>
    Public Enum ExecuteMode
        ''' <summary>
        ''' 新增
        ''' </summary>
        Insert = 1

        ''' <summary>
        ''' 修改
        ''' </summary>
        Update = 2

        ''' <summary>
        ''' 刪除
        ''' </summary>
        Delete = 3
    End Enum
End Namespace

Namespace reporting
    Namespace continuous_hum_notedetail
        ''' <summary>
        ''' Every member is read-only, so consumers cannot change a detail through this interface.
        ''' </summary>
        Public Interface IDetail
            ReadOnly Property Uid() As Int32
            ReadOnly Property Dated() As DateTime
            ReadOnly Property NoteId() As Int32
            ReadOnly Property DayMins() As Int32
            ReadOnly Property Total() As Int32
        End Interface
    End Namespace
End Namespace

Namespace hum_holiday
    ''' <summary>
    ''' Values start at 0, so a default-initialized HolidayType equals SolarType.
    ''' </summary>
    Public Enum HolidayType
        SolarType = 0   '國曆
        LunarType = 1   '農曆
        WeekType = 2    '週間
    End Enum
End Namespace



Namespace hum_classset


    Public Interface IHumClassset

        '目前使用中所有時間設定的時間格式
        '以下設定為新增功能

        ReadOnly Property DayMins() As Int32 '全日總分鐘數

        ReadOnly Property Ntaminps() As Int32         '半日制時間(不含午休)
        ReadOnly Property Ntpminps() As Int32         '半日制時間(不含午休)

        ReadOnly Property AmstSignStart() As TimeObject
        ReadOnly Property AmetSignStart() As TimeObject
        ReadOnly Property PmstSignStart() As TimeObject

        ReadOnly Property Amst() As TimeObject
        ReadOnly Property Amet() As TimeObject
        ReadOnly Property Pmst() As TimeObject
        ReadOnly Property Pmet() As TimeObject
        ReadOnly Property Ntamst() As TimeObject
        ReadOnly Property Ntamet() As TimeObject
        ReadOnly Property Ntpmst() As TimeObject
        ReadOnly Property Ntpmet() As TimeObject
        ''' <summary>
        ''' Each CN span property has a TimeSpan form, and the four start and end spans also have
        ''' string forms below. The two El spans have no string counterpart.
        ''' </summary>
        ReadOnly Property CNtamstSpan() As TimeSpan
        ReadOnly Property CNtametSpan() As TimeSpan
        ReadOnly Property CNtametElSpan() As TimeSpan
        ReadOnly Property CNtpmstSpan() As TimeSpan
        ReadOnly Property CNtpmetSpan() As TimeSpan
        ReadOnly Property CNtpmetElSpan() As TimeSpan

        ReadOnly Property CNtamstSpanString() As String
        ReadOnly Property CNtametSpanString() As String
        ReadOnly Property CNtpmstSpanString() As String
        ReadOnly Property CNtpmetSpanString() As String

        ReadOnly Property Elamst() As TimeObject
        ReadOnly Property Elamet() As TimeObject
        ReadOnly Property Elpmst() As TimeObject
        ReadOnly Property Elpmet() As TimeObject

        ReadOnly Property HaveBuff() As Boolean  '勾選是否有緩衝區時間)

        '***2976專案
        ReadOnly Property DayoffRangeSt() As TimeObject  '日休範圍起
        ReadOnly Property DayoffRangeEt() As TimeObject  ' 日休範圍迄
    End Interface


End Namespace
