Imports WELVALIA.CommonClass.Db

Namespace Flow.EdocUtility
    ''' <summary>
    ''' Holds one master id and one detail type, and loads the matching detail rows only when they
    ''' are first read, through a stored procedure keyed on both values.
    ''' </summary>
    Public Class DefaultSignDetail
        ''' <summary>
        ''' Passed to the stored procedure as its integer value, so DefaltSign sends 0 and
        ''' ChangeSign sends 1.
        ''' </summary>
        Enum DetailType
            DefaltSign = 0
            ChangeSign = 1
        End Enum

        ''' <summary>
        ''' The constructor always overwrites this default.
        ''' </summary>
        Private TypesValue As DetailType = DetailType.DefaltSign
        Private DefaultSignDetailMasterValue As Integer
        ''' <summary>
        ''' Stays Nothing until first read; once filled it is never reloaded, so later database
        ''' changes are not seen by this instance.
        ''' </summary>
        Private DefaultSignDetailListValue As DataTable

        Public Sub New(defaultSignDetailId As Integer, detailTypes As DetailType)
            DefaultSignDetailMasterValue = defaultSignDetailId
            TypesValue = detailTypes
        End Sub

        ''' <summary>
        ''' Queried on first read and then cached; Count and XmlParameterObjectUid reuse the cached
        ''' table.
        ''' </summary>
        Public ReadOnly Property DefaultSignDetailList As DataTable
            Get
                If DefaultSignDetailListValue Is Nothing Then
                    DefaultSignDetailListValue = GetDefaultSignDetailList()
                End If
                Return DefaultSignDetailListValue
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return DefaultSignDetailList.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' One param per detail row, in row order. With no rows the result is a root with no
        ''' params.
        ''' </summary>
        Public ReadOnly Property XmlParameterObjectUid As Utility.XmlParameter
            Get
                Dim p As New Utility.XmlParameter("root")
                For Each dr As DataRow In DefaultSignDetailList.Rows
                    p.AddParam()
                    ' Each row's fdfsd_uid is written as a "value" attribute, so three rows give
                    ' three params.
                    p.AddParamValue("value", dr("fdfsd_uid"), Utility.XmlParameterElementMode.Attribute)
                Next

                Return p
            End Get
        End Property

        Private Function GetDefaultSignDetailList() As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("edoc")
            db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.DefaultSignDetail_1]"
            db.CommandType = CommandType.StoredProcedure
            ' Both parameters come from the constructor, so a different master or type needs a new
            ' instance.
            db.ParametersAdd("@__fdfsd_master", DefaultSignDetailMasterValue)
            ' CInt turns the enum into 0 or 1 for the procedure.
            db.ParametersAdd("@__fdfsd_type", CInt(TypesValue))

            Return db.GetDataTable("")
        End Function
    End Class
End Namespace
