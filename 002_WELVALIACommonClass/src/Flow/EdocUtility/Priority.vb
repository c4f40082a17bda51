' Maps document priority levels to a back colour and a display label, and reads a document's
' stored priority from the edoc database.
Imports WELVALIA.CommonClass.Db

Namespace Flow.EdocUtility
	Public Class Priority
        ''' <summary>
        ''' 優先等級(0 普通件  1 自己收的文 2 急件)
        ''' </summary>
        Public Enum PriorityTypes
            Common = 0
            Self = 1
            Urgent = 2
        End Enum

        ''' <summary>
        ''' Takes a plain Integer that is compared against the enum: only 2 (Urgent) gets LightPink,
        ''' while 0, 1 and any other number get White.
        ''' </summary>
        Public Shared Function CooperationGetBackColorByPriority(ByVal priority As Integer) As System.Drawing.Color
            Select Case priority
                Case PriorityTypes.Urgent
                    Return System.Drawing.Color.LightPink
                Case Else
                    Return System.Drawing.Color.White
            End Select
        End Function

        ''' <summary>
        ''' Urgent and Self have their own labels; Common and any undefined value fall to the
        ''' default label.
        ''' </summary>
        Public Shared Function GetPriorityName(ByVal priority As PriorityTypes) As String
            Select Case priority
                Case PriorityTypes.Urgent
                    Return "急件"
                Case PriorityTypes.Self
                    Return "親送"
                Case Else
                    Return "一般"
            End Select
        End Function

        ''' <summary>
        ''' 獲取文件的優先級
        ''' </summary>
        Public Shared Function GetPriorityByDid(ByVal did As Integer) As Integer
            Dim _db As GenericDb = GenericDb.GetDbInstance()
            _db.NewCommand("edoc")
            _db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.Priority_1]"
            _db.CommandType = CommandType.StoredProcedure

            _db.ParametersAdd("@__did", did)

            ' CInt needs a numeric scalar, and a DBNull result throws InvalidCastException.
            Return CInt(_db.ExecuteScalar)
        End Function
    End Class
End Namespace
