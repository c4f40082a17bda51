Imports System.Configuration
Imports System.Data.Common

Namespace Db

    ''' <summary>The kind of database behind a GenericDb.</summary>
    Public Enum DbType
        SqlClient = 0
    End Enum

    ''' <summary>Target types of GenericDb.CastType.</summary>
    Public Enum CastType
        Int
        [Integer]
        [String]
        ToInt
        CSInteger
        Int32
        ToDateTime
        CastDateTime
        t_int
    End Enum

    ''' <summary>
    ''' The library's ADO.NET wrapper: one command at a time on a named database of one connection.
    ''' The provider comes from DbProviderFactories: System.Data.SqlClient for DbType.SqlClient, unless
    ''' the app setting "mssql.provider" names another invariant. The connection string is the one
    ''' given, else the app setting "mssql".
    ''' </summary>
    Public Class GenericDb
        Private ReadOnly factory As DbProviderFactory
        Private ReadOnly connectionString As String
        Private databaseName As String = ""
        Private command As DbCommand

        Protected Sub New(ByVal factory As DbProviderFactory, ByVal connectionString As String)
            Me.factory = factory
            Me.connectionString = connectionString
            NewCommand()
        End Sub

        Public Shared Function GetDbInstance(Optional ByVal type As DbType = DbType.SqlClient, Optional ByVal connectionString As String = "") As GenericDb
            If connectionString = "" Then connectionString = ConfigurationManager.AppSettings("mssql")
            Dim invariant As String = ConfigurationManager.AppSettings("mssql.provider")
            If invariant = "" Then invariant = "System.Data.SqlClient"
            Return New SqlClientDb(DbProviderFactories.GetFactory(invariant), connectionString)
        End Function

        ''' <summary>The type given by its name or number, as a setting holds it.</summary>
        Public Shared Function GetDbInstance(ByVal type As String, ByVal connectionString As String) As GenericDb
            Return GetDbInstance(CType([Enum].Parse(GetType(DbType), type, True), DbType), connectionString)
        End Function

        ''' <summary>Starts a fresh command on the named database, or on the connection's own when empty.</summary>
        Public Sub NewCommand(Optional ByVal dbname As String = "")
            databaseName = dbname
            command = factory.CreateCommand()
        End Sub

        Public Property CommandText() As String
            Get
                Return command.CommandText
            End Get
            Set(ByVal value As String)
                command.CommandText = value
            End Set
        End Property

        Public Property CommandType() As System.Data.CommandType
            Get
                Return command.CommandType
            End Get
            Set(ByVal value As System.Data.CommandType)
                command.CommandType = value
            End Set
        End Property

        ''' <summary>Seconds the command may run.</summary>
        Public Property TimeOut() As Integer
            Get
                Return command.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                command.CommandTimeout = value
            End Set
        End Property

        Public Sub ParametersAdd(ByVal name As String, ByVal value As Object)
            AddParameter(name, value)
        End Sub

        ''' <summary>A long text (ntext) parameter, such as an XML document.</summary>
        Public Sub ParametersAddNtext(ByVal name As String, ByVal value As Object)
            Dim p As DbParameter = AddParameter(name, value)
            p.DbType = System.Data.DbType.String
            If TypeOf p Is SqlClient.SqlParameter Then CType(p, SqlClient.SqlParameter).SqlDbType = SqlDbType.NText
        End Sub

        Private Function AddParameter(ByVal name As String, ByVal value As Object) As DbParameter
            Dim p As DbParameter = command.CreateParameter()
            p.ParameterName = name
            p.Value = If(value Is Nothing, DBNull.Value, value)
            command.Parameters.Add(p)
            Return p
        End Function

        ''' <summary>The first result set of the command; the name is not used.</summary>
        Public Function GetDataTable(Optional ByVal name As String = "") As DataTable
            Using connection As DbConnection = Open()
                Using reader As DbDataReader = command.ExecuteReader()
                    Dim table As New DataTable()
                    table.Load(reader)
                    Return table
                End Using
            End Using
        End Function

        ''' <summary>The first column of the first row, Nothing when there is no row.</summary>
        Public Function ExecuteScalar() As Object
            Using connection As DbConnection = Open()
                Return command.ExecuteScalar()
            End Using
        End Function

        ''' <summary>The number of rows affected; a failure is traced and gives 0.</summary>
        Public Function ExecuteNonQuery() As Integer
            Try
                Return Execute()
            Catch ex As Exception
                Trace.WriteLine("GenericDb.ExecuteNonQuery " & command.CommandText & ": " & ex.ToString())
                Return 0
            End Try
        End Function

        ''' <summary>ExecuteNonQuery whose failure reaches the caller.</summary>
        Public Sub ExecuteNonQuery_Exception()
            Execute()
        End Sub

        Private Function Execute() As Integer
            Using connection As DbConnection = Open()
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Private Function Open() As DbConnection
            Dim connection As DbConnection = factory.CreateConnection()
            connection.ConnectionString = connectionString
            connection.Open()
            If databaseName <> "" Then connection.ChangeDatabase(databaseName)
            command.Connection = connection
            Return connection
        End Function

        ''' <summary>Converts a column value; DBNull, Nothing and "" give the type's default.</summary>
        Public Shared Function CastType(ByVal value As Object, ByVal type As Db.CastType) As Object
            Dim empty As Boolean = value Is Nothing OrElse IsDBNull(value) OrElse value.ToString() = ""
            Select Case type
                Case Db.CastType.String
                    Return If(empty, "", value.ToString())
                Case Db.CastType.ToDateTime, Db.CastType.CastDateTime
                    Return If(empty, Nothing, CDate(value))
                Case Else
                    Return If(empty, 0, CInt(value))
            End Select
        End Function
    End Class

    ''' <summary>GenericDb on SQL Server (DbType.SqlClient).</summary>
    Public Class SqlClientDb
        Inherits GenericDb

        Public Sub New(ByVal factory As DbProviderFactory, ByVal connectionString As String)
            MyBase.New(factory, connectionString)
        End Sub
    End Class
End Namespace
