' Base sync item: stores the service and the row, then calls the overridable Initialize. Its Sync
' and SyncBatch both report failure.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI

Imports Google.GData
Imports Google.GData.Client
Imports Google.GData.Calendar
Imports Google.GData.Extensions

Namespace Google


    Public Class GSyncSrcItem_0
        Inherits GSyncSrcItemBase

        Sub New(ByVal service As CalendarService, ByVal row As DataRow)
            ServiceValue = service
            RowValue = row
            Initialize()
        End Sub

        ''' <summary>
        ''' Called from the base constructor, so an override runs before the derived constructor
        ''' body and before derived field initializers, which would overwrite what it sets.
        ''' </summary>
        Protected Overridable Sub Initialize()
        End Sub


        Public Overrides Function Sync() As Boolean
            Return False
        End Function

        Public Overrides Function SyncBatch() As Boolean
            Return False
        End Function
    End Class

End Namespace
