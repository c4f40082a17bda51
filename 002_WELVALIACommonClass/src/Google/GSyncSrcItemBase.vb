' Base class for an item that is synced with a Google calendar and described by one data row. The
' Row* properties read typed columns from that row. GetInstance chooses the concrete subclass from
' the row's eipgsh_srcItem value and builds it with the calendar service and the row. If that type
' cannot be loaded, it falls back to GSyncSrcItem_0. Subclasses do the work in Sync and SyncBatch.
Imports WELVALIA.CommonClass.Db
Imports Google.GData.Calendar
Imports WELVALIA.CommonClass.GroupLeader
Namespace Google
    Public MustInherit Class GSyncSrcItemBase

#Region " VariableParam"

        ''' <summary>
        ''' Nothing in this class assigns either field, so a subclass constructor has to store what
        ''' GetInstance passes it.
        ''' </summary>
        Protected ServiceValue As CalendarService
        ''' <summary>
        ''' Every Row* property reads this row, so all of them throw NullReferenceException until it
        ''' is set.
        ''' </summary>
        Protected RowValue As DataRow


        '0=刪除、1=新增、2=修改、9=完成
        Protected Enum SyncStatuss
            Del = 0
            Add = 1
            [Mod] = 2
            Done = 9
            ''' <summary>
            ''' The ReadyFor* members are aliases: ReadyForAdd equals Add (1), so a status value
            ''' cannot tell them apart.
            ''' </summary>
            ReadyForAdd = Add
            ReadyForDelete = Del
            ReadyForModify = [Mod]
        End Enum


#End Region
#Region " Property "
        Protected ReadOnly Property RowId() As Integer
            Get
                ' CInt and CStr throw InvalidCastException when the column holds DBNull.
                Return CInt(RowValue("eipgsh_id"))
            End Get
        End Property
        Protected ReadOnly Property RowUid() As Integer
            Get
                Return CInt(RowValue("eipgsh_uid"))
            End Get
        End Property


        Protected ReadOnly Property RowTarget() As Integer
            Get
                Return CInt(RowValue("eipgsh_target"))
            End Get
        End Property


        Protected ReadOnly Property RowTargetUri() As String
            Get
                Return CStr(RowValue("eipgsh_targetUri"))
            End Get
        End Property


        Protected ReadOnly Property RowEventId() As String
            Get
                Return CStr(RowValue("eipgsh_eventId"))
            End Get
        End Property


        Protected ReadOnly Property RowItemId() As String
            Get
                Return CStr(RowValue("eipgsh_srcItemId"))
            End Get
        End Property


        ''' <summary>
        ''' Compare with CInt(SyncStatuss.X): 0, 1, 2 and 9 line up with the enum.
        ''' </summary>
        Protected ReadOnly Property RowSyncStatus() As Integer
            Get
                Return CInt(RowValue("eipgsh_syncStatus"))
            End Get
        End Property


#End Region
#Region " Shared Function "
        ''' <summary>
        ''' to GSyncSrcItemBase instance 
        ''' </summary>
        Public Shared Function GetInstance(ByRef service As CalendarService, ByVal row As DataRow) As GSyncSrcItemBase
            '- 在autoCreate後，因為取出來的eipgsh_srcItem會有1,2,3...等，
            '  故在此處額外加上組件全名供app呼叫.
            Dim tType As Type
            Try
                ' srcItem 3 gives "WELVALIA.CommonClass.Google.GSyncSrcItem_3". With throwOnError
                ' True, a missing type raises an exception and lands in the Catch.
                tType = Type.GetType(CStr("WELVALIA.CommonClass.Google.GSyncSrcItem_" & row("eipgsh_srcItem")), True)
            Catch ex As Exception
                ' Any exception from the first lookup falls back here. If GSyncSrcItem_0 is also
                ' missing, this line throws and nothing catches it.
                tType = Type.GetType("WELVALIA.CommonClass.Google.GSyncSrcItem_0", True)
            End Try
            Dim params() As Object = {service, row}
            ' CreateInstance matches a constructor taking (CalendarService, DataRow). A subclass
            ' without one throws MissingMethodException.
            Return CType(Activator.CreateInstance(tType, params), GSyncSrcItemBase)
        End Function

#End Region
#Region " Function "


#End Region
#Region " Abstract Method "
        Public MustOverride Function Sync() As Boolean
        Public MustOverride Function SyncBatch() As Boolean
#End Region

    End Class
End Namespace
