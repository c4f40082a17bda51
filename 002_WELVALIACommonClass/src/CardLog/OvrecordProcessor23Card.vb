' Narrows the earliest overtime start and the attendance check for this kind of record, while
' reusing OvrecordProcessor2's Process and cache field. inObj keeps only the two lateness cases,
' with no flexible deduction and no leave cases. HaveAttend also requires the evening swipe.
Imports WELVALIA.CommonClass.Cron.CronUtility
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports System.String

Namespace CardLog
    Public Class OvrecordProcessor23Card
        Inherits OvrecordProcessor2

        Public Sub New(ByVal wkrecord As hum_wkrecord.HumWkrecordStruct, ByVal classset As hum_classset.HumClasssetStructWrap)
            MyBase.New(wkrecord, classset)
        End Sub

        ''' <summary>
        ''' Computed once into the inherited __inObj and stays empty without record data. A record
        ''' with no morning start swipe gets the class end time, and the afternoon swipe is not
        ''' looked at.
        ''' </summary>
        Protected Overrides ReadOnly Property inObj() As DatetimeObject
            Get
                '最早可以加班的時間
                If __inObj Is Nothing Then
                    __inObj = New DatetimeObject()
                    If Wkrecord.HaveData AndAlso Wkrecord.AmstString <> "" Then
                        '09, 於08:00~12:00間泰上班, 其加班進時間為17:00 + 遲到分鐘數
                        If DatetimeBetween(Wkrecord.Amst, p_Classset.AmstDatetime, p_Classset.ElamstDatetime) Then
                            ' Example: class Amst 08:00, Pmet 17:00 and a swipe at 08:15 give
                            ' 17:15.
                            __inObj.Datetime = p_Classset.PmetDatetime.Add(Wkrecord.Amst.Subtract(p_Classset.AmstDatetime))

                            '10, 於13:00~17:00泰上班, 其加班進時間為17:00 + 遲到分鐘數
                        ElseIf DatetimeBetween(Wkrecord.Amst, p_Classset.PmstDatetime, p_Classset.ElpmstDatetime) Then
                            __inObj.Datetime = p_Classset.PmetDatetime.Add(Wkrecord.Amst.Subtract(p_Classset.PmstDatetime))

                            '其他都為17:00可以開始加班
                        Else
                            __inObj.Datetime = p_Classset.PmetDatetime
                        End If
                    ElseIf Wkrecord.HaveData AndAlso Wkrecord.AmstString = "" Then
                        __inObj.Datetime = p_Classset.PmetDatetime
                    End If
                End If

                Return __inObj
            End Get
        End Property

        ''' <summary>
        ''' Card counts 13 and 9 skip the morning swipe requirement; every record still needs an
        ''' evening end swipe.
        ''' </summary>
        Protected Overrides Function HaveAttend() As Boolean
            If Not Wkrecord.HaveData Then
                Cron.CronUtility.Log("OvrecordProcessor23Card", "Wkrecord.HaveData()=False 未有簽到退卡")
                Return False
            End If

            If Wkrecord.Cardnum <> 13 And Wkrecord.Cardnum <> 9 Then
                EZFn.Write("當天沒有刷卡上班,則下面都不用算了")
                If Wkrecord.AmstString = "" Then Return False
            End If

            If Wkrecord.PmetString = "" Then Return False
            Return True
        End Function

    End Class
End Namespace
