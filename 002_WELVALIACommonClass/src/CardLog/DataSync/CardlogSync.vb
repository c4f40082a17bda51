' Reads one row of sync state from a stored procedure on the "dcard" connection and writes new
' values back through another. The constructor loads the table once, and the getters read columns
' of its first row. The setters only store the values that Commit sends, so a getter never shows
' what was set. Calling Commit before all three setters sends the unset field defaults.
Imports WELVALIA.CommonClass.Db

Namespace CardLog.DataSync
    Public Class CardlogSync
        Private m_Dt As DataTable
        Private m_IntColumn As Long
        Private m_VarColumn As String
        Private m_VarColumn2 As String

        Public Sub New()
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("dcard")
            db.CommandText = "[WELVALIA.CommonClass.CardLog.DataSync.CardlogSync_1]"
            db.CommandType = CommandType.StoredProcedure
            ' Loaded only here, so later database changes are not seen by this instance.
            m_Dt = db.GetDataTable("")
        End Sub

        ''' <summary>
        ''' Sends the values last given to the IntColumn, VarColumn and VarColumn2 setters and
        ''' returns the ExecuteNonQuery result.
        ''' </summary>
        Public Function Commit() As Integer
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("dcard")
            db.CommandText = "[WELVALIA.CommonClass.CardLog.DataSync.CardlogSync_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__intColumn", m_IntColumn)
            db.ParametersAdd("@__varColumn", m_VarColumn)
            db.ParametersAdd("@__varColumn2", m_VarColumn2)
            Return db.ExecuteNonQuery()
        End Function
        ''' <summary>
        ''' Either returns True or throws; it never returns False, so it serves as a guard before
        ''' the getters.
        ''' </summary>
        Public ReadOnly Property HaveData() As Boolean
            Get
                If m_Dt.Rows.Count > 0 Then
                    Return True
                End If
                Throw New Exception("dcard.CardlogSync須有資料")
            End Get
        End Property
        Public Property IntColumn() As Long
            Get
                ' Rows(0) throws when the table is empty, so check HaveData first.
                Return CType(m_Dt.Rows(0).Item("cls_intColumn"), Long)
            End Get
            Set(ByVal Value As Long)
                m_IntColumn = Value
            End Set
        End Property

        Public Property VarColumn() As String
            Get
                Return CType(m_Dt.Rows(0).Item("cls_varColumn"), String)
            End Get
            Set(ByVal Value As String)
                m_VarColumn = Value
            End Set
        End Property

        Public Property VarColumn2() As String
            Get
                Return CType(m_Dt.Rows(0).Item("cls_varColumn2"), String)
            End Get
            Set(ByVal Value As String)
                m_VarColumn2 = Value
            End Set
        End Property

    End Class

End Namespace
