' Wraps a person lookup result table and reads uid, id and workid from its first row.
Imports WELVALIA.CommonClass.Db

Namespace Flow.EdocUtility
	Public Class PeopleStruct
        Private m_dt As DataTable

        Public Sub New(ByVal dt As DataTable)
            Me.m_dt = dt
        End Sub

        ''' <summary>
        ''' Check this first, because the other properties read Rows(0) and throw on an empty table.
        ''' </summary>
        Public ReadOnly Property HaveData() As Boolean
            Get
                If m_dt.Rows.Count = 0 Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        Public ReadOnly Property Uid() As Integer
            Get
                ' CInt and CStr in these getters throw InvalidCastException when the column holds
                ' DBNull.
                Return CInt(m_dt.Rows(0)("uid"))
            End Get
        End Property

        Public ReadOnly Property Identity() As String
            Get
                Return CStr(m_dt.Rows(0)("id"))
            End Get
        End Property

        Public ReadOnly Property Workid() As String
            Get
                Return CStr(m_dt.Rows(0)("workid"))
            End Get
        End Property

    End Class
End Namespace
