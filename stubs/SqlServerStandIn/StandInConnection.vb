Imports Mono.Data.Sqlite

''' <summary>
''' "Data Source=FOLDER;Initial Catalog=NAME": the database NAME is the file FOLDER/NAME.db (a relative
''' folder is taken from the program's base directory). Other databases are attached on demand.
''' </summary>
Public Class StandInConnection
    Inherits DbConnection

    Private m_ConnectionString As String = ""
    Private m_Folder As String = ""
    Private m_Database As String = ""
    Private m_Inner As SqliteConnection
    Private ReadOnly attached As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Shared Sub New()
        TSql.Register()
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(connectionString As String)
        Me.ConnectionString = connectionString
    End Sub

    Public Overrides Property ConnectionString As String
        Get
            Return m_ConnectionString
        End Get
        Set(value As String)
            m_ConnectionString = value
            Dim b As New DbConnectionStringBuilder() With {.ConnectionString = value}
            Dim folder As Object = Nothing, db As Object = Nothing
            If Not b.TryGetValue("Data Source", folder) Then folder = "."
            If Not b.TryGetValue("Initial Catalog", db) AndAlso Not b.TryGetValue("Database", db) Then db = "master"
            m_Folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, CStr(folder))
            m_Database = CStr(db)
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return m_Database
        End Get
    End Property

    ''' <summary>
    ''' Gives the folder resolved against the base directory, whereas SqlConnection gives the Data
    ''' Source as the connection string wrote it.
    ''' </summary>
    Public Overrides ReadOnly Property DataSource As String
        Get
            Return m_Folder
        End Get
    End Property

    ''' <summary>
    ''' A fixed text, whereas SqlConnection reports the version of the server it is connected to.
    ''' </summary>
    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return "SQLite stand-in"
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return If(m_Inner Is Nothing, ConnectionState.Closed, m_Inner.State)
        End Get
    End Property

    ''' <summary>The SQLite connection of the current database (open).</summary>
    Public ReadOnly Property Inner As SqliteConnection
        Get
            Return m_Inner
        End Get
    End Property

    Private Function FileOf(name As String) As String
        Return Path.Combine(m_Folder, name & ".db")
    End Function

    ''' <summary>
    ''' Opening a connection that is already open makes a new SQLite connection here, whereas
    ''' SqlConnection throws InvalidOperationException.
    ''' </summary>
    Public Overrides Sub Open()
        Directory.CreateDirectory(m_Folder)
        m_Inner = New SqliteConnection("Data Source=" & FileOf(m_Database) & ";Version=3")
        m_Inner.Open()
        attached.Clear()
    End Sub

    Public Overrides Sub Close()
        If m_Inner IsNot Nothing Then m_Inner.Dispose()
        m_Inner = Nothing
    End Sub

    ''' <summary>
    ''' On a closed connection this only changes the name, whereas SqlConnection.ChangeDatabase
    ''' throws when the connection is not open.
    ''' </summary>
    Public Overrides Sub ChangeDatabase(databaseName As String)
        Dim wasOpen As Boolean = State = ConnectionState.Open
        Close()
        m_Database = databaseName
        If wasOpen Then Open()
    End Sub

    ''' <summary>Makes another database reachable as NAME.table; the current one is "main".</summary>
    Public Function SchemaOf(name As String) As String
        If String.Equals(name, m_Database, StringComparison.OrdinalIgnoreCase) Then Return "main"
        If attached.Add(name) Then
            Using c As New SqliteCommand("ATTACH DATABASE @file AS [" & name & "]", m_Inner)
                c.Parameters.AddWithValue("@file", FileOf(name))
                c.ExecuteNonQuery()
            End Using
        End If
        Return "[" & name & "]"
    End Function

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Return m_Inner.BeginTransaction(isolationLevel)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New StandInCommand() With {.Connection = Me}
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Close()
        MyBase.Dispose(disposing)
    End Sub
End Class
