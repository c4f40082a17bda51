' Updates a person's working or left status through a class loaded at run time. UpdateEmpcode
' loads Registration.dll from the configured module folder, creates
' WELVALIA.Registration.CheckMailYM and calls its IAddUpdateLeaved. The base WSMailAcoount version
' returns a code starting with 520 plus the type name, so only the exact 530 reply counts as
' success.
Imports System.Web.Services.Protocols
Imports System.ComponentModel.Design
Imports System.Reflection
Imports WELVALIA.CommonClass.Cron
Namespace WebService.YM
    Public Class WSMailAcoount
        Inherits SoapHttpClientProtocol
        Public Overridable Function IAddUpdateLeaved(ByVal strUserID As String, ByVal strLeaved As String) As String
            IAddUpdateLeaved = "520_更新失敗" + Me.GetType().ToString()
        End Function
    End Class
    Public Class WSUtility_YM
        Public Enum EmpcodeTypes
            Left = -1
            Working = 1
        End Enum

        Shared Function UpdateEmpcode(ByVal identity As String, ByVal empcode As EmpcodeTypes) As Boolean
            Dim YM As WSMailAcoount
            Dim strResult As String

            CronUtility.Log("WSUtility_YM", "動態抓執行的類別Start Load From=" & Param.Current.Application("Registration.ModuleDir") & Param.Current.Application("Registration.ModuleName") & "/bin/Registration.dll")
            Dim yy As Assembly = Assembly.LoadFrom(Param.Current.Application("Registration.ModuleDir") & Param.Current.Application("Registration.ModuleName") & "/bin/Registration.dll")
            ' Passing True makes GetType throw when the type is missing instead of returning
            ' Nothing.
            Dim aa As Type = yy.GetType("WELVALIA.Registration.CheckMailYM", True)
            ' The created object must derive from WSMailAcoount, or the assignment throws.
            YM = Activator.CreateInstance(aa)
            CronUtility.Log("WSUtility_YM", "動態抓執行的類別End")

            ' Working sends "A"; Left, or any other value, sends "Y".
            strResult = YM.IAddUpdateLeaved(identity, IIf(empcode = EmpcodeTypes.Working, "A", "Y"))

            ' Compares the whole reply, so any extra text around the 530 code counts as failure.
            If strResult = "530_成功" Then
                CronUtility.Log("WSUtility_YM", "530_成功 strLeave=" & IIf(empcode = EmpcodeTypes.Working, "A", "Y"))
                Return True
            Else
                CronUtility.Log("WSUtility_YM", "更新就職狀態失敗 result=" & strResult)
                Return False
            End If

        End Function
    End Class
End Namespace
