' Holds the result of validating one uploaded on-duty row: a flag that names which check failed,
' or Ok, plus optional detail text. ValidationOnDutyData sets the flag and the detail, and callers
' read GetValidateMessage to get a string to show.
Namespace data_transfer.OnDutyDataUploadUnit
    Public Class ValidateReturn
        ''' <summary>
        ''' Public, and also exposed through Flag; a new instance starts at Ok.
        ''' </summary>
        Public FlagValue As ValidateTypes
        ''' <summary>
        ''' Starts empty, so the message has no detail unless a check supplies one.
        ''' </summary>
        Private SubValidateMessageValue As String = ""

        ''' <summary>
        ''' Each value after Ok names one failing check; ValidationOnDutyData returns at the first
        ''' one it reaches.
        ''' </summary>
        Enum ValidateTypes
            Ok
            NotValidVaid
            NotValidPeople
            NotAuthorized
            OverlapOnDuty
            SpoverIsNotRegist
            OverlapOvertime
            CancelReduplicationFail
            CheckOtherReduplicationFail
            CheckReduplicationByImportFail
            ValidateOvertimeSetFail
        End Enum

        Public Sub New()
            FlagValue = ValidateTypes.Ok
        End Sub

        Public Property Flag() As ValidateTypes
            Get
                Return FlagValue
            End Get
            Set(ByVal value As ValidateTypes)
                FlagValue = value
            End Set
        End Property

        ''' <summary>
        ''' Write-only; the value can only be seen through GetValidateMessage.
        ''' </summary>
        Public WriteOnly Property SubValidateMessage() As String
            Set(ByVal value As String)
                SubValidateMessageValue = value
            End Set
        End Property

        ''' <summary>
        ''' Builds a fixed text for the flag, then an HTML line break, then the detail. So an Ok
        ''' result still yields Ok and the break, followed by the detail text if one was set.
        ''' </summary>
        Public ReadOnly Property GetValidateMessage() As String
            Get
                Dim sb As New Text.StringBuilder

                Select Case FlagValue
                    Case ValidateTypes.NotValidVaid
                        sb.Append("不是可匯入假別")
                    Case ValidateTypes.NotValidPeople
                        sb.Append("此人員不是在職人員")
                    Case ValidateTypes.NotAuthorized
                        sb.Append("沒有權限匯入此人員資料")
                    Case ValidateTypes.OverlapOnDuty
                        sb.Append("加班專案加班與已存在值班重複")
                    Case ValidateTypes.SpoverIsNotRegist
                        sb.Append("專案加班未登記")
                    Case ValidateTypes.OverlapOvertime
                        sb.Append("值班與加班專案加班時間重疊")
                    Case ValidateTypes.CancelReduplicationFail
                        sb.Append("舊有補登資料無法取消(補休時數已用)")
                    Case ValidateTypes.CheckOtherReduplicationFail
                        sb.Append("已經有非補登資料")
                    Case ValidateTypes.CheckReduplicationByImportFail
                        sb.Append("已有該筆差假資料(含補登)")
                    Case ValidateTypes.ValidateOvertimeSetFail
                        sb.Append("加班規則稽核失敗")
                    ' Covers Ok and any value that has no text of its own.
                    Case Else
                        sb.Append("Ok")
                End Select

                sb.Append("<br>")
                sb.Append(SubValidateMessageValue)

                Return sb.ToString()
            End Get
        End Property

    End Class
End Namespace
