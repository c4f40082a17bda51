' Replaces overtime card processing for records whose Vaid is 3; every other Vaid goes to the
' inherited Process. For Vaid 3 it first needs at least one punch in the shift's widened signing
' window. DayCardLog reads that window once and caches it. It then queries the overtime window
' through RangeCardLog, taking the clock-in from the earliest front punch and the clock-out from
' the latest after punch. RangeCardLog keeps only its latest result in RangeCardlogDt, so each
' read in Process sees whichever query ran last.
Imports WELVALIA.CommonClass.hum_classset
Imports WELVALIA.CommonClass.hum_wkrecord
Imports WELVALIA.CommonClass.Db

Namespace CardLog
    Public Class OvrecordProcessor23CardDallaLia
        Inherits OvrecordProcessor23Card
#Region "Constructor"
        Public Sub New(ByVal wkrecord As HumWkrecordStruct, ByVal classset As HumClasssetStructWrap)
            MyBase.New(wkrecord, classset)
            Utility.EZFn.DeBugWrite("OvrecordProcessor23CardDallaLia")
        End Sub
#End Region

#Region " 一例一休 "

#Region "Process"
        Public Overrides Function Process() As Boolean
            ' Only Vaid 3 takes the path below; any other value returns whatever the base class
            ' computes.
            If OverTimeObject.Vaid <> 3 Then
                Return MyBase.Process()
            End If

            Utility.EZFn.DeBugWrite("假日加班/TypeName=" & Me.GetType().Namespace & "." & Me.GetType().Name & "AND OverTimeObject.Vaid=3")

            ' DayCardLog queries only on its first read; later reads on the same instance reuse
            ' CardlogDt.
            If DayCardLog.Rows.Count = 0 Then
                Utility.EZFn.DeBugWrite("未有刷卡紀錄,不用算了")
                Return False
            End If

            ' Type 1 makes RangeCardLog use the VacationRangeHour setting instead of RangeHour.
            Dim signRage As Integer = 1

            If RangeCardLog(signRage).Rows.Count = 0 Then
                Return False
            End If
            Utility.EZFn.DeBugWrite("TotalminSignt:" & RangeCardlogDt.Rows(0)("TotalminSignt"))
            Utility.EZFn.DeBugWrite("TotalmaxSignt:" & RangeCardlogDt.Rows(0)("TotalmaxSignt"))
            Utility.EZFn.DeBugWrite("FrontminSignt:" & RangeCardlogDt.Rows(0)("FrontminSignt"))
            Utility.EZFn.DeBugWrite("AftermaxSignt:" & RangeCardlogDt.Rows(0)("AftermaxSignt"))
            Utility.EZFn.DeBugWrite("minSignt:" & RangeCardlogDt.Rows(0)("minSignt"))
            Utility.EZFn.DeBugWrite("maxSignt:" & RangeCardlogDt.Rows(0)("maxSignt"))

            ' The clock-in is read from the VacationRangeHour query, because RangeCardlogDt still
            ' holds its rows at this point.
            OverTimeObject.InDatetimeObject.SetValue(CDate(RangeCardlogDt.Rows(0)("FrontminSignt")), "0")
            ' RangeCardLog(0) runs first inside this AndAlso and replaces RangeCardlogDt with the
            ' RangeHour query, so the equality test and the clock-out read that newer row. No
            ' rows, or equal total min and max (a single punch), return False.
            If RangeCardLog(0).Rows.Count > 0 AndAlso RangeCardlogDt.Rows(0)("TotalminSignt") <> RangeCardlogDt.Rows(0)("TotalmaxSignt") Then
                OverTimeObject.OutDatetimeObject.SetValue(CDate(RangeCardlogDt.Rows(0)("AftermaxSignt")), "0")
            Else
                Utility.EZFn.DeBugWrite("當日未有二筆刷卡紀錄,不用算了")
                Return False
            End If

            Utility.EZFn.DeBugWrite("OverTimeObject.Addat =" & OverTimeObject.Addat)
            ' Addat is read only after both times are set; zero returns False even though punches
            ' were found.
            If OverTimeObject.Addat = 0 Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Rows of the latest RangeCardLog call; every call overwrites it.
        ''' </summary>
        Private RangeCardlogDt As DataTable
        ''' <summary>
        ''' Queries with the overtime's own start and end, not the widened shift window of
        ''' DayCardLog. Type 1 selects VacationRangeHour and any other value keeps RangeHour. Each
        ''' call goes to the database again.
        ''' </summary>
        Protected Function RangeCardLog(Optional ByVal type As Integer = 0) As DataTable
            Dim commonDb As GenericDb = GenericDb.GetDbInstance()
            Dim signRage As Integer = Param.Current.Application("CardLogProcessor.RangeHour")

            If type = 1 Then
                signRage = Param.Current.Application("CardLogProcessor.VacationRangeHour")
            End If

            commonDb.NewCommand("dcard")
            commonDb.CommandText = "[WELVALIA.CommonClass.CardLog.OvrecordMethodTemplateGARMENIA_1]"
            commonDb.CommandType = CommandType.StoredProcedure
            commonDb.ParametersAdd("@__uid", Wkrecord.Uid)
            commonDb.ParametersAdd("@__sdatetime", OverTimeObject.Sdatetime)
            commonDb.ParametersAdd("@__edatetime", OverTimeObject.Edatetime)
            commonDb.ParametersAdd("@__signRange", signRage)
            Utility.EZFn.DeBugWrite("set @__uid=" & Wkrecord.Uid)
            Utility.EZFn.DeBugWrite("set @__sdatetime=" & OverTimeObject.Sdatetime)
            Utility.EZFn.DeBugWrite("set @__edatetime=" & OverTimeObject.Edatetime)
            Utility.EZFn.DeBugWrite("set @__signRange=" & signRage)

            RangeCardlogDt = commonDb.GetDataTable()

            Return RangeCardlogDt
        End Function

        ''' <summary>
        ''' Cache for DayCardLog; Nothing until the first read.
        ''' </summary>
        Private CardlogDt As DataTable
        Protected ReadOnly Property DayCardLog() As DataTable
            Get
                If CardlogDt Is Nothing Then
                    Dim commonDb As GenericDb = GenericDb.GetDbInstance()
                    commonDb.NewCommand("dcard")
                    commonDb.CommandText = "[WELVALIA.CommonClass.CardLog.OvrecordProcessor2_2]"
                    commonDb.CommandType = CommandType.StoredProcedure

                    commonDb.ParametersAdd("@__uid", Wkrecord.Uid)
                    commonDb.ParametersAdd("@__sdatetime", Sdatetime)
                    commonDb.ParametersAdd("@__edatetime", Edatetime)
                    Utility.EZFn.DeBugWrite("假日加班抓刷卡記錄範圍")
                    Utility.EZFn.DeBugWrite("set @__sdatetime=" & Sdatetime)
                    Utility.EZFn.DeBugWrite("set @__edatetime=" & Edatetime)

                    CardlogDt = commonDb.GetDataTable()
                End If

                Return CardlogDt
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Shadows the base member: sign start moved earlier by AmstExtend minutes, e.g. 08:00 with
        ''' 30 gives 07:30.
        ''' </summary>
        Protected Overridable Shadows ReadOnly Property Sdatetime() As DateTime
            Get
                Dim signstartDatetime As DateTime

                signstartDatetime = DateAdd(DateInterval.Minute, p_Classset.AmstExtend * -1, p_Classset.SignstartDatetime)

                Return signstartDatetime
            End Get
        End Property

        ''' <summary>
        ''' Sign end moved later by PmetExtend minutes, e.g. 18:00 with 60 gives 19:00.
        ''' </summary>
        Protected Overridable Shadows ReadOnly Property Edatetime() As DateTime
            Get
                Dim signEndDatetime As DateTime
                signEndDatetime = DateAdd(DateInterval.Minute, p_Classset.PmetExtend, p_Classset.SignendDatetime)
                Return signEndDatetime
            End Get
        End Property


#End Region

    End Class
End Namespace
