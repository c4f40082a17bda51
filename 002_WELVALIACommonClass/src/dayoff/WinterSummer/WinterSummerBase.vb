' Base class for computing a vacation day entitlement for one vacation id and one employee. It
' keeps the constructor inputs (vaid, the default m_Days, the date m_Arrdate and the user data).
' On first use it loads the period row (humsv_sdate, humsv_edate, humsv_days) and the joint dates
' for that vaid. Subclasses implement GetDays, IsPropotion and TakeOff, and may override Sdate,
' Edate, Days and ServiceDays. The period properties read row 0, so the vaid must return at least
' one row.
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Utility

Namespace dayoff.WinterSummer
Public MustInherit Class WinterSummerBase
  Protected m_Arrdate As DateTime
  Protected m_Days As Double
  Protected m_VacationDt As DataTable
  Protected m_Vaid As Integer
  Protected m_userInfo As ClassUserData
  Private m_JointDate As JointVacation
  Protected m_TakeOff As Integer = 0

  ''' <summary>
  ''' True only when the WELVALIA.debug application value equals "1".
  ''' </summary>
  Protected Function IsDebug() As Boolean
    If Current.Application("WELVALIA.debug") = "1" Then
      Return True
    Else
      Return False
    End If
  End Function

  Public Shared Function GetVacation(ByVal id As Integer) As DataTable
    Dim db As GenericDb = GenericDb.GetDbInstance
    db.NewCommand("humanly")
    db.CommandText = "[WELVALIA.humanly.hum_vacation.SummerVacation_2]"
    db.CommandType = CommandType.StoredProcedure
    db.ParametersAdd("@__id", id)
    Return db.GetDataTable
  End Function

  Public Shared Function GetVacationFromVaid(ByVal vaid As Integer) As DataTable
    Dim db As GenericDb = GenericDb.GetDbInstance
    db.NewCommand("humanly")
    db.CommandText = "[WELVALIA.CommonClass.dayoff.WinterSummer.WinterSummerBase_1]"
    db.CommandType = CommandType.StoredProcedure
    db.ParametersAdd("@__vaid", vaid)
    Return db.GetDataTable
  End Function

  ''' <summary>
  ''' The class is chosen by appending the "WinterSummer.Mode" setting to "WinterSummer". If the
  ''' setting is missing or names no type, WinterSummerYm is used. The chosen type needs a public
  ''' constructor taking (Integer, Double, Date, ClassUserData) in that order, or CreateInstance
  ''' throws.
  ''' </summary>
  Public Shared Function GetWinterSummerDays(ByVal vaid As Integer, ByVal days As Double, ByVal arrdate As Date, ByVal userInfo As ClassUserData) As WinterSummerBase
    Dim t As Type
    Try
      t = Type.GetType("WELVALIA.CommonClass.dayoff.WinterSummer.WinterSummer" & Current.Application("WinterSummer.Mode").ToString, True)
    Catch ex As Exception
      t = Type.GetType("WELVALIA.CommonClass.dayoff.WinterSummer.WinterSummerYm", True)
    End Try

    Dim arg() As Object = New Object() {vaid, days, arrdate, userInfo}

    Return DirectCast(Activator.CreateInstance(t, arg), WinterSummerBase)
  End Function

  Public Sub New(ByVal vaid As Integer, ByVal days As Double, ByVal arrdate As Date, ByVal userInfo As ClassUserData)
    m_Vaid = vaid
    m_Days = days
    m_Arrdate = arrdate
    m_userInfo = userInfo
  End Sub

  ''' <summary>
  ''' Created and loaded by vaid on first access, then reused for the life of the object.
  ''' </summary>
  Protected ReadOnly Property JointDate() As JointVacation
    Get
      If m_JointDate Is Nothing Then
        m_JointDate = New JointVacation
        m_JointDate.FromVaid(m_Vaid)
      End If
      Return m_JointDate
    End Get
  End Property

  Protected ReadOnly Property VacationDt() As DataTable
    Get
      ' Queried once; later reads reuse the cached table.
      If m_VacationDt Is Nothing Then
        m_VacationDt = GetVacationFromVaid(m_Vaid)
      End If
      Return m_VacationDt
    End Get
  End Property

  Protected Overridable ReadOnly Property Sdate() As DateTime
    Get
      Return VacationDt.Rows(0)("humsv_sdate")
    End Get
  End Property

  Protected Overridable ReadOnly Property Edate() As DateTime
    Get
      Return VacationDt.Rows(0)("humsv_edate")
    End Get
  End Property

  ''' <summary>
  ''' Days, read from humsv_days, is the basis for proration; it differs from m_Days, which the
  ''' prorating subclasses return unchanged when no proration applies.
  ''' </summary>
  Protected Overridable ReadOnly Property Days() As Double
    Get
      Return VacationDt.Rows(0)("humsv_days")
    End Get
  End Property

  Protected ReadOnly Property TotalDays() As Integer
    Get
      EZFn.DeBugWrite("起算日arrDate=" & Sdate)
      EZFn.DeBugWrite("結算日Edate=" & Edate)
      EZFn.DeBugWrite("TotalDays() =" & (Edate.Subtract(Sdate).TotalDays + 1).ToString)
      ' Counts both ends, so an Sdate and Edate one day apart give 2; the Double result is
      ' converted implicitly to Integer.
      Return Edate.Subtract(Sdate).TotalDays + 1
    End Get
  End Property

  Protected Overridable ReadOnly Property ServiceDays() As Integer
    Get
      ' Inclusive count from m_Arrdate to Edate: an arrival on Edate itself gives 1, and a later
      ' arrival gives 0 or less.
      Return Edate.Subtract(m_Arrdate).TotalDays + 1
    End Get
  End Property

  Public MustOverride Function GetDays() As Double

  ''' <summary>
  ''' Decides whether GetDays prorates; WinterSummerRalvivel and WinterSummerBelnevo also fill
  ''' Months here.
  ''' </summary>
  Protected MustOverride Function IsPropotion() As Boolean
  Protected MustOverride ReadOnly Property TakeOff() As Integer
End Class
End Namespace
