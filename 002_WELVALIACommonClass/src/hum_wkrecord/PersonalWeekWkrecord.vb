' Reads one user's work records from the humanly database, either for a week or for an explicit
' date range. PersonalWeekWkrecord keeps a uid and a week range; Initialize sets that week, and
' GetDataTable then passes the week's start and end dates to a stored procedure. GetDataTable adds
' two text columns and fills them row by row from the shared WkrecordClassset instance.
' PersonalWkrecord takes a uid and both dates directly. It totals the scheduled minutes of the
' rows it counts as work days and returns whole hours.
Imports System.Data

Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.humanly
Imports WELVALIA.CommonClass.Utility
Namespace hum_wkrecord
    Public Class PersonalWeekWkrecord
        Private m_Uid As Integer
        Private WeekRange As New TimeUtility.WeekRange ' Utility.TimeUtility.WeekRange

        Public Sub New(ByVal uid As Integer)
            m_Uid = uid

        End Sub
        ''' <summary>
        ''' Passes ptr on to WeekRange.Initialize. GetDataTable sends whatever Sdate and Edate the
        ''' range holds when it runs, so call this first to choose the week.
        ''' </summary>
        Sub Initialize(Optional ByVal ptr As Integer = 0)
            WeekRange.Initialize(ptr)
        End Sub

        Public Function GetDataTable() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.hum_wkrecord.PersonalWeekWkrecord_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__uid", m_Uid)
            db.ParametersAdd("@__sdate", WeekRange.Sdate)
            db.ParametersAdd("@__edate", WeekRange.Edate)
            Dim dt As DataTable = db.GetDataTable("")
            ' Columns added by name alone have type String, so IfCardFree and the message are
            ' stored in the row as text.
            dt.Columns.Add("examine")
            dt.Columns.Add("IfCardFree")

            ' A single instance is re-initialised for each row. IfCardFree and GetMessage
            ' therefore describe only the row most recently passed to Initialize, and must be read
            ' before the next Initialize call.
            Dim instance As WkrecordClassset = WkrecordClassset.GetInstance()
            For i As Integer = 0 To dt.Rows.Count - 1
                instance.Initialize(dt.Rows(i))
                dt.Rows(i)("IfCardFree") = instance.IfCardFree
                dt.Rows(i)("examine") = instance.GetMessage()
            Next
            Return dt

        End Function
    End Class

    Public Class PersonalWkrecord
        Public UidValue As Integer
        Public SdateValue As DateTime
        Public EdateValue As DateTime

        Public Sub New(ByVal uid As Integer, ByVal sdate As DateTime, ByVal edate As DateTime)
            UidValue = uid
            SdateValue = sdate
            EdateValue = edate
        End Sub

        ''' <summary>
        ''' Builds both structs from each row. A row is counted when IsSchedule is set, or otherwise
        ''' when it is not a holiday; both branches add the same amount. Aminps + Pminps is divided
        ''' with "/", which gives a Double, and the running total is rounded back to Integer on
        ''' every addition. For example, 240+240=480 gives 8, and 450 gives 7.5, which banker's
        ''' rounding turns into 8. Integer.Parse throws on a blank or non-numeric minute value.
        ''' </summary>
        Public ReadOnly Property GetWorkHours() As Integer
            Get
                Dim workHours As Integer = 0
                Dim wkrecordDt As DataTable = GetWkrecord()
                For Each dr As DataRow In wkrecordDt.Rows
                    Dim hws As New HumWkrecordStruct(dr)
                    Dim hcs As New hum_classset.HumClasssetStruct(dr)
                    'hws.IsSchedule = 1的当做节假日
                    If hws.IsSchedule Then
                        workHours += (Integer.Parse(hcs.Aminps) + Integer.Parse(hcs.Pminps)) / 60
                        Utility.EZFn.DeBugWrite("hws.IsSchedule=" & hws.IsSchedule)
                        Utility.EZFn.DeBugWrite("hws.Day=" & hws.Day.ToString("yyyy-MM-dd"))
                    ElseIf Not hws.IfHoliday Then
                        workHours += (Integer.Parse(hcs.Aminps) + Integer.Parse(hcs.Pminps)) / 60
                        Utility.EZFn.DeBugWrite("hws.IfHoliday=" & hws.IfHoliday)
                        Utility.EZFn.DeBugWrite("hws.Day=" & hws.Day.ToString("yyyy-MM-dd"))
                    End If

                    Utility.EZFn.DeBugWrite("workHours=" & workHours)
                Next
                Return workHours
            End Get
        End Property


        ''' <summary>
        ''' Runs the range procedure for UidValue. Its rows must carry the columns that both
        ''' HumWkrecordStruct and HumClasssetStruct read.
        ''' </summary>
        Protected Function GetWkrecord() As DataTable

            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.hum_wkrecord.PersonalWkrecord_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__sdate", SdateValue)
            db.ParametersAdd("@__edate", EdateValue)
            db.ParametersAdd("@__uid", UidValue)
            Dim dt As DataTable = db.GetDataTable("")
            Return dt
        End Function
    End Class
End Namespace
