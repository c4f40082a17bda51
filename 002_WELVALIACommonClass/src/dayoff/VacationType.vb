' Loads one vacation type by its id and exposes its settings as read-only properties. The
' constructor runs two stored procedures in sequence. The first fills dt_vacation, whose first row
' supplies nearly every property. The second collects the humva_id values of related types into
' slave_list, which SlaveList, VaidList and VaidListXML format. Among the properties that read the
' row, only IsMaster, Haverule and UploadDays check that a row exists, so the rest need IsHaveData
' to be true first. IsNeedReason is shared and queries by id without building an instance.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Db

Namespace dayoff
Public Class VacationType
  ''' <summary>
  ''' Id passed to the constructor; it is returned by Vaid and added to the list outputs.
  ''' </summary>
  Private vaid_val As Integer
  ''' <summary>
  ''' Result of the first query; row 0 holds the humva_* settings read by the properties below, and
  ''' an empty table makes IsHaveData false.
  ''' </summary>
  Private dt_vacation As DataTable
  ''' <summary>
  ''' humva_id values of related vacation types, stored as strings in query order.
  ''' </summary>
  Private slave_list As ArrayList
  Private day_mins As Integer


  ''' <summary>
  ''' Queries by id alone; returns True only when the scalar equals 1, and any other value gives
  ''' False.
  ''' </summary>
  Public Shared Function IsNeedReason(ByVal vaid As Integer) As Boolean
    Dim db As GenericDb = GenericDb.GetDbInstance()
    db.NewCommand("humanly")
    db.CommandText = "[WELVALIA.CommonClass.dayoff.VacationType_2]"
    db.CommandType = System.Data.CommandType.StoredProcedure
    db.ParametersAdd("@__vaid", vaid)
    If db.ExecuteScalar = 1 Then
      Return True
    Else
      Return False
    End If
  End Function

  Public Sub New(ByVal vaid As Integer)
    Me.vaid_val = vaid

    ' NewCommand opens each of the two queries on the same db instance, and the text, type and
    ' @__vaid parameter are set again after it.
    Dim db As GenericDb = GenericDb.GetDbInstance()
    db.NewCommand("humanly")
    db.CommandText = "[WELVALIA.CommonClass.dayoff.VacationData_1]"
    db.CommandType = System.Data.CommandType.StoredProcedure
    db.ParametersAdd("@__vaid", Me.vaid_val)
    Me.dt_vacation = db.GetDataTable("")

    Me.slave_list = New ArrayList()

    db.NewCommand("humanly")
    db.CommandText = "[WELVALIA.CommonClass.dayoff.VacationType_1]"
    db.CommandType = System.Data.CommandType.StoredProcedure
    db.ParametersAdd("@__vaid", Me.Vaid)
    EZFn.DeBugWrite("slave_list Vaid=" & vaid.ToString)
    ' Each row's humva_id is kept as a string; with no rows slave_list stays empty, and SlaveList
    ' then returns an empty string.
    With db.GetDataTable
      For _i As Integer = 0 To .Rows.Count - 1
        slave_list.Add(.Rows(_i)("humva_id").ToString)
      Next
    End With

    day_mins = 480

  End Sub

  Public ReadOnly Property SlaveList() As String
    Get
      ' Joins slave ids with ';' and no trailing separator, so ids 12 and 15 give "12;15".
      Dim sblist As System.Text.StringBuilder = New System.Text.StringBuilder
      For _j As Integer = 0 To Me.slave_list.Count - 1
        sblist.Append(Me.slave_list(_j).ToString)
        If _j <> Me.slave_list.Count - 1 Then
          sblist.Append(";")
        End If
      Next
      Return sblist.ToString
    End Get
  End Property

  Public ReadOnly Property VaidListXML() As String
    Get
      ' The object's own vaid becomes the first element, followed by one element per slave id,
      ' each carrying the id as a vaid attribute.
      Dim x As New XmlParameter("root")
      x.AddParam()
      x.AddParamValue("vaid", Me.Vaid, XmlParameterElementMode.Attribute)
      For _j As Integer = 0 To Me.slave_list.Count - 1
        x.AddParam()
        x.AddParamValue("vaid", Me.slave_list(_j), XmlParameterElementMode.Attribute)
      Next
      Return x.InnerXml
    End Get
  End Property

  Public ReadOnly Property VaidList() As String
    Get
      ' Slave ids come first and the own id last: slaves 12 and 15 with Vaid 7 give "12;15;7", and
      ' with no slaves the result is ";7".
      Return SlaveList & ";" & Me.Vaid
    End Get
  End Property

  Public ReadOnly Property IsMaster() As Boolean
    Get
      ' True only when a row exists and humva_master is 0; a missing row gives False instead of an
      ' exception.
      If Me.IsHaveData Then
        If Me.dt_vacation.Rows(0)("humva_master") = 0 Then
          Return True
        End If
      End If
      Return False
    End Get
  End Property

  Public ReadOnly Property IsHaveData() As Boolean
    Get
      If Me.dt_vacation.Rows.Count > 0 Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property Vaid() As Integer
    Get
      Return Me.vaid_val
    End Get
  End Property

  Public ReadOnly Property NeedOther() As Boolean
    Get
      ' Like most getters below, this reads row 0 directly and throws when the table is empty.
      Return Me.dt_vacation.Rows(0)("humva_needOther")
    End Get
  End Property

  Public ReadOnly Property FontColor() As String
    Get
      Return Me.dt_vacation.Rows(0)("humva_fontColor")
    End Get
  End Property

  Public ReadOnly Property PatternID() As Integer
    Get
      Return Me.dt_vacation.Rows(0)("humva_pattern")
    End Get
  End Property

  Public ReadOnly Property Code() As String
    Get
      Return Me.dt_vacation.Rows(0)("humva_code")
    End Get
  End Property

  Public ReadOnly Property Name() As String
    Get
      Return Me.dt_vacation.Rows(0)("humva_name")
    End Get
  End Property

  Public ReadOnly Property DayType() As Integer
    Get
      Return Me.dt_vacation.Rows(0)("humva_daytype")
    End Get
  End Property

  Public ReadOnly Property BaseTime() As Double
    Get
      Return Me.dt_vacation.Rows(0)("humva_basetime")
    End Get
  End Property

  Public ReadOnly Property Minimum() As Double
    Get
      Return Me.dt_vacation.Rows(0)("humva_minimum")
    End Get
  End Property

  Public ReadOnly Property Still() As Boolean
    Get
      ' Compares against the string "1", while HaveCustomize, NeedMemo, NeedReason and
      ' NeedLocation compare against the number 1.
      If Me.dt_vacation.Rows(0)("humva_still") = "1" Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property Upload() As Boolean
    Get
      If Me.dt_vacation.Rows(0)("humva_upload") = "1" Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property Upload(ByVal days As Integer) As Boolean
    Get
      ' True only when uploading is enabled and days reaches UploadDays: with UploadDays 3, days 3
      ' gives True and days 2 gives False.
      If Me.dt_vacation.Rows(0)("humva_upload") = "1" Then
        If days >= Me.UploadDays Then
          Return True
        End If
      End If
      Return False
    End Get
  End Property


  Public ReadOnly Property UploadDays() As Integer
    Get
      ' Returns 0 when no row exists; otherwise converts humva_uploadDays with CInt.
      If Me.dt_vacation.Rows.Count > 0 Then
        Return CInt(Me.dt_vacation.Rows(0)("humva_uploadDays"))
      Else
        Return 0
      End If
    End Get
  End Property

  Public ReadOnly Property Before() As Integer
    Get
      Return Me.dt_vacation.Rows(0)("humva_before")
    End Get
  End Property

  Public ReadOnly Property After() As Integer
    Get
      Return Me.dt_vacation.Rows(0)("humva_after")
    End Get
  End Property

  Public ReadOnly Property Haverule() As Boolean
    Get
      If Me.IsHaveData Then
        ' Like IsMaster, returns False rather than throwing when there is no row.
        If Me.dt_vacation.Rows(0)("humva_haverule") = "1" Then
          Return True
        End If
      End If
      Return False
    End Get
  End Property

  Public ReadOnly Property Multirules() As Boolean
    Get
      If Me.dt_vacation.Rows(0)("humva_multirules") = "1" Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property Master() As Integer
    Get
      Return Me.dt_vacation.Rows(0)("humva_master")
    End Get
  End Property

  Public ReadOnly Property AllowRestSource() As Integer
    Get
      Return Me.dt_vacation.Rows(0)("humva_allowRestSource")
    End Get
  End Property

  Public ReadOnly Property IsSpecial() As Boolean
    Get
      If Me.dt_vacation.Rows(0)("humva_special") = "1" Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property HaveCustomize() As Boolean
    Get
      If Me.dt_vacation.Rows(0)("humva_haveCustomize") = 1 Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property NeedMemo() As Boolean
    Get
      If Me.dt_vacation.Rows(0)("humva_needMemo") = 1 Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property NeedReason() As Boolean
    Get
      If Me.dt_vacation.Rows(0)("humva_needReason") = 1 Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property NeedLocation() As Boolean
    Get
      If Me.dt_vacation.Rows(0)("humva_needLocation") = 1 Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property CrossYearApplyTimeDueDate(ByVal sdatetime As Date) As Date
    Get
      ' The stored value is split on '/' into three numbers. The first is added to sdatetime's
      ' year as an offset, the second is the month and the third is the day. For example "1/3/31"
      ' yields 31 March of the year after sdatetime's year. Fewer than three parts, or parts that
      ' are not numbers, make parsing throw.
      Dim mmdd As String() = Me.dt_vacation.Rows(0)("humva_crossYearApplyTimeDueDate").ToString.Split("/")
      CrossYearApplyTimeDueDate = New Date(sdatetime.Year + Int32.Parse(mmdd(0)), Int32.Parse(mmdd(1)), Int32.Parse(mmdd(2)))
    End Get
  End Property

End Class
End Namespace
