Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports System.Reflection
Imports System.Configuration


Namespace Login
Public MustInherit Class AuthorizeBase

#Region "Abstract"
    ''' <summary>
    ''' Subclasses return the ids that ActionTemplate stores for the user.
    ''' </summary>
    Public MustOverride Function GetAuthorizeId(ByVal uid As Integer) As Integer()
    Public MustOverride Function GetAuthorizeModuleId(ByVal uid As Integer) As Integer()
#End Region

#Region "Instance"
    Private Shared AsmDictionary As New Dictionary(Of String, AuthorizeBase)
#End Region
    ''' <summary>
    ''' Checking is on only when Authorize.NeedCheck is exactly "1". A missing value or any other
    ''' value turns it off.
    ''' </summary>
    Private Shared ReadOnly Property NeedAuthorizeCheck() As Boolean
        Get
            If System.Configuration.ConfigurationManager.AppSettings("Authorize.NeedCheck") Is Nothing Then
                Return False
            ElseIf System.Configuration.ConfigurationManager.AppSettings("Authorize.NeedCheck") = "1" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Authorized when the stored procedure's scalar result for the user and id is greater than
    ''' zero.
    ''' </summary>
    Public Shared Function CheckAuthorized(ByVal uid As Integer, ByVal subapid As Integer) As Boolean
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "[WELVALIA.CommonClass.Login.AuthorizeBase_2]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__uid", uid)
        db.ParametersAdd("@__subapid", subapid)
        If db.ExecuteScalar() > 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Id 0 is always allowed, and every id is allowed while checking is off. Only otherwise is the
    ''' database asked.
    ''' </summary>
    Public Shared Function IsAuthorized(ByVal uid As Integer, ByVal subapid As Integer) As Boolean
        If subapid = 0 Then
            Return True
        End If
        If Not NeedAuthorizeCheck Then
            Return True
        Else
            Return CheckAuthorized(uid, subapid)
        End If

    End Function

#Region "Configuration "
    Public Shared ReadOnly Property AuthClass() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("Authorize.ClassName")
        End Get
    End Property

    Public Shared ReadOnly Property AuthAssembly() As String
        Get
            Return System.Configuration.ConfigurationManager.AppSettings("Authorize.AssemblyName")
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Lazily creates the configured authorizer by reflection and caches it under a lock, keyed by
    ''' the configured class name.
    ''' </summary>
    Public Shared Function GetInstance() As AuthorizeBase
        SyncLock AsmDictionary
            If Not AsmDictionary.ContainsKey(AuthClass) Then
                AsmDictionary.Add(AuthClass, System.Reflection.Assembly.Load(AuthAssembly).CreateInstance(AuthClass))
            End If
            Return AsmDictionary.Item(AuthClass)
        End SyncLock
    End Function
    ''' <summary>
    ''' Template method. It builds a root element with one child per id from GetAuthorizeId, each
    ''' carrying the id as an attribute, and sends it with the uid to the stored procedure. With no
    ''' ids the XML holds only the root element.
    ''' </summary>
    Public Sub ActionTemplate(ByVal uid As Integer)
        Dim xml As New XmlParameter("root")
        Dim authidlist As Integer() = GetAuthorizeId(uid)

        For i As Integer = 0 To authidlist.Length - 1

            xml.AddParam()
            xml.AddParamValue("id", authidlist(i), XmlParameterElementMode.Attribute)
        Next
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "[WELVALIA.CommonClass.Login.AuthorizeBase_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__uid", uid)
        db.ParametersAddNtext("@__xml", xml.InnerXml)
        db.ExecuteNonQuery()
    End Sub

End Class
End Namespace
