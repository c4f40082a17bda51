' A daily job that asks a stored procedure for records due within a configured number of days
' ahead. For each returned humon_fid, it builds an AbroadApplNotice and informs first the
' applicant, then the signer.
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility

Namespace Cron.DailyCron
    Public Class AbroadApplNotification
        Public Sub Action()
            Dim dt As DataTable = Me.GetAbroadApplNoticeList()
            For Each row As DataRow In dt.Rows
                Dim notice As New Flow.EdocUtility.CloseAction.AbroadApplNotice(CInt(row.Item("humon_fid")))

                notice.InformApplicant()
                notice.InformSigner()
            Next
        End Sub
        Private ReadOnly Property AheadDays() As Integer
            Get
                ' Integer.Parse throws if the "AbroadApplNotify.AheadDays" setting is not a whole
                ' number, which stops Action before the list is even fetched.
                Return Integer.Parse(Param.Current.Application("AbroadApplNotify.AheadDays"))
            End Get
        End Property
        Private Function GetAbroadApplNoticeList() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()

            db.NewCommand("humanly")
            db.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.AbroadApplNotification_1]"
            db.CommandType = CommandType.StoredProcedure

            db.ParametersAdd("@__aheadDays", Me.AheadDays)

            Return db.GetDataTable("")
        End Function
    End Class
End Namespace
