#Region "Cron"

#Region "Job"
Namespace Cron

End Namespace
#End Region

#End Region
