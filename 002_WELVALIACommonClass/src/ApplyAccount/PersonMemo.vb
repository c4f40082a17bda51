' Keeps a per-user set of memo entries and saves them through stored procedures on the WELVALIA
' connection. The default indexer loads the user's entries the first time it is read, and
' AddPersonMemo appends entries after turning an item name into a type id. The insert, update and
' insert-or-update methods each turn the whole list into XML and send it in one call, tagging
' every entry with the uid passed to the constructor.
Namespace ApplyAccount
    Public Class PersonMemo
        Private UidValue As Integer
        Private PersonMemoItemValue As List(Of PersonMemoStruct)

        Sub New(ByVal uid As Integer)
            UidValue = uid
            PersonMemoItemValue = New List(Of PersonMemoStruct)
        End Sub
        ''' <summary>
        ''' The list is loaded from PersonMemo_3 only while it is empty. Entries already added with
        ''' AddPersonMemo therefore stop the load, and a user with no rows triggers a new query on
        ''' every read.
        ''' </summary>
        Default ReadOnly Property PersonMemoItem(ByVal typeId As String) As String
            Get
                If PersonMemoItemValue.Count = 0 Then
                    Dim db As CommonClass.Db.GenericDb = CommonClass.Db.GenericDb.GetDbInstance()
                    db.NewCommand("WELVALIA")
                    db.CommandType = CommandType.StoredProcedure
                    db.CommandText = "[WELVALIA.CommonClass.ApplyAccount.PersonMemo_3]"
                    db.ParametersAdd("@__uid", UidValue)
                    Dim dt As DataTable = db.GetDataTable("")
                    For Each dr As DataRow In dt.Rows
                        Dim personMemoStruct As PersonMemoStruct = New PersonMemoStruct
                        personMemoStruct.TypeId = dr("eipmm_typeId")
                        personMemoStruct.Item = dr("eipmt_item")
                        personMemoStruct.Value = dr("eipmm_value")
                        PersonMemoItemValue.Add(personMemoStruct)
                    Next
                End If
                ' Entries are checked in list order, each on TypeId before Item, and the first
                ' match wins. For example, with entries (TypeId "7", Item "A") then (TypeId "A"),
                ' the key "A" returns the first entry's value. With no match the result is
                ' String.Empty.
                For Each value As PersonMemoStruct In PersonMemoItemValue
                    If (value.TypeId = typeId) Then
                        Return value.Value
                    ElseIf (value.Item = typeId) Then
                        Return value.Value
                    End If
                Next
                Return String.Empty
            End Get
        End Property
        ''' <summary>
        ''' Added entries carry no Item, so the indexer finds them only by the resolved TypeId. Each
        ''' call costs one database query, and repeated type ids are appended rather than merged.
        ''' </summary>
        Public Sub AddPersonMemo(ByVal typeId As String, ByVal value As String)
            Dim personMemoStruct As PersonMemoStruct = New PersonMemoStruct
            personMemoStruct.TypeId = GetTypeId(typeId)
            personMemoStruct.Value = value
            PersonMemoItemValue.Add(personMemoStruct)
        End Sub
        ''' <summary>
        ''' Uses eipmt_id from the first row PersonMemo_4 returns. When no row comes back, the given
        ''' string is stored unchanged as the type id.
        ''' </summary>
        Private Function GetTypeId(ByVal typeId As String) As String
            Dim returnTypeId As String = typeId
            Dim db As CommonClass.Db.GenericDb = CommonClass.Db.GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.ApplyAccount.PersonMemo_4]"
            db.ParametersAdd("@__item", typeId)
            Dim dt As DataTable = db.GetDataTable("")
            If (dt.Rows.Count > 0) Then
                returnTypeId = dt.Rows(0)("eipmt_id")
            End If
            Return returnTypeId
        End Function
        ''' <summary>
        ''' Builds the XML for the save procedures. Under a root element, each entry becomes one
        ''' parameter with typeId, the constructor's uid and value as attributes; Item is not
        ''' written.
        ''' </summary>
        Private ReadOnly Property RenderXMLPersonMemo() As String
            Get
                Dim xp As Utility.XmlParameter = New Utility.XmlParameter("root")
                For Each person As PersonMemoStruct In PersonMemoItemValue
                    xp.AddParam()
                    xp.AddParamValue("eipmm_typeId", person.TypeId, Utility.XmlParameterElementMode.Attribute)
                    xp.AddParamValue("eipmm_uid", CStr(UidValue), Utility.XmlParameterElementMode.Attribute)
                    xp.AddParamValue("eipmm_value", person.Value, Utility.XmlParameterElementMode.Attribute)
                Next
                Return xp.InnerXml
            End Get
        End Property

        ''' <summary>
        ''' The save methods return True without a database call when the list is empty. Otherwise
        ''' they return True only if the procedure reports at least one affected row.
        ''' </summary>
        Public Function InsertPersonMemo() As Boolean
            If Me.PersonMemoItemValue.Count = 0 Then
                Return True
            End If
            Dim db As CommonClass.Db.GenericDb = CommonClass.Db.GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.ApplyAccount.PersonMemo_1]"
            db.ParametersAddNtext("@__personMemoXml", RenderXMLPersonMemo)
            If db.ExecuteNonQuery > 0 Then
                Return True
            End If
            Return False
        End Function
        Public Function UpdatePersonMemo() As Boolean
            If Me.PersonMemoItemValue.Count = 0 Then
                Return True
            End If
            Dim db As CommonClass.Db.GenericDb = CommonClass.Db.GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.ApplyAccount.PersonMemo_2]"
            db.ParametersAddNtext("@__personMemoXml", RenderXMLPersonMemo)
            If db.ExecuteNonQuery > 0 Then
                Return True
            End If
            Return False
        End Function
        Public Function InsertUpdatePersonMemo() As Boolean
            If Me.PersonMemoItemValue.Count = 0 Then
                Return True
            End If
            Dim db As CommonClass.Db.GenericDb = CommonClass.Db.GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.ApplyAccount.PersonMemo_5]"
            db.ParametersAddNtext("@__personMemoXml", RenderXMLPersonMemo)
            If db.ExecuteNonQuery > 0 Then
                Return True
            End If
            Return False
        End Function
    End Class
    ''' <summary>
    ''' This is a class, not a structure, so list entries are references. All three fields start out
    ''' as empty strings.
    ''' </summary>
    Public Class PersonMemoStruct
        Public TypeId As String = ""
        Public Item As String = ""
        Public Value As String = ""
    End Class
End Namespace
