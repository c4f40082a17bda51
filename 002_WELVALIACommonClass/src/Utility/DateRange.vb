Namespace Utility
  ''' <summary>
  ''' The constructor and setters accept any pair of dates, including an end before the start.
  ''' </summary>
  Public Class DateRange
    Private m_StartDate As Date
    Private m_EndDate As Date
    Public Sub New(ByVal startDate As Date, ByVal endDate As Date)
      Me.m_StartDate = startDate
      Me.m_EndDate = endDate
    End Sub
    Public Property StartDate() As Date
      Get
        Return m_StartDate
      End Get
      Set(ByVal value As Date)
        Me.m_StartDate = value
      End Set
    End Property
    Public Property EndDate() As Date
      Get
        Return m_EndDate
      End Get
      Set(ByVal value As Date)
        Me.m_EndDate = value
      End Set
    End Property
    ''' <summary>
    ''' With eq 0 the test is strict, so ranges that only touch do not overlap: [Jan 1, Jan 10] and
    ''' [Jan 10, Jan 20] give False, while any nonzero eq counts the shared day and gives True.
    ''' </summary>
    Function IsOverlap(ByVal dr As DateRange, Optional ByVal eq As Integer = 0) As Boolean
      If eq = 0 Then
        If dr.StartDate.CompareTo(Me.EndDate) < 0 AndAlso dr.EndDate.CompareTo(Me.StartDate) > 0 Then
          Return True
        End If
      Else
        If dr.StartDate.CompareTo(Me.EndDate) <= 0 AndAlso dr.EndDate.CompareTo(Me.StartDate) >= 0 Then
          Return True
        End If
      End If
      Return False
    End Function
    ''' <summary>
    ''' True when dr lies inside this range; with eq 0 both of this range's ends must lie strictly
    ''' outside dr's, so an identical range gives False, while a nonzero eq allows shared endpoints.
    ''' </summary>
    Function IsInclude(ByVal dr As DateRange, Optional ByVal eq As Integer = 0) As Boolean
      If eq = 0 Then
        If Me.StartDate.CompareTo(dr.StartDate) < 0 AndAlso Me.EndDate.CompareTo(dr.StartDate) > 0 AndAlso Me.StartDate.CompareTo(dr.EndDate) < 0 AndAlso Me.EndDate.CompareTo(dr.EndDate) > 0 Then
          Return True
        End If
      Else
        If Me.StartDate.CompareTo(dr.StartDate) <= 0 AndAlso Me.EndDate.CompareTo(dr.StartDate) >= 0 AndAlso Me.StartDate.CompareTo(dr.EndDate) <= 0 AndAlso Me.EndDate.CompareTo(dr.EndDate) >= 0 Then
          Return True
        End If
      End If
      Return False
    End Function
    Public Shared Function GetDateRange(ByVal sdt As Date, ByVal edt As Date) As DateRange
      Return New DateRange(sdt, edt)
    End Function
  End Class
  ''' <summary>
  ''' Stores the two values as given, without parsing, and offers no comparison methods.
  ''' </summary>
  Public Class DateRangeString
    Private m_StartDate As String
    Private m_EndDate As String
    Public Sub New(ByVal startDate As String, ByVal endDate As String)
      Me.m_StartDate = startDate
      Me.m_EndDate = endDate
    End Sub
    Public Property StartDate() As String
      Get
        Return m_StartDate
      End Get
      Set(ByVal value As String)
        Me.m_StartDate = value
      End Set
    End Property
    Public Property EndDate() As String
      Get
        Return m_EndDate
      End Get
      Set(ByVal value As String)
        Me.m_EndDate = value
      End Set
    End Property
  End Class
End Namespace
