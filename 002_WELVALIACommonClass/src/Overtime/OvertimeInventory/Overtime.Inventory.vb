' Splits the minutes of one overtime record into labour-law bands and adds them up per person.
' InventoryUtility takes the minutes and the hours already counted. On a vacation day it sends all
' of them to holiday hours. Otherwise it fills band A, then B, then C, and each band is tax-free
' or taxed depending on whether the running total has reached the no-tax bound. The result comes
' back as an InventoryStruct, and InventoryItem collects those structs for one uid, summing the
' band values on first read. Band sizes and the bound come from LaborLaw application parameters.
Imports System.Collections.Generic

Namespace Overtime.OvertimeInventory

    ''' <summary>
    ''' Collects InventoryStruct entries for one uid. AddItem updates TotalHours each time, but the
    ''' band totals are summed only once, on the first read of any of them, so items added
    ''' afterwards do not show up in those totals.
    ''' </summary>
    Public Class InventoryItem
        Private m_Name As String
        Public RoleName As String
        Public DepName As String
        Public WorkId As String

        Private m_HaveMeta As Boolean = False
        ''' <summary>
        ''' Setting Name raises HaveMeta; the public RoleName, DepName and WorkId fields do not.
        ''' </summary>
        Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                m_Name = value
                m_HaveMeta = True
            End Set
        End Property

        ReadOnly Property HaveMeta() As Boolean
            Get
                Return m_HaveMeta
            End Get
        End Property

        Private m_Uid As Integer
        ReadOnly Property Uid() As Integer
            Get
                Return m_Uid
            End Get
        End Property

        Private m_TotalHours As Double
        ReadOnly Property TotalHours() As Double
            Get
                Return m_TotalHours
            End Get
        End Property

        Private m_NoTaxA As Double = 0
        ReadOnly Property NoTaxA() As Object
            Get
                Calculate()
                Return m_NoTaxA
            End Get
        End Property

        Private m_NoTaxB As Double = 0
        ReadOnly Property NoTaxB() As Object
            Get
                Calculate()
                Return m_NoTaxB
            End Get
        End Property

        Private m_NoTaxC As Double = 0
        ReadOnly Property NoTaxC() As Object
            Get
                Calculate()
                Return m_NoTaxC
            End Get
        End Property

        Private m_TaxA As Double = 0
        ReadOnly Property TaxA() As Object
            Get
                Calculate()
                Return m_TaxA
            End Get
        End Property

        Private m_TaxB As Double = 0
        ReadOnly Property TaxB() As Object
            Get
                Calculate()
                Return m_TaxB
            End Get
        End Property

        Private m_TaxC As Double = 0
        ReadOnly Property TaxC() As Object
            Get
                Calculate()
                Return m_TaxC
            End Get
        End Property

        Private m_HolidayHours As Double = 0
        ReadOnly Property HolidayHours() As Object
            Get
                Calculate()
                Return m_HolidayHours
            End Get
        End Property

        Private m_List As New List(Of InventoryStruct)

        Public Sub New(ByVal uid As Integer)
            m_Uid = uid
        End Sub

        Public Sub AddItem(ByVal obj As InventoryStruct)
            m_TotalHours += obj.TotalHours
            m_List.Add(obj)
        End Sub

        Private m_Calculated As Boolean = False
        ''' <summary>
        ''' The m_Calculated guard makes this a one-time sum. The fields start at zero, so a single
        ''' pass over the list gives the totals.
        ''' </summary>
        Private Sub Calculate()
            If m_Calculated Then
                Return
            End If

            For i As Integer = 0 To Count - 1
                m_NoTaxA += m_List(i).NoTaxA
                m_NoTaxB += m_List(i).NoTaxB
                m_NoTaxC += m_List(i).NoTaxC
                m_TaxA += m_List(i).TaxA
                m_TaxB += m_List(i).TaxB
                m_TaxC += m_List(i).TaxC
                m_HolidayHours += m_List(i).HolidayHours
            Next

            m_Calculated = True
        End Sub

        ''' <summary>
        ''' Returns the most recently added entry; throws ArgumentOutOfRangeException when nothing
        ''' has been added.
        ''' </summary>
        ReadOnly Property LastItem() As InventoryStruct
            Get
                Return m_List(Count - 1)
            End Get
        End Property
        ReadOnly Property Count() As Integer
            Get
                Return m_List.Count
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds one record's split into bands. TotalHours adds all seven buckets, holiday hours
    ''' included.
    ''' </summary>
    Public Class InventoryStruct
        Public Uid As Integer
        Public Id As String
        Public NoTaxA As Double = 0
        Public NoTaxB As Double = 0
        Public NoTaxC As Double = 0
        Public TaxA As Double = 0
        Public TaxB As Double = 0
        Public TaxC As Double = 0
        Public HolidayHours As Double = 0
        Public TargetDate As DateTime

        ReadOnly Property TotalHours() As Double
            Get
                Return NoTaxA + NoTaxB + NoTaxC + TaxA + TaxB + TaxC + HolidayHours
            End Get
        End Property
    End Class

    Public Class InventoryUtility

#Region "Helper"
        ''' <summary>
        ''' Each of these helpers reads Param on every access and relies on a late-bound conversion
        ''' of the stored setting, so a value that is not numeric throws.
        ''' </summary>
        Shared ReadOnly Property RangeA() As Integer
            Get
                Return Param.Current.Application("LaborLaw.RangeA")
            End Get
        End Property

        Shared ReadOnly Property RangeATimes() As Double
            Get
                Return Param.Current.Application("LaborLaw.RangeATimes")
            End Get
        End Property

        Shared ReadOnly Property RangeB() As Integer
            Get
                Return Param.Current.Application("LaborLaw.RangeB")
            End Get
        End Property

        Shared ReadOnly Property RangeBTimes() As Double
            Get
                Return Param.Current.Application("LaborLaw.RangeBTimes")
            End Get
        End Property

        Shared ReadOnly Property RangeCTimes() As Double
            Get
                Return Param.Current.Application("LaborLaw.RangeCTimes")
            End Get
        End Property

        Shared ReadOnly Property NoTaxBound() As Integer
            Get
                Return Param.Current.Application("LaborLaw.NoTaxBound")
            End Get
        End Property

        Sub New()
        End Sub

        ''' <summary>
        ''' Working state for one calculation. GetInventoryStruct resets it through Initialize on
        ''' every call, so concurrent calls on one instance would overwrite each other's values.
        ''' </summary>
        Private m_Uid As Integer
        Private m_TargetDate As DateTime
        Private m_Addat As Integer
        Private m_AddatHours As Double
        Private m_NoTaxA As Double
        Private m_NoTaxB As Double
        Private m_NoTaxC As Double
        Private m_TaxA As Double
        Private m_TaxB As Double
        Private m_TaxC As Double
        Private m_HolidayHours As Double

        Private Sub Initialize(ByVal uid As Integer, ByVal targetDate As DateTime, ByVal addat As Integer)
            m_Uid = uid
            m_TargetDate = targetDate
            m_Addat = addat
            ' Converts minutes to hours as a Double, so 90 minutes give 1.5.
            m_AddatHours = addat / 60.0
            m_NoTaxA = 0
            m_NoTaxB = 0
            m_NoTaxC = 0
            m_TaxA = 0
            m_TaxB = 0
            m_TaxC = 0
            m_HolidayHours = 0
        End Sub

        ''' <summary>
        ''' Hours counted before this record. GetInventoryStruct sets it; Initialize does not reset
        ''' it.
        ''' </summary>
        Private m_TotalHours As Double = 0
        ''' <summary>
        ''' Running total: the prior hours plus whatever has been put into the buckets so far. It
        ''' grows as ProcessA and ProcessB fill their bands.
        ''' </summary>
        Private ReadOnly Property TotalHours() As Double
            Get
                Return m_TotalHours + m_NoTaxA + m_NoTaxB + m_NoTaxC + m_TaxA + m_TaxB + m_TaxC + m_HolidayHours
            End Get
        End Property

        ''' <summary>
        ''' Steps run in order: Initialize clears the buckets, totalHours is stored,
        ''' ProcessInventory fills the buckets, and the values are copied into a new struct. Id is
        ''' left unset. The instance's band properties keep showing the values from the last call.
        ''' </summary>
        Public Function GetInventoryStruct(ByVal uid As Integer, ByVal targetDate As DateTime, ByVal addat As Integer, ByVal totalHours As Double) As InventoryStruct
            Initialize(uid, targetDate, addat)
            m_TotalHours = totalHours

            ProcessInventory()

            Dim obj As New InventoryStruct
            obj.Uid = m_Uid

            obj.NoTaxA = m_NoTaxA
            obj.NoTaxB = m_NoTaxB
            obj.NoTaxC = m_NoTaxC
            obj.TaxA = m_TaxA
            obj.TaxB = m_TaxB
            obj.TaxC = m_TaxC
            obj.HolidayHours = m_HolidayHours

            obj.TargetDate = targetDate

            Return obj
        End Function

        ''' <summary>
        ''' Asks Humanly.HumanlyUtility.Isvacation about this uid and target date.
        ''' </summary>
        Private ReadOnly Property IfHoliday() As Boolean
            Get
                Return Humanly.HumanlyUtility.Isvacation(m_Uid, m_TargetDate)
            End Get
        End Property
#End Region

        Public ReadOnly Property NoTaxA() As Double
            Get
                Return m_NoTaxA
            End Get
        End Property

        Public ReadOnly Property NoTaxB() As Double
            Get
                Return m_NoTaxB
            End Get
        End Property

        Public ReadOnly Property NoTaxC() As Double
            Get
                Return m_NoTaxC
            End Get
        End Property

        Public ReadOnly Property TaxA() As Double
            Get
                Return m_TaxA
            End Get
        End Property

        Public ReadOnly Property TaxB() As Double
            Get
                Return m_TaxB
            End Get
        End Property

        Public ReadOnly Property TaxC() As Double
            Get
                Return m_TaxC
            End Get
        End Property

        Public ReadOnly Property HolidayHours() As Double
            Get
                Return m_HolidayHours
            End Get
        End Property

        ''' <summary>
        ''' On a vacation day all minutes go to HolidayHours and the bands are skipped; m_AddatHours
        ''' is not reduced in that case. Otherwise bands A, B and C fill in that order, each taking
        ''' from what the one before left.
        ''' </summary>
        Private Sub ProcessInventory()
            If IfHoliday Then
                m_HolidayHours = m_Addat / 60.0
                Return
            End If

            ProcessA()
            ProcessB()
            ProcessC()
        End Sub

        ''' <summary>
        ''' Takes up to RangeA hours into band A. Whether they are taxed is decided from the running
        ''' total at this moment.
        ''' </summary>
        Private Sub ProcessA()
            If NeedGoOut() Then
                Return
            End If
            If Not IfNeedTax Then
                If m_AddatHours <= RangeA Then
                    m_NoTaxA = m_AddatHours
                Else
                    m_NoTaxA = RangeA
                End If
                m_AddatHours -= m_NoTaxA
            Else
                If m_AddatHours <= RangeA Then
                    m_TaxA = m_AddatHours
                Else
                    m_TaxA = RangeA
                End If
                m_AddatHours -= m_TaxA
            End If

        End Sub

        ''' <summary>
        ''' Works like band A with RangeB, but IfNeedTax is checked again after band A is filled, so
        ''' the two bands can differ. Example: 45 prior hours, bound 46, RangeA 2, RangeB 2 and 180
        ''' minutes. A sees 45 &lt; 46, so NoTaxA = 2 and 1 hour is left. B sees 47 &gt;= 46, so
        ''' TaxB = 1 and nothing is left. C then exits early.
        ''' </summary>
        Private Sub ProcessB()
            If NeedGoOut() Then
                Return
            End If
            If Not IfNeedTax Then
                If m_AddatHours <= RangeB Then
                    m_NoTaxB = m_AddatHours
                Else
                    m_NoTaxB = RangeB
                End If
                m_AddatHours -= m_NoTaxB
            Else
                If m_AddatHours <= RangeB Then
                    m_TaxB = m_AddatHours
                Else
                    m_TaxB = RangeB
                End If
                m_AddatHours -= m_TaxB
            End If
        End Sub

        ''' <summary>
        ''' Band C has no limit and takes all remaining hours, so the remainder ends at zero. A
        ''' remainder other than zero is written out through Utility.EZFn.Write.
        ''' </summary>
        Private Sub ProcessC()
            If NeedGoOut() Then
                Return
            End If

            If Not IfNeedTax Then
                m_NoTaxC = m_AddatHours
                m_AddatHours -= m_NoTaxC
            Else
                m_TaxC = m_AddatHours
                m_AddatHours -= m_TaxC
            End If

            If m_AddatHours <> 0 Then
                Utility.EZFn.Write("AddatHours != 0 :" & m_AddatHours)
            End If
        End Sub

        ''' <summary>
        ''' Stops a band when no hours are left. A negative remainder is also written out and
        ''' treated as finished, which leaves the later bands at zero.
        ''' </summary>
        Private Function NeedGoOut() As Boolean
            If m_AddatHours = 0 Then
                Return True
            End If

            If m_AddatHours < 0 Then
                Utility.EZFn.Write("m_AddatHours < 0 :" & m_AddatHours)
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' True once the prior hours plus the hours already banded in this call reach NoTaxBound;
        ''' reaching the bound exactly counts as taxed.
        ''' </summary>
        Private ReadOnly Property IfNeedTax() As Boolean
            Get
                Return TotalHours >= NoTaxBound
            End Get
        End Property

    End Class

End Namespace
