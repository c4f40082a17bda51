' Wraps one DataRow that joins a leave note with its overtime columns and presents it through the
' IUserestItem members. Most properties read one column straight from the row. Total chooses
' between the stored allowance and a figure derived from overtime. IsExtend asks the database on
' every read.
Imports System.Data
Imports WELVALIA.CommonClass.dayoff
Imports WELVALIA.CommonClass.hum_userest
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Cron

Namespace hum_userest
''' <summary>
''' 人資請假單的時間關係
''' </summary>
''' <remarks>各請假目的, 時數等</remarks>
Public Class HumNoteItem
    Inherits IUserestItem

    Public Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

#Region "基礎屬性"
    Public Overrides ReadOnly Property Noteid() As Int32
        Get
            Return CType((m_Row("humnt_id")), Int32)
        End Get
    End Property

    Public Overrides ReadOnly Property Uid() As Int32
        Get
            Return CType((m_Row("humnt_uid")), Int32)
        End Get
    End Property

    Public Overrides ReadOnly Property Sdatetime() As Date
        Get
            Return CType((m_Row("humnt_sdatetime")), Date)
        End Get
    End Property

    Public Overrides ReadOnly Property Edatetime() As Date
        Get
            Return CType((m_Row("humnt_edatetime")), Date)
        End Get
    End Property

    ''' <summary>
    ''' Falls back to humnt_allow when either humor_addat or humor_addmt is null. Otherwise it
    ''' subtracts the deduction and the awards from the overtime, e.g. 16 - 4 - 2 = 10. The setter
    ''' writes only humnt_allow, which the getter returns only on the null branch.
    ''' </summary>
    Public Overrides Property Total() As Int32
        Get
            If m_Row("humor_addat") Is DBNull.Value _
            Or m_Row("humor_addmt") Is DBNull.Value Then
                Return CInt(m_Row("humnt_allow"))
            End If
            EZFn.DeBugWrite("humor_addat=" & m_Row("humor_addat"))
            EZFn.DeBugWrite("humor_addmt=" & m_Row("humor_addmt"))
            EZFn.DeBugWrite("humor_chiefAwards=" & m_Row("humor_chiefAwards"))
            Return m_Row("humor_addat") - m_Row("humor_addmt") - m_Row("humor_chiefAwards")
        End Get
        Set(ByVal Value As Int32)
            m_Row("humnt_allow") = Value
        End Set
    End Property

    ''' <summary>
    ''' Each read runs GetRestExtendCount, so the flag is true whenever the stored procedure counts
    ''' at least one extension for this note.
    ''' </summary>
    Public Overrides ReadOnly Property IsExtend() As Boolean
        Get
            Dim sum As Integer = GetRestExtendCount()
            If sum > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Runs a stored procedure on the humanly connection with this item's Noteid and casts the
    ''' scalar result to Integer.
    ''' </summary>
    Protected Function GetRestExtendCount() As Integer
        Dim dbInstance As Db.GenericDb = Db.GenericDb.GetDbInstance()
        dbInstance.NewCommand("humanly")
        dbInstance.CommandText = "[WELVALIA.CommonClass.hum_userest.IUserestItem_1]"
        dbInstance.CommandType = CommandType.StoredProcedure
        dbInstance.ParametersAdd("@__noteId", Noteid)
        Return CType(dbInstance.ExecuteScalar(), Integer)
    End Function

    Public Overrides ReadOnly Property Vaid() As Integer
        Get
            Return m_Row("humnt_vaid")
        End Get
    End Property
#End Region

End Class
End Namespace
