' Wraps one overtime-note DataRow and turns it, together with punch-in and punch-out times, into
' minutes of overtime. Callers such as OvrecordMethodTemplateBase.ProcessStart build one per row.
' Before reading results, they may replace the in and out time objects or add minutes through
' AddExtraAddt. Addt measures the punched span. Addat turns that span into granted minutes by
' capping with ApplyMins and Allow, deducting EatTime and rounding to the grant unit, and Addmt
' passes Addat on only when Flag marks it as money-bearing. Application settings pick the
' branches, and a per-organization rule from HumNoteOvertimeAddatBase can force the grant to zero.
Imports System.Web

Namespace CardLog
Public Class HumNoteOvertime
    ''' <summary>
    ''' Source row; every property reads it on each access, so the row must carry the humnt_*
    ''' columns used below, and humwr_date as well whenever WkrecordDate is read.
    ''' </summary>
    Private __row As DataRow
    ''' <summary>
    ''' Punch-in and punch-out holders; Addt and the punch-checked branch of Addat return 0 while
    ''' either one lacks a value.
    ''' </summary>
    Private __stimeobj, __etimeobj As DatetimeObject
    ''' <summary>
    ''' When True and the HumNoteOvertime.VisafreeGetApplyMins setting is "1", Addt and Addat ignore
    ''' the punch span and use ApplyMins instead.
    ''' </summary>
    Public Visafree As Boolean = False
    Protected Humclassset As hum_classset.HumClasssetStruct
    ''' <summary>
    ''' Used as minutes: BetweenAddinRange moves the note start back by this amount.
    ''' </summary>
    Private ReadOnly Property OvertimeRange() As Integer
        Get
            Return CardLogUtility.OvertimeRange
        End Get
    End Property
    ''' <summary>
    ''' Only a note whose IsOutDoor is True (origin 2 or verify 4) gets its own start and end as
    ''' in/out times; any other note keeps fresh objects until a caller sets them through
    ''' InDatetimeObject and OutDatetimeObject. IsOutDoor reads the row here, so humnt_origin and
    ''' humnt_verify must be present at construction.
    ''' </summary>
    Sub New(ByVal row As DataRow)
        Me.__row = row
        Me.__stimeobj = New DatetimeObject
        Me.__etimeobj = New DatetimeObject

        If Me.IsOutDoor Then
            Me.__stimeobj.Datetime = Sdatetime
            Me.__etimeobj.Datetime = Edatetime
        End If
    End Sub
    Public ReadOnly Property Noteid() As Integer
        Get
            Return __row("humnt_id")
        End Get
    End Property
    Public ReadOnly Property Uid() As Integer
        Get
            Return __row("humnt_uid")
        End Get
    End Property
    Public ReadOnly Property Sdate() As Date
        Get
            Return CType(__row("humnt_sd"), Date)
        End Get
    End Property
    Public ReadOnly Property Sdatetime() As Date
        Get
            Return CType(__row("humnt_sdatetime"), Date)
        End Get
    End Property
    Public ReadOnly Property Edatetime() As Date
        Get
            Return CType(__row("humnt_edatetime"), Date)
        End Get
    End Property
    ''' <summary>   抵退金額  </summary>
    Public ReadOnly Property Money() As Integer
        Get
            Return __row("humnt_money")
        End Get
    End Property
    ''' <summary>   允許加班時數  </summary>
    Public ReadOnly Property Allow() As Integer
        Get
            Return __row("humnt_allow")
        End Get
    End Property
    Public ReadOnly Property HumorAddat() As Integer
        Get
            ' A DBNull column yields 0 instead of failing the Integer conversion.
            Return CInt(IIf(__row("humor_addat") Is DBNull.Value, 0, __row("humor_addat")))
        End Get
    End Property
    '計時卡日期sd
    Public ReadOnly Property WkrecordDate() As Date
        Get
            ' humwr_date is not a note column: ProcessStart adds it to the query result and fills
            ' it with the work-record day.
            Return __row("humwr_date")
        End Get
    End Property
    ''' <summary>
    ''' True when span lies in [Sdatetime minus OvertimeRange minutes, Edatetime). Example: start
    ''' 18:00, end 20:00 and range 30 accept 17:30 inclusive up to 20:00 exclusive.
    ''' </summary>
    Public Function BetweenAddinRange(ByVal span As Date) As Boolean
        If span >= Me.Sdatetime.AddMinutes(-(OvertimeRange)) And span < Me.Edatetime Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Only a lower bound: any time strictly after Sdatetime counts, however late, and Sdatetime
    ''' itself does not.
    ''' </summary>
    Public Function BetweenAddoutRange(ByVal span As Date) As Boolean
        If span > Me.Sdatetime Then
            Return True
        Else
            Return False
        End If
    End Function
    Public ReadOnly Property ApplyMins() As Integer
        Get
            Return CInt(__row("humnt_total"))
        End Get
    End Property
    ''' <summary>
    ''' 0:申請中, 1:初核, 2:核准, 3:不同意核准, 4:銷假請假
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property Verify() As Integer
        Get
            Return CInt(__row("humnt_verify"))
        End Get
    End Property
    ''' <summary>進入時間物件  </summary>
    Public Property InDatetimeObject() As DatetimeObject
        Get
            Return Me.__stimeobj
        End Get
        Set(ByVal value As DatetimeObject)
            Me.__stimeobj = value
        End Set
    End Property
    ''' <summary>退出時間物件  </summary>
    Public Property OutDatetimeObject() As DatetimeObject
        Get
            Return Me.__etimeobj
        End Get
        Set(ByVal value As DatetimeObject)
            Me.__etimeobj = value
        End Set
    End Property
    ''' <summary>
    ''' Recomputed on every read. Example of the punch path: in 18:05 and out 20:47 give 162
    ''' minutes; with 10 extra minutes from AddExtraAddt the result is 172, and a negative total is
    ''' raised to 0. Fractional minutes go through VB's implicit Integer conversion, which rounds to
    ''' the nearest value.
    ''' </summary>
    Public ReadOnly Property Addt() As Integer
        Get
            ' 取得實際請假時數
            Me.Humclassset = New WELVALIA.CommonClass.hum_classset.HumClasssetStruct(humanly.HumanlyUtility.GetClasssetid(Me.Uid, Me.Sdate))
            Dim classset As New WELVALIA.CommonClass.hum_classset.HumClasssetStructWrap(Me.Humclassset, Me.Sdate)

            ' A missing punch time ends the calculation before the Visafree shortcut, so even a
            ' Visafree note returns 0 unless both times are set.
            If Not Me.__stimeobj.HasValue Or Not Me.__etimeobj.HasValue Then
                Return 0
            ElseIf Me.Visafree And Param.Current.Application("HumNoteOvertime.VisafreeGetApplyMins") = "1" Then
                Return Me.ApplyMins
            Else
                Dim e As Date = Me.__etimeobj.Datetime
                Dim ends7d As TimeSpan = e.Subtract(Me.__stimeobj.Datetime)
                Return Math.Max(ends7d.TotalMinutes + Me.ExtraAddt, 0)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Granted minutes. Each read recomputes Addt several times, starting with the debug line, so a
    ''' caller that needs the value more than once should keep it.
    ''' </summary>
    Public ReadOnly Property Addat() As Integer
        Get

            Utility.EZFn.DeBugWrite("******Addat核發時數計算******")
            Utility.EZFn.DeBugWrite("ApplyMins=" & ApplyMins)
            Utility.EZFn.DeBugWrite("EatTime=" & EatTime)
            Utility.EZFn.DeBugWrite("Addt=" & Addt)

            ' The rule instance is chosen once per application from the
            ' OvertimeAddatBase.Orgaznize setting; when it returns True no other rule runs.
            If HumNoteOvertimeAddatBase.GetInstance.IsSetAddatZero(Me) Then
                Return 0
            ElseIf Me.Visafree And Param.Current.Application("HumNoteOvertime.VisafreeGetApplyMins") = "1" Then
                ' With Vaid 3, a positive Allow smaller than the applied minutes replaces them;
                ' Allow 0 leaves them uncapped.
                If Me.Vaid = 3 AndAlso Me.Allow > 0 And Me.Allow < Me.ApplyMins Then
                    Return Me.Allow
                Else
                    Return Me.ApplyMins
                End If
            Else
                Dim checkHour As Integer
                ' EatFlag "0" ignores EatTime; otherwise EatTime comes off the punched minutes
                ' before the comparison with ApplyMins. Example: ApplyMins 120, Addt 150 and
                ' EatTime 40 give min(120, 110) = 110 before rounding, and a deduction below zero
                ' is clamped to 0.
                If Param.Current.Application("OverAppl.EatFlag") = "0" Then
                    checkHour = Overtime.OvertimeUtility.RoundToAddatUnit(Math.Min(ApplyMins, Me.Addt), Uid, Vaid)
                Else
                    checkHour = Overtime.OvertimeUtility.RoundToAddatUnit(Math.Max(Math.Min(ApplyMins, Me.Addt - EatTime), 0), Uid, Vaid)
                End If
                Utility.EZFn.DeBugWrite("checkHour=" & checkHour)
                If Param.Current.Application("OverAppl.LateLeaveEarlyCheck") = "0" Then
                    ' Holiday minimum: with LaborLaw.MinHolAt "1", on a vacation day, for a post
                    ' that IsHolAtPostid accepts, a positive grant is raised to
                    ' LaborLaw.HolidayNumber grant units. Example: HolidayNumber 4 and an
                    ' AddatUnit of 60 give 240, so a checkHour of 120 becomes 240, while 0 stays
                    ' 0.
                    If Param.Current.Application("LaborLaw.MinHolAt") = "1" And humanly.HumanlyUtility.Isvacation(CInt(Me.__row("humnt_uid")), Date.Parse(CStr(Me.__row("humnt_sd")))) And humanly.HumanlyUtility.IsHolAtPostid(CInt(Me.__row("humnt_uid"))) Then
                        If checkHour > 0 Then
                            Dim vacationTime As Integer = Integer.Parse(CStr(Param.Current.Application("LaborLaw.HolidayNumber"))) * Overtime.OvertimeUtility.AddatUnit(Me.Uid, Me.Vaid)
                            Utility.EZFn.DeBugWrite("vacationTime=" & vacationTime)
                            If checkHour < vacationTime Then
                                checkHour = vacationTime
                            End If
                        End If
                    End If

                    Utility.EZFn.DeBugWrite("checkHour == " & checkHour)
                    ' This Allow cap applies only to Vaid 3 and comes after the holiday minimum,
                    ' so it can lower a raised value again.
                    If Me.Vaid = 3 AndAlso Me.Allow > 0 And Me.Allow < checkHour Then
                        Return Me.Allow
                    Else
                        Return checkHour
                    End If
                Else
                    ' This branch counts only the overlap of the note's window with the punches
                    ' and does not cap by ApplyMins; Allow is the only limit.
                    If Not Me.InDatetimeObject.HasValue Or Not Me.OutDatetimeObject.HasValue Then
                        Return 0
                    End If

                    ' Later of note start and punch-in, then earlier of note end and punch-out.
                    Dim sdtm As Date = IIf(Me.Sdatetime >= Me.InDatetimeObject.Datetime, Me.Sdatetime, Me.InDatetimeObject.Datetime)
                    Dim edtm As Date = IIf(Me.Edatetime >= Me.OutDatetimeObject.Datetime, Me.OutDatetimeObject.Datetime, Me.Edatetime)
                    Dim ts As New TimeSpan(edtm.Ticks - sdtm.Ticks)
                    Utility.EZFn.DeBugWrite("ts=" & ts.ToString())

                    ' -Int(-x) rounds up to a whole minute: 90.2 minutes becomes 91, and EatTime
                    ' is then subtracted. Punches that miss the note's window give a negative
                    ' span, which the next line clamps to 0.
                    Dim overAddat As Integer = -Int(-ts.TotalMinutes) - Me.EatTime  ' 加班的實際時數  
                    Utility.EZFn.DeBugWrite("overAddat=" & overAddat.ToString())
                    If overAddat <= 0 Then overAddat = 0
                    ' With Vaid 3, a smaller positive Allow replaces the unrounded minutes;
                    ' otherwise, for any Vaid, a positive Allow still caps the rounded value.
                    If Me.Vaid = 3 AndAlso Me.Allow > 0 And Me.Allow < overAddat Then
                        Return Me.Allow
                    Else
                        Utility.EZFn.DeBugWrite("OvertimeUtility.RoundToAddatUnit(overAddat, Uid) == " & Overtime.OvertimeUtility.RoundToAddatUnit(overAddat, Uid, Me.Vaid))
                        If Me.Allow > 0 And Me.Allow < Overtime.OvertimeUtility.RoundToAddatUnit(overAddat, Uid, Me.Vaid) Then
                            Return Me.Allow
                        Else
                            Return Overtime.OvertimeUtility.RoundToAddatUnit(overAddat, Uid, Me.Vaid)
                        End If

                    End If
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' The humnt_money column, which Addat subtracts as minutes.
    ''' </summary>
    Public ReadOnly Property EatTime() As Integer
        Get
            Return Me.Money
        End Get
    End Property

    ''' <summary>
    ''' Running total from AddExtraAddt: calls accumulate, negative amounts reduce it, and only the
    ''' non-Visafree path of Addt adds it.
    ''' </summary>
    Private ExtraAddt As Integer = 0
    Public Sub AddExtraAddt(ByVal extra As Integer)
        ExtraAddt = ExtraAddt + extra
    End Sub

    ''' <summary>
    ''' Only notes with Flag 1 or 2 (IsMoney) pass Addat through; all others report 0.
    ''' </summary>
    Public ReadOnly Property Addmt() As Integer
        Get
            If Me.IsMoney Then
                Return Me.Addat
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same value as Addmt.
    ''' </summary>
    Public ReadOnly Property Addmut() As Integer
        Get
            Return Me.Addmt()
        End Get
    End Property
    Public ReadOnly Property IsOutDoor() As Boolean
        Get
            If Me.Origin = 2 Then
                Return True
            ElseIf Me.Verify = 4 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>   來源 1:表單 2:導入 4:輪值    </summary>
    Public ReadOnly Property Origin() As Integer
        Get
            Return __row("humnt_origin")
        End Get
    End Property
    ''' <summary>  來源跟原因 (5:天災補休 4:productive 3:其他 2:Base on card punch)  </summary>
    Public ReadOnly Property From() As Integer
        Get
            Return __row("humnt_from")
        End Get
    End Property
    ''' <summary>   是否有賦予金額    </summary>
    Public ReadOnly Property IsMoney() As Boolean
        Get
            If Me.Flag = 1 Then
                Return True
            ElseIf Me.Flag = 2 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>   0 未有員工點選，1：系統自動給予（補休），2：員工點選給予（補休）     </summary>
    Public ReadOnly Property Flag() As Integer
        Get
            Return __row("humnt_flag")
        End Get
    End Property
    Public ReadOnly Property Vaid() As Integer
        Get
            Return __row("humnt_vaid")
        End Get
    End Property
    ''' <summary>
    ''' Every read runs the stored procedure on the humanly connection with the note's uid and start
    ''' date, and converts the scalar to Integer.
    ''' </summary>
    Public ReadOnly Property CurrentMonthHumSpovertimeOvertimeSetHumosMonthmt() As Integer
        Get
            Dim SqlN As String = "[WELVALIA.CommonClass.CardLog.HumNoteOvertime_1]"
            Dim c As Db.GenericDb = Db.GenericDb.GetDbInstance
            c.NewCommand("humanly")
            c.CommandText = SqlN
            c.CommandType = CommandType.StoredProcedure
            c.ParametersAdd("@__uid", Me.Uid)
            c.ParametersAdd("@__sd", Me.Sdate)
            Return CInt(c.ExecuteScalar())
        End Get
    End Property
End Class


End Namespace
