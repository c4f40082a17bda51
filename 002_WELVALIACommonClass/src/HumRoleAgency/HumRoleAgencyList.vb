' Sends agency rows to stored procedures on the "humanly" connection and builds the XML payloads
' those procedures take. RoleAgencyList collects RoleAgencyStruct objects and turns them, through
' its XmlParameter property, into one element per entry with fromUid, roleid, agentUid and indexd
' attributes. InsertAgency then hands that payload to InsertHumRoleAgency. RoleAgencyXml builds a
' similar payload for one source uid: GetPersonAllRole reads that uid's role ids from the
' "WELVALIA" connection, and GetAgencyXml pairs each role with one agent. Every insert also sends
' the integer parsed from the AgencyTransfer.IsContinueAgencyTransfer application setting.
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Param

Namespace HumRoleAgency

Public Class RoleAgencyList
    Public Shared Function InsertHumRoleAgency_oversea(ByVal did As Integer, ByVal xml As Utility.XmlParameter) As Integer
        Dim cp As Param.Current = New Param.Current
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.HumRoleAgency.HumRoleAgencyList_6]"
        db.CommandType = CommandType.StoredProcedure

        ' Integer.Parse throws if the setting's text is not an integer, so the insert fails before
        ' the procedure runs.
        db.ParametersAdd("@__isContinueAgencyTransfer", Integer.Parse(Param.Current.Application("AgencyTransfer.IsContinueAgencyTransfer")))
        db.ParametersAdd("@__did", did)
        ' The whole serialized list travels as one ntext parameter, so one call carries every row.
        db.ParametersAddNtext("@__xml", xml.InnerXml)

        Return db.ExecuteScalar()
    End Function
    Public Shared Function InsertHumRoleAgencySingle_oversea(ByVal did As Integer, ByVal xml As Utility.XmlParameter) As Integer
        Dim cp As Param.Current = New Param.Current
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.HumRoleAgency.HumRoleAgencyList_7]"
        db.CommandType = CommandType.StoredProcedure

        db.ParametersAdd("@__isContinueAgencyTransfer", Integer.Parse(Param.Current.Application("AgencyTransfer.IsContinueAgencyTransfer")))
        db.ParametersAdd("@__did", did)
        db.ParametersAddNtext("@__xml", xml.InnerXml)

        Return db.ExecuteScalar()
    End Function
    ''' <summary>
    ''' InsertAgency relies on this variant and treats any result above zero as success.
    ''' </summary>
    Public Shared Function InsertHumRoleAgency(ByVal noteid As Integer, ByVal xml As Utility.XmlParameter) As Integer
        Dim cp As Param.Current = New Param.Current
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.HumRoleAgency.HumRoleAgencyList_1]"
        db.CommandType = CommandType.StoredProcedure

        db.ParametersAdd("@__isContinueAgencyTransfer", Integer.Parse(Param.Current.Application("AgencyTransfer.IsContinueAgencyTransfer")))
        db.ParametersAdd("@__noteid", noteid)
        db.ParametersAddNtext("@__xml", xml.InnerXml)

        Return db.ExecuteScalar()
    End Function

    Public Shared Function InsertHumRoleAgencySingle(ByVal noteid As Integer, ByVal xml As Utility.XmlParameter) As Integer
        Dim cp As Param.Current = New Param.Current
        Dim db As GenericDb = GenericDb.GetDbInstance
        db.NewCommand("humanly")
        db.CommandText = "[WELVALIA.CommonClass.HumRoleAgency.HumRoleAgencyList_4]"
        db.CommandType = CommandType.StoredProcedure

        db.ParametersAdd("@__isContinueAgencyTransfer", Integer.Parse(Param.Current.Application("AgencyTransfer.IsContinueAgencyTransfer")))
        db.ParametersAdd("@__noteid", noteid)
        db.ParametersAddNtext("@__xml", xml.InnerXml)

        Return db.ExecuteScalar()
    End Function
    ''' <summary>
    ''' Entries stay in the order they were added, and that order is the element order in
    ''' XmlParameter.
    ''' </summary>
    Private m_List As ArrayList = New ArrayList
    ''' <summary>
    ''' This is the most recently added entry, and it is Nothing until the first AddNode call.
    ''' </summary>
    Private m_Current As RoleAgencyStruct
    ''' <summary>
    ''' RoleAgencyStruct is a class, so Current and the list hold the same object. After AddNode(),
    ''' setting Current.Roleid = 5 changes the list entry, and that value shows up in XmlParameter.
    ''' </summary>
    Public Sub AddNode(ByVal struct As RoleAgencyStruct)
        m_Current = struct
        m_List.Add(struct)
    End Sub

    Public Sub AddNode()
        AddNode(New RoleAgencyStruct)
    End Sub

    ReadOnly Property Current() As RoleAgencyStruct
        Get
            Return m_Current
        End Get
    End Property

    ReadOnly Property Count() As Integer
        Get
            Return m_List.Count
        End Get
    End Property

    ''' <summary>
    ''' The XML is rebuilt on every read. Two entries give a root element with two children, and an
    ''' empty list gives a bare root. The Index value is written under the attribute name "indexd".
    ''' </summary>
    ReadOnly Property XmlParameter() As Utility.XmlParameter
        Get
            Dim xml As Utility.XmlParameter = New Utility.XmlParameter("root")

            For Each [each] As RoleAgencyStruct In m_List
                xml.AddParam()
                xml.AddParamValue("fromUid", [each].FromUid, Utility.XmlParameterElementMode.Attribute)
                xml.AddParamValue("roleid", [each].Roleid, Utility.XmlParameterElementMode.Attribute)
                xml.AddParamValue("agentUid", [each].AgentUid, Utility.XmlParameterElementMode.Attribute)
                xml.AddParamValue("indexd", [each].Index, Utility.XmlParameterElementMode.Attribute)
            Next
            Return xml
        End Get
    End Property

    ''' <summary>
    ''' A result of zero or below, from the procedure's scalar, returns False.
    ''' </summary>
    Public Function InsertAgency(ByVal noteid As Integer) As Boolean
        If InsertHumRoleAgency(noteid, Me.XmlParameter) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
End Class

''' <summary>
''' A mutable holder whose four values all start at 0 until they are set.
''' </summary>
Public Class RoleAgencyStruct
    Private m_FromUid As Integer = 0
    Private m_Roleid As Integer = 0
    Private m_AgentUid As Integer = 0
    Private m_Index As Integer = 0

    Public Property FromUid() As Integer
        Get
            Return m_FromUid
        End Get
        Set(ByVal Value As Integer)
            m_FromUid = Value
        End Set
    End Property

    Public Property Roleid() As Integer
        Get
            Return m_Roleid
        End Get
        Set(ByVal Value As Integer)
            m_Roleid = Value
        End Set
    End Property

    Public Property AgentUid() As Integer
        Get
            Return m_AgentUid
        End Get
        Set(ByVal Value As Integer)
            m_AgentUid = Value
        End Set
    End Property

    Public Property Index() As Integer
        Get
            Return m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property
End Class

Public Class RoleAgencyXml
    ''' <summary>
    ''' A leading 0 is added to the role ids in every mode except "2", where it is added only when
    ''' the uid has no rows. For example, roles 5 and 7 give [0,5,7] in mode "1" or an unknown mode,
    ''' and [5,7] in mode "2". No rows in mode "2" gives [0].
    ''' </summary>
    Public Shared Function GetPersonAllRole(ByVal uid As Integer) As List(Of Integer)
        Dim l As List(Of Integer) = New List(Of Integer)
        Dim db As GenericDb = GenericDb.GetDbInstance
        ' Reads roles from the WELVALIA connection, while the inserts use humanly.
        db.NewCommand("WELVALIA")
        db.CommandType = CommandType.StoredProcedure
        db.CommandText = "[WELVALIA.CommonClass.HumRoleAgency.RoleAgencyXml_1]"
        db.ParametersAdd("@__uid", uid)
        Dim dt As DataTable = db.GetDataTable
        Dim dr As DataRow

        Select Case Current.Application("MultiAgent.Mode")
            Case "1"
                l.Add(0)
            Case "2"
                If dt.Rows.Count = 0 Then l.Add(0)
            Case Else
                l.Add(0)
        End Select

        For Each dr In dt.Rows
            ' The row ids follow any leading 0, in the order the procedure returns them.
            l.Add(dr("roleid"))
        Next
        Return l
    End Function
    ''' <summary>
    ''' Each role id becomes one element that carries only a roleid attribute, with no uid or agent.
    ''' </summary>
    Public Shared Function GetPersonAllRoleXml(ByVal uid As Integer) As Utility.XmlParameter
        Dim l As List(Of Integer) = GetPersonAllRole(uid)
        Dim xml As Utility.XmlParameter = New Utility.XmlParameter("root")

        For Each [each] As Integer In l
            xml.AddParam()
            xml.AddParamValue("roleid", [each], Utility.XmlParameterElementMode.Attribute)
        Next
        Return xml
    End Function

    ''' <summary>
    ''' Every role of uid, including any leading 0, is paired with the same agentUid. These items
    ''' have no indexd attribute, unlike RoleAgencyList's payload.
    ''' </summary>
    Public Shared Function GetAgencyXml(ByVal uid As Integer, ByVal agentUid As Integer) As Utility.XmlParameter
        Dim raxml As RoleAgencyXml = New RoleAgencyXml(uid)
        Dim l As List(Of Integer) = GetPersonAllRole(uid)
        For Each [each] As Integer In l
            raxml.AddItem([each], agentUid)
        Next
        Return raxml.XmlParameter
    End Function

    Public Sub New(ByVal uid As Integer)
        ReInitialize(uid)
    End Sub

    ''' <summary>
    ''' Holds the items added since the last ReInitialize.
    ''' </summary>
    Private m_Xml As Utility.XmlParameter
    ''' <summary>
    ''' Each AddItem writes this value as fromUid.
    ''' </summary>
    Private m_Uid As Integer

    ''' <summary>重新初始化，若要换不同UID的话，一定要调用此方法.</summary>
    ''' <remarks>lastmodify: 2010-12-02.</remarks>
    Public Sub ReInitialize(Optional ByVal uid As Integer = -1)
        ' Calling it with no argument (-1) clears the items but keeps the previous uid.
        m_Xml = New Utility.XmlParameter("root")
        If Not uid = -1 Then m_Uid = uid
    End Sub


    ''' <summary>Insert a agency item.</summary>
    ''' <remarks>lastmodify: 2010-12-02.</remarks>
    Public Sub AddItem(ByVal roleid As Integer, ByVal agentUid As Integer)
        m_Xml.AddParam()
        ' The uid is read when the item is added, not when the XML is read.
        m_Xml.AddParamValue("fromUid", m_Uid, Utility.XmlParameterElementMode.Attribute)
        m_Xml.AddParamValue("roleid", roleid, Utility.XmlParameterElementMode.Attribute)
        m_Xml.AddParamValue("agentUid", agentUid, Utility.XmlParameterElementMode.Attribute)
    End Sub

    ''' <summary>
    ''' This returns the live object. Later AddItem calls change what a caller already holds, while
    ''' ReInitialize swaps in a new object and leaves an earlier reference untouched.
    ''' </summary>
    ReadOnly Property XmlParameter() As Utility.XmlParameter
        Get
            Return m_Xml
        End Get
    End Property

End Class

End Namespace
