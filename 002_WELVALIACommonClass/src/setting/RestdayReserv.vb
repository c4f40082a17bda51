' Reports, for each employee row, how many rest days reserved from the one and two preceding years
' are still unused. The year is fixed at construction. Initialize binds a row and clears the
' cached usage, so it must be called before any property that reads the row. Usage is then fetched
' once per row from a stored procedure, while reserved days are read from RestDayStruct on every
' access.
Imports System.Web
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.humanly
Imports System.Data
Imports WELVALIA.CommonClass.RestDayUtility
Imports WELVALIA.CommonClass.Db
Namespace setting
    Public Class RestdayReserv
        Private m_Year As Integer

        Private m_Row As DataRow
        Private m_Day1Usage, m_Day2Usage As Double

        ''' <summary>
        ''' Runs the stored procedure on the humanly connection. A DBNull result becomes 0, and any
        ''' other value is converted implicitly to Double.
        ''' </summary>
        Public Shared Function GetReservUsedDays(ByVal uid As Integer, ByVal year As Integer) As Double
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = System.Data.CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.setting.RestdayReserv_1]"
            db.ParametersAdd("@__uid", uid)
            db.ParametersAdd("@__year", year)
            Dim value As Object = db.ExecuteScalar()
            If (value Is DBNull.Value) Then
                Return 0
            End If
            Return value
        End Function

        Public Sub New(ByVal year As Integer)
            m_Year = year
        End Sub

        Public Sub Initialize(ByVal row As DataRow)
            m_Row = row
            ' -1 marks usage as not yet loaded, so binding another row forces a fresh query.
            m_Day1Usage = -1
            m_Day2Usage = -1

        End Sub

        Public ReadOnly Property Active() As Integer
            Get
                If (m_Row.Item("eiprd_id") Is DBNull.Value) Then
                    Return 0
                End If
                Return 1
            End Get
        End Property

        Public ReadOnly Property Uid() As Integer
            Get
                Return m_Row.Item("uid")
            End Get
        End Property

        Public ReadOnly Property Note() As String
            Get

                ' Note is empty for a row that has an eiprd_id; otherwise it is a message naming
                ' m_Year.
                If (Active = 1) Then
                    Return ""
                End If
                Return "未有" & m_Year & "之休假之料"
            End Get
        End Property

        '第2年上次保留給到第一年份
        Private ReadOnly Property Day1Reserv() As Double
            Get
                Return RestDayStruct.GetReservDays(Uid, m_Year - 1)
            End Get
        End Property

        Public ReadOnly Property Day1ReservUsage() As Double
            Get
                If (m_Day1Usage = -1) Then
                    m_Day1Usage = GetReservUsedDays(Uid, m_Year - 1)
                End If
                Return m_Day1Usage
            End Get
        End Property

        '第2年上次保留給到第2年份
        Private ReadOnly Property Day2Reserv() As Double
            Get
                Return RestDayStruct.GetReservDays(Uid, m_Year - 2)
            End Get
        End Property


        Public ReadOnly Property Day2ReservUsage() As Double
            Get
                If (m_Day2Usage = -1) Then
                    m_Day2Usage = GetReservUsedDays(Uid, m_Year - 2)
                End If
                Return m_Day2Usage
            End Get
        End Property

        ''' <summary>
        ''' Remaining reserve from the previous year; for example, 5 reserved and 2 used gives 3. A
        ''' negative difference is returned as is.
        ''' </summary>
        Public ReadOnly Property ResultDay1() As Double
            Get
                Return Day1Reserv - Day1ReservUsage
            End Get

        End Property

        Public ReadOnly Property ResultDay2() As Double
            Get
                Return Day2Reserv - Day2ReservUsage
            End Get
        End Property

    End Class
End Namespace
