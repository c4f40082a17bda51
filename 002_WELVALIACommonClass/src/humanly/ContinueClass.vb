' Merges leave time spans for one person against a shift's class set and checks card-swipe records
' around each merged span. ContinueHolder.AddDetail offers every new span to the stored
' ContinueClass spans in order, and the first one that touches or overlaps absorbs it; otherwise a
' new span is stored. GetAbnormal loads the card log once for the shift's sign window and runs
' OutTest, then InTest, on each span, returning the first failure. ContinueClass caches its
' IfToTheEnd and IfSdatetimeInNoon flags on first read, so every AddDetail call must come before
' GetAbnormal.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.hum_classset

Namespace humanly

    '連月計算(銜接)
    Public Class ContinueClass
        ''' <summary>
        ''' Tolerance in minutes, read from the application setting on every access; Integer.Parse
        ''' throws if the setting is not an integer.
        ''' </summary>
        Private Shared ReadOnly Property AllowRange() As Integer
            Get
                Return Integer.Parse(Param.Current.Application("WkrecordClassset.AllowRange"))
            End Get
        End Property

        '請假開始起始時間與結束時間
        Public Sdatetime As Date
        Public Edatetime As Date
        Private ClassSet As HumClasssetStructWrap
        ''' <summary>
        ''' Tri-state caches: -1 not yet computed, 1 true, 0 false.
        ''' </summary>
        Private TheEnd As Integer = -1
        Private IfSdate As Integer = -1

        Public Sub New(ByVal sdatetime As Date, ByVal edatetime As Date, ByVal classSet As HumClasssetStructWrap)
            Me.Sdatetime = sdatetime
            Me.Edatetime = edatetime
            Me.ClassSet = classSet
        End Sub

        '是否可以銜接
        Public Function IfContinue(ByVal sdatetime As Date, ByVal edatetime As Date) As Boolean
            '是否可加在最後
            If Me.Edatetime = sdatetime Then
                '加在最後,賦值
                Me.Edatetime = edatetime
                ' An exact touch joins the spans: 09:00–12:00 followed by 12:00–13:00 becomes
                ' 09:00–13:00.
                Return True
            End If

            '是否可加在最前,加在最前,賦值
            If edatetime = Me.Sdatetime Then
                '加在最前,賦值
                Me.Sdatetime = sdatetime
                Return True
            End If

            '是否可加在中間 => A,A => B在 C,D中
            If TimeCalculate.DatetimeBetween(Me.Edatetime, sdatetime, edatetime) Then
                '加在中間
                If TimeCalculate.DatetimeBetween(Me.Sdatetime, sdatetime, edatetime) Then
                    ' The current end lies in the new span, and so does the current start, so the
                    ' new span covers this one and replaces both ends.
                    Me.Sdatetime = sdatetime
                    Me.Edatetime = edatetime
                    Return True
                Else
                    ' Only the current end lies in the new span, so the current start stays and
                    ' the end moves out.
                    Me.Edatetime = edatetime
                    Return True
                End If
            End If

            '是否可加在中間 => C,D在A,A中
            If TimeCalculate.DatetimeBetween(edatetime, Me.Sdatetime, Me.Edatetime) Then
                '加在中間
                If TimeCalculate.DatetimeBetween(sdatetime, Me.Sdatetime, Me.Edatetime) Then
                    ' The new span lies inside this one, so nothing changes, but True still marks
                    ' it as absorbed.
                    Return True
                Else
                    ' The new end lies inside this span while the new start is earlier, so only
                    ' the start moves back.
                    Me.Sdatetime = sdatetime
                    Return True
                End If
            End If

            ' Disjoint spans: the holder will try the next span or store this one as new.
            Return False
        End Function

        ''' <summary>
        ''' True when the span reaches at least ClassSet.NtpmetDatetime. It is computed once from
        ''' Edatetime at first read.
        ''' </summary>
        Private ReadOnly Property IfToTheEnd() As Boolean
            Get

                If TheEnd = -1 Then
                    If Edatetime >= ClassSet.NtpmetDatetime Then
                        TheEnd = 1
                    Else
                        TheEnd = 0
                    End If
                End If

                If TheEnd = 1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' True when Sdatetime falls between ClassSet.AmetDatetime and PmstDatetime. It is computed
        ''' once at first read.
        ''' </summary>
        Private ReadOnly Property IfSdatetimeInNoon() As Boolean
            Get
                If IfSdate = -1 Then
                    If TimeCalculate.DatetimeBetween(Sdatetime, ClassSet.AmetDatetime, ClassSet.PmstDatetime) Then
                        IfSdate = 1
                    Else
                        IfSdate = 0
                    End If
                End If

                If IfSdate > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' Checks for a sign-out record before the leave. Leave starting at or before AmstDatetime,
        ''' at or after PmetDatetime, or exactly at PmstDatetime needs none and passes without
        ''' reading rows.
        ''' </summary>
        Public Function OutTest(ByVal dt As DataTable) As Boolean

            '開始時間在上班時間之前
            If Sdatetime <= ClassSet.AmstDatetime Then
                Return True
            End If

            '開始時間在下班時間之後
            If Sdatetime >= ClassSet.PmetDatetime Then
                Return True
            End If

            If (Sdatetime = ClassSet.PmstDatetime Or Sdatetime = ClassSet.AmstDatetime) Then
                Return True
            End If

            ' One matching row is enough. An empty table reaches the final False.
            For Each dr As DataRow In dt.Rows

                'debug
                EZFn.DeBugWrite("請假期間刷卡時間:" & CDate(dr("crdcl_signtime")).ToString("yyyy-MM-dd HH:mm"))
                EZFn.DeBugWrite("IfToTheEnd(已請到下班了,則只要檢查有無在Sdatetime之後的刷卡即可):" & IfToTheEnd)

                '請假已請到下班了,則只要檢查有無在Sdatetime之後的刷卡即可
                If IfToTheEnd And Param.Current.Application("WkrecordClassset.SdatetimeEnd") = "1" Then
                    '請假開始時間超過上班則有誤 => 開始簽退有在下午段
                    If IfSdatetimeInNoon Then

                        ' The span runs to the end, the SdatetimeEnd setting is "1" and the leave
                        ' starts at midday, so any swipe from AmetDatetime onward counts.
                        If CDate(dr("crdcl_signtime")) >= ClassSet.AmetDatetime Then
                            EZFn.DeBugWrite("請假開始時間落在中午,則差假簽退可從上半天簽退時間(Amet)之後開始 Return True")
                            '則這筆刷卡記錄不算無誤 => 與正常狀況一樣!
                            Return True
                        End If
                    Else
                        If Sdatetime >= ClassSet.PmetDatetime Then
                            EZFn.DeBugWrite("請假開始時間超過班別結束時間(Pmet) Return True")
                            '則這筆刷卡記錄不算無誤 => 與正常狀況一樣!
                            Return True
                        End If

                        ' Otherwise any swipe at or after the leave start counts.
                        If CDate(dr("crdcl_signtime")) >= Sdatetime Then
                            EZFn.DeBugWrite("刷卡時間時間有超過請假開始時間 Return True")
                            '則這筆刷卡記錄不算無誤 => 與正常狀況一樣!
                            Return True
                        End If
                    End If
                Else

                    '請假開始時間超過上班則有誤 => 開始簽退有在下午段
                    EZFn.DeBugWrite("IfSdatetimeInNoon(開始時間落在中午,則Sdatetime可從中午之後開始):" & IfSdatetimeInNoon())
                    If IfSdatetimeInNoon Then
                        ' If AllowRange is 30 and PmstDatetime is 13:30, a swipe from AmetDatetime
                        ' up to 14:00 is accepted.
                        If TimeCalculate.DatetimeBetween(CDate(dr("crdcl_signtime")), ClassSet.AmetDatetime, ClassSet.PmstDatetime.AddMinutes(AllowRange)) Then
                            Return True
                        End If
                    Else
                        EZFn.DeBugWrite(String.Format("刷卡記錄{0}是否在差假簽退期間{1}~{2}", CDate(dr("crdcl_signtime")).ToString("yyyy-MM-dd HH:mm"), Sdatetime.ToString("yyyy-MM-dd HH:mm"), Sdatetime.AddMinutes(AllowRange).ToString("yyyy-MM-dd HH:mm")))
                        ' If the leave starts at 15:00 and AllowRange is 30, the sign-out must
                        ' fall between 15:00 and 15:30.
                        If TimeCalculate.DatetimeBetween(CDate(dr("crdcl_signtime")), Sdatetime, Sdatetime.AddMinutes(AllowRange)) Then
                            EZFn.DeBugWrite("Return True")

                            '則這筆刷卡記錄不算無誤
                            Return True
                        End If
                    End If
                End If

            Next

            Return False
        End Function

        ''' <summary>
        ''' Checks for a sign-in record after the leave. A span reaching NtpmetDatetime needs none.
        ''' </summary>
        Public Function InTest(ByVal dt As DataTable) As Boolean

            '請假已請到下班了,則只要檢查有無在Sdatetime之後的刷卡即可
            If IfToTheEnd Then
                Return True
            End If

            For Each dr As DataRow In dt.Rows

                ' If the leave ends at 10:00 and AllowRange is 15, the sign-in must fall between
                ' 09:45 and 10:00.
                If TimeCalculate.DatetimeBetween(CDate(dr("crdcl_signtime")), Edatetime.AddMinutes(-AllowRange), Edatetime) Then

                    '則這筆刷卡記錄不算無誤
                    Return True
                End If

            Next

            Return False
        End Function

    End Class

    '連月計算(多次銜接)
    Public Class ContinueHolder
        Private ClassSet As HumClasssetStructWrap
        Private Uid As Integer
        ''' <summary>
        ''' Holds ContinueClass spans in insertion order.
        ''' </summary>
        Private List As New ArrayList

        Public Sub New(ByVal uid As Integer, ByVal classSet As HumClasssetStructWrap)
            Me.ClassSet = classSet
            Me.Uid = uid
        End Sub

        ''' <summary>
        ''' The first stored span that accepts the new one absorbs it. A span enlarged here is not
        ''' merged again with other stored spans.
        ''' </summary>
        Public Sub AddDetail(ByVal sdatetime As Date, ByVal edatetime As Date)
            For Each obj As ContinueClass In Me.List
                If obj.IfContinue(sdatetime, edatetime) Then
                    Exit Sub
                End If
            Next

            Me.List.Add(New ContinueClass(sdatetime, edatetime, ClassSet))
        End Sub

        ''' <summary>
        ''' Same search as AddDetail, and a True result also means a stored span has been changed.
        ''' </summary>
        Private Function IfContinue(ByVal sdatetime As Date, ByVal edatetime As Date) As Boolean
            For Each obj As ContinueClass In Me.List
                If obj.IfContinue(sdatetime, edatetime) Then
                    Return True
                End If
            Next

            Return False
        End Function

        Public Function GetAbnormal() As Anomaly.AbnormalStatus
            ' One card log query for this Uid over the shift's sign window serves every span.
            Dim dt As DataTable = CardLog.CardLogProcessorWithoutDutycode.GetCardlog(Uid, Me.ClassSet.SignstartDatetime, Me.ClassSet.SignendDatetime)

            '檢查刷卡記錄
            For Each obj As ContinueClass In Me.List

                EZFn.DeBugWrite("obj.Sdatetime => " & obj.Sdatetime)
                EZFn.DeBugWrite("obj.Edatetime => " & obj.Edatetime)

                ' For each span, sign-out is checked before sign-in, so a span failing both
                ' reports DayoffSignOutAbnormal. With no spans the result is Ok.
                If Not obj.OutTest(dt) Then
                    EZFn.DeBugWrite("簽退異常")
                    Return Anomaly.AbnormalStatus.DayoffSignOutAbnormal
                End If

                If Not obj.InTest(dt) Then
                    EZFn.DeBugWrite("簽到異常")
                    Return Anomaly.AbnormalStatus.DayoffSignInAbnormal
                End If

            Next

            Return Anomaly.AbnormalStatus.Ok
        End Function
    End Class

End Namespace
