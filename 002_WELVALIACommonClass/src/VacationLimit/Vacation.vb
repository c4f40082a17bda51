' Two lookup classes load and save, per master id, the role class ids and vacation ids attached to
' it, each through stored procedures on the "humanly" connection. The loading constructor fills a
' Hashtable that maps each id string to a display name. The read methods (lists, joined strings,
' XML, membership tests, Count) all work from that in-memory table and do not touch the database
' again. Save is shared and only sends per-id calls, while Delete is per instance and uses the
' master id captured at construction, so an instance made with the empty constructor deletes with
' master id 0. Hashtable order is unspecified, so the lists and strings built here have no
' guaranteed order.
Namespace VacationLimit
    Public Class VaclimitRoleClasses
        ''' <summary>
        ''' Keys are the role class id as text (e.g. "12") and values are the role class name;
        ''' HasRoleClassId and GetSelectedList depend on that string form.
        ''' </summary>
        Private RoleClasses As Hashtable = New Hashtable()
        Private MasterIdValue As Integer = 0
        Sub New(ByVal masterid As Integer)
            Me.MasterIdValue = masterid
            Dim dbHandler As Db.GenericDb = Db.GenericDb.GetDbInstance()
            dbHandler.NewCommand("humanly")
            dbHandler.CommandType = CommandType.StoredProcedure
            dbHandler.CommandText = "[WELVALIA.CommonClass.VacationLimit.VaclimitRoleClasses_1]"
            dbHandler.ParametersAdd("@__masterid", masterid)
            Dim dt As DataTable = dbHandler.GetDataTable("")
            For Each dr As DataRow In dt.Rows
                ' Hashtable.Add throws ArgumentException if the procedure returns the same role
                ' class id twice, so the rows must be unique per id.
                RoleClasses.Add(dr("humvlc_roleclassid").ToString(), dr("eiprc_name").ToString())
            Next
        End Sub
        ''' <summary>
        ''' Leaves the table empty and the master id at 0; every getter then returns an empty result
        ''' and Count is 0.
        ''' </summary>
        Sub New()
        End Sub
        ''' <summary>
        ''' Opens one command per id and runs no delete first. If a call throws, the ids before it
        ''' have already been sent and the later ones are skipped. An empty list sends nothing.
        ''' </summary>
        Shared Sub Save(ByVal masterid As Integer, ByVal roleclassList As ArrayList)
            ' Each element is converted to Integer as it is read, so a list holding a non-numeric
            ' item fails at that element.
            For Each roleclassid As Integer In roleclassList
                Dim dbHandler As Db.GenericDb = Db.GenericDb.GetDbInstance()
                dbHandler.NewCommand("humanly")
                dbHandler.CommandType = CommandType.StoredProcedure
                dbHandler.CommandText = "[WELVALIA.CommonClass.VacationLimit.VaclimitRoleClasses_2]"
                dbHandler.ParametersAdd("@__masterid", masterid)
                dbHandler.ParametersAdd("@__roleclassid", roleclassid)
                dbHandler.ExecuteScalar()
            Next
        End Sub
        Sub Delete()
            Dim dbHandler As Db.GenericDb = Db.GenericDb.GetDbInstance()
            dbHandler.NewCommand("humanly")
            dbHandler.CommandType = CommandType.StoredProcedure
            dbHandler.CommandText = "[WELVALIA.CommonClass.VacationLimit.VaclimitRoleClasses_3]"
            dbHandler.ParametersAdd("@__masterid", Me.MasterIdValue)
            dbHandler.ExecuteScalar()
        End Sub
        Function GetSelectedList() As ArrayList
            Dim arrlist As New ArrayList()
            For Each key As String In RoleClasses.Keys
                ' Integer.Parse throws on any key that is not an integer string, so the id column
                ' read in the constructor must hold whole numbers.
                arrlist.Add(Integer.Parse(key))
            Next
            Return arrlist
        End Function
        ''' <summary>
        ''' Joins names with separate, which defaults to an HTML line break; names "A" and "B" with
        ''' "," give "A,B", and no names give "".
        ''' </summary>
        Function GetListString(Optional ByVal separate As String = "<br />") As String
            Dim result As String = ""
            For Each value As String In RoleClasses.Values
                ' An empty result string stands for "nothing yet", so an empty first name is
                ' dropped without a separator: names "" and "B" give "B".
                If result = "" Then
                    result = value
                Else
                    result = result & separate & value
                End If
            Next
            Return result
        End Function
        ''' <summary>
        ''' Uses the same joining as GetListString but over ids with a fixed comma, e.g. ids 3 and 7
        ''' give "3,7".
        ''' </summary>
        Function GetValueString() As String
            Dim result As String = ""
            For Each key As String In RoleClasses.Keys
                If result = "" Then
                    result = key
                Else
                    result = result & "," & key
                End If
            Next
            Return result
        End Function
        Function GetValueXml() As String
            Dim xpm As New Utility.XmlParameter("root")
            ' For each id, AddParam is called and the id is attached as a "value" attribute; the
            ' builder's InnerXml is returned, with one entry per id.
            For Each key As String In RoleClasses.Keys
                xpm.AddParam()
                xpm.AddParamValue("value", key, Utility.XmlParameterElementMode.Attribute)
            Next
            Return xpm.InnerXml
        End Function
        ''' <summary>
        ''' Lookup is by exact string, so pass "5" rather than " 5" or "05".
        ''' </summary>
        Function HasRoleClassId(ByVal roleclassid As String) As Boolean
            Return RoleClasses.ContainsKey(roleclassid)
        End Function
        ReadOnly Property Count() As Integer
            Get
                Return RoleClasses.Count
            End Get
        End Property

    End Class
    Public Class VaclimitVacations
        Private Vacations As Hashtable = New Hashtable()
        Private MasterIdValue As Integer = 0
        Sub New(ByVal masterid As Integer)
            Me.MasterIdValue = masterid
            Dim dbHandler As Db.GenericDb = Db.GenericDb.GetDbInstance()
            dbHandler.NewCommand("humanly")
            dbHandler.CommandType = CommandType.StoredProcedure
            dbHandler.CommandText = "[WELVALIA.CommonClass.VacationLimit.VaclimitVacations_1]"
            dbHandler.ParametersAdd("@__masterid", masterid)
            Dim dt As DataTable = dbHandler.GetDataTable("")
            For Each dr As DataRow In dt.Rows
                ' The same duplicate rule as the role class constructor applies: a repeated
                ' vacation id throws ArgumentException.
                Vacations.Add(dr("humvl_vaid").ToString(), dr("humva_name").ToString())
            Next
        End Sub
        Sub New()
        End Sub
        ''' <summary>
        ''' Uses the master id stored by the constructor; after the empty constructor this runs with
        ''' master id 0.
        ''' </summary>
        Sub Delete()
            Dim dbHandler As Db.GenericDb = Db.GenericDb.GetDbInstance()
            dbHandler.NewCommand("humanly")
            dbHandler.CommandType = CommandType.StoredProcedure
            dbHandler.CommandText = "[WELVALIA.CommonClass.VacationLimit.VaclimitVacations_3]"
            dbHandler.ParametersAdd("@__masterid", Me.MasterIdValue)
            dbHandler.ExecuteScalar()
        End Sub
        ''' <summary>
        ''' Sends a single id per call, unlike VaclimitRoleClasses.Save, which takes a whole list.
        ''' </summary>
        Shared Sub Save(ByVal masterid As Integer, ByVal vaid As Integer)
            Dim dbHandler As Db.GenericDb = Db.GenericDb.GetDbInstance()
            dbHandler.NewCommand("humanly")
            dbHandler.CommandType = CommandType.StoredProcedure
            dbHandler.CommandText = "[WELVALIA.CommonClass.VacationLimit.VaclimitVacations_2]"
            dbHandler.ParametersAdd("@__masterid", masterid)
            dbHandler.ParametersAdd("@__vaid", vaid)
            dbHandler.ExecuteScalar()
        End Sub
        Function HasVacationId(ByVal vaid As String) As Boolean
            Return Vacations.ContainsKey(vaid)
        End Function
        ''' <summary>
        ''' Returns ids as strings, unlike GetSelectedList, which returns Integers.
        ''' </summary>
        Function VacationsArray() As ArrayList
            Dim result As New ArrayList()
            For Each key As String In Vacations.Keys
                result.Add(key)
            Next
            Return result
        End Function
        ReadOnly Property Count() As Integer
            Get
                Return Vacations.Count
            End Get
        End Property
        Function GetValueXml() As String
            Dim xpm As New Utility.XmlParameter("root")
            For Each key As String In Vacations.Keys
                xpm.AddParam()
                xpm.AddParamValue("value", key, Utility.XmlParameterElementMode.Attribute)
            Next
            Return xpm.InnerXml
        End Function
    End Class
End Namespace
