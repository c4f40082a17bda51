Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility

Namespace data_process.tranPerson
    ''' <summary>
    ''' Wraps one staging DataRow and writes it to the staff directory. Each property reads its
    ''' eiptp_ column directly, so the row must carry every column named below.
    ''' </summary>
    Public Class DbPersonNode

        ''' <summary>
        ''' Holds a reference to the caller's row rather than a copy of its values, so every
        ''' property reads the row's current contents at the moment it is called.
        ''' </summary>
        Dim row As DataRow

        ''' <summary>
        ''' The row is stored without any checks, so a missing column only shows up when its
        ''' property is first read, as an ArgumentException from DataRow.Item.
        ''' </summary>
        Public Sub New(ByVal row As DataRow)
            Me.row = row
        End Sub

        Public Function InsertData(ByVal uid As Integer, ByVal combohash As ComboHash) As Integer
            '如果是來自excel 則是把電腦訊息都寫入資料庫
            With GenericDb.GetDbInstance
                .NewCommand()
                .CommandText = "[WELVALIA.CommonClass.data_process.tranPerson.DbPersonNode_1]"
                .CommandType = CommandType.StoredProcedure
                .ParametersAdd("@__workid", Workid)
                .ParametersAdd("@__id", Id)
                .ParametersAdd("@__name", Name)
                .ParametersAdd("@__depid", Depid)
                .ParametersAdd("@__engname", Engname)
                ' The post, role and crk columns hold codes, and combohash turns each one into the
                ' id the procedure takes; the other columns are passed on as read.
                .ParametersAdd("@__postid", combohash.Postid(Postcode))
                .ParametersAdd("@__roleid", combohash.Roleid(Rolecode))
                .ParametersAdd("@__crkid", combohash.Crkid(Crkcode))
                ' Every value is read while the parameters are being built, so a column that fails
                ' to convert throws here, before ExecuteNonQuery runs, and nothing is sent for
                ' this row.
                .ParametersAdd("@__arrdate", Arrdate)
                .ParametersAdd("@__initialempdate", Initialempdate)
                .ParametersAdd("@__birth", Birth)
                .ParametersAdd("@__email", Email)
                .ParametersAdd("@__tel", Tel)
                .ParametersAdd("@__gender", Gender)
                ' The level is the number of "ou=" matches in the parent DN found for Depid. For
                ' example, "ou=a,ou=b,dc=x" gives 2.
                .ParametersAdd("@__parentdn", combohash(Depid))
                .ParametersAdd("@__sysdnlevel", Matches(combohash(Depid), "ou=").Count)
                .ParametersAdd("@__admin", uid)

                Return .ExecuteNonQuery()
            End With
        End Function

        Public ReadOnly Property Workid() As String
            Get
                ' Each getter converts the column value implicitly, so a DBNull column throws
                ' InvalidCastException instead of returning an empty value. The Date getters below
                ' behave the same way.
                Return row.Item("eiptp_workid")
            End Get
        End Property

        Public ReadOnly Property Id() As String
            Get
                Return row.Item("eiptp_id")
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return row.Item("eiptp_name")
            End Get
        End Property
        Public ReadOnly Property Depid() As String
            Get
                Return row.Item("eiptp_depid")
            End Get
        End Property
        Public ReadOnly Property Engname() As String
            Get
                Return row.Item("eiptp_engname")
            End Get
        End Property
        Public ReadOnly Property Postcode() As String
            Get
                Return row.Item("eiptp_postcode")
            End Get
        End Property
        Public ReadOnly Property Rolecode() As String
            Get
                Return row.Item("eiptp_rolecode")
            End Get
        End Property
        Public ReadOnly Property Crkcode() As String
            Get
                Return row.Item("eiptp_crkcode")
            End Get
        End Property
        ''' <summary>
        ''' If the column holds a string instead of a Date, the implicit conversion parses it using
        ''' the current culture, so the same text can give a different date on a machine with other
        ''' regional settings.
        ''' </summary>
        Public ReadOnly Property Arrdate() As Date
            Get
                Return row.Item("eiptp_arrdate")
            End Get
        End Property
        Public ReadOnly Property Initialempdate() As Date
            Get
                Return row.Item("eiptp_initialempdate")
            End Get
        End Property
        Public ReadOnly Property Birth() As Date
            Get
                Return row.Item("eiptp_birth")
            End Get
        End Property
        Public ReadOnly Property Email() As String
            Get
                Return row.Item("eiptp_email")
            End Get
        End Property
        Public ReadOnly Property Tel() As String
            Get
                Return row.Item("eiptp_tel")
            End Get
        End Property
        ''' <summary>
        ''' Like the other string getters, this passes the value on unchanged, with no trimming or
        ''' validation before InsertData uses it.
        ''' </summary>
        Public ReadOnly Property Gender() As String
            Get
                Return row.Item("eiptp_gender")
            End Get
        End Property
    End Class
End Namespace
