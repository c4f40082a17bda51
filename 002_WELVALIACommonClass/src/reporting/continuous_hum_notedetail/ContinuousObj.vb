' Builds runs of consecutive days per user from detail rows and keeps only runs long enough. Rows
' enter through AddRow and merge into ContinuousDay objects; ProcessData optionally drops days
' under their minute quota and folds the rest into ContinuousGroup objects; ProcessContinue runs
' ProcessData and then removes groups shorter than a requested count. The indexer, Count,
' DataTable and FindGroup read the surviving groups, so they are meant for use after
' ProcessContinue or ProcessData.
Imports WELVALIA.CommonClass.Utility

Namespace reporting.continuous_hum_notedetail
    Public Class ContinuousObj
        Private arr As ArrayList
        Private arr_group As ArrayList
        Private m_IncludeHoliday As Boolean

        Public Sub New(ByVal includeHoliday As Boolean)
            arr = New ArrayList
            arr_group = New ArrayList
            m_IncludeHoliday = includeHoliday
        End Sub

        Public ReadOnly Property LastContinuousDay() As ContinuousDay
            Get
                ' Index Count - 1 throws on an empty list; AddRow checks Count before using this.
                Return CType(arr.Item(arr.Count - 1), ContinuousDay)
            End Get
        End Property

        Public Sub AddRow(ByVal row As IDetail)
            If arr.Count = 0 Then
                arr.Add(New ContinuousDay(row))
            Else
                ' Only the most recent day is compared, so rows must arrive sorted by user and
                ' then date; a row for an earlier date that arrives later starts a second
                ' ContinuousDay for that date.
                If LastContinuousDay.IsConform(row) Then
                    LastContinuousDay.AddRow(row)
                Else
                    arr.Add(New ContinuousDay(row))
                End If
            End If
        End Sub

        Public ReadOnly Property LastContinuousGroup() As ContinuousGroup
            Get
                Return CType(arr_group.Item(arr_group.Count - 1), ContinuousGroup)
            End Get
        End Property

        Private Sub AddGroup(ByVal day As ContinuousDay)
            If arr_group.Count = 0 Then
                arr_group.Add(New ContinuousGroup(day, m_IncludeHoliday))
            Else
                ' As with days, only the latest group is offered the new day, so days have to be
                ' fed in order; whether a day fits is decided by ContinuousGroup.IsConform.
                If LastContinuousGroup.IsConform(day) Then
                    LastContinuousGroup.AddDay(day)
                Else
                    arr_group.Add(New ContinuousGroup(day, m_IncludeHoliday))
                End If
            End If
        End Sub

        Protected ReadOnly Property IsRemoveNotFullDay() As Boolean
            Get
                ' Only the exact setting "0" keeps short days; any other value removes them.
                If Param.Current.Application("ContinuousObj.IsRemoveNotFullDay") = "0" Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        Public Sub ProcessData()
            If IsRemoveNotFullDay Then
                ' Removals are collected first and applied after the loop, because removing from
                ' an ArrayList during For Each over it throws InvalidOperationException.
                Dim arr_remove As New ArrayList
                For Each day As ContinuousDay In arr
                    If Not day.IsFullDay() Then
                        DeBugWrite("day.Dated=" & day.Dated)
                        DeBugWrite("day.IsFullDay()=" & day.IsFullDay())
                        arr_remove.Add(day)
                    End If
                Next
                For Each day As ContinuousDay In arr_remove
                    arr.Remove(day)
                Next
            End If
            ' Each call appends to arr_group without clearing it, and ProcessContinue already
            ' calls ProcessData, so running both adds every day to the groups twice.
            For Each day As ContinuousDay In arr
                AddGroup(day)
            Next
        End Sub

        Public Sub ProcessContinue(ByVal inCount As Integer, ByVal calMode As String)
            ProcessData()
            Dim arr_remove As New ArrayList
            For Each group As ContinuousGroup In arr_group
                ' Example with inCount 3: a group with Count 2 and VacationCount 1 is removed in
                ' mode "0" but kept in any other mode, since 2 + 1 is not below 3.
                If calMode = "0" Then
                    If group.Count < inCount Then
                        arr_remove.Add(group)
                    End If
                Else
                    If group.Count + group.VacationCount < inCount Then
                        arr_remove.Add(group)
                    End If
                End If
            Next
            For Each group As ContinuousGroup In arr_remove
                arr_group.Remove(group)
            Next
        End Sub

        Public ReadOnly Property DataTable() As DataTable
            Get
                Dim xml As New XmlParameter("root")
                For i As Integer = 0 To Me.Count - 1
                    xml.AddParam()
                    xml.AddParamValue("uid", Me(i).Uid, XmlParameterElementMode.Attribute)
                    ' serial is the group's position i, the same index the default property takes,
                    ' so returned rows can be matched back to a group.
                    xml.AddParamValue("serial", i, XmlParameterElementMode.Attribute)
                Next
                Dim MySql As Db.GenericDb = Db.GenericDb.GetDbInstance
                MySql.NewCommand("WELVALIA")
                MySql.CommandType = CommandType.StoredProcedure
                MySql.CommandText = "[WELVALIA.CommonClass.reporting.continuous_hum_notedetail.ContinuousObj_1]"
                MySql.ParametersAddNtext("@__xml", xml.InnerXml)
                Return MySql.GetDataTable("")
            End Get
        End Property

        Default Public ReadOnly Property ContinuousGroup(ByVal index As Integer) As ContinuousGroup
            Get
                Return CType(arr_group.Item(index), ContinuousGroup)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return arr_group.Count
            End Get
        End Property

        ''' <summary>
        ''' Scans every day of every group and returns the first group holding the note id, or
        ''' Nothing when no day has it.
        ''' </summary>
        Public Function FindGroup(ByVal noteId As Integer) As ContinuousGroup
            For i As Integer = 0 To Me.Count - 1
                For j As Integer = 0 To Me(i).Count - 1
                    If Me(i)(j).ContainsNoteId(noteId) Then
                        Return Me(i)
                    End If
                Next
            Next
            Return Nothing
        End Function
    End Class
End Namespace
