' Stand-in for SQL Server Compact 4.0 (System.Data.SqlServerCe), which is not served here and whose
' engine is Windows-native. It holds only the members Media.vb calls and hands the work on to
' Microsoft.Data.Sqlite: the file that DataSource names is the database. SQLite keeps no password,
' so Password in the connection string is left unused.
Imports System.Data.Common
Imports Microsoft.Data.Sqlite

Namespace System.Data.SqlServerCe

    ''' <summary>
    ''' The reader underneath reads forward only, which is all Media does with a result set.
    ''' </summary>
    Public Enum ResultSetOptions
        Scrollable = 2
    End Enum

    Public Class SqlCeConnection
        Friend ReadOnly sqlite As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim given As New DbConnectionStringBuilder()
            given.ConnectionString = connectionString
            Dim target As New SqliteConnectionStringBuilder()
            target.DataSource = CStr(given("DataSource"))
            sqlite = New SqliteConnection(target.ToString())
        End Sub

        Public Sub Open()
            sqlite.Open()
        End Sub
    End Class

    Public Class SqlCeEngine
        Private connectionString As String

        Public Sub New(ByVal connectionString As String)
            Me.connectionString = connectionString
        End Sub

        ''' <summary>
        ''' SQLite makes the file when a connection to it first opens.
        ''' </summary>
        Public Sub CreateDatabase()
            Dim cn As New SqlCeConnection(connectionString)
            cn.Open()
            cn.sqlite.Close()
        End Sub
    End Class

    Public Class SqlCeCommand
        Private command As SqliteCommand
        Private mParameters As SqlCeParameterCollection

        Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
            command = New SqliteCommand(commandText, connection.sqlite)
            mParameters = New SqlCeParameterCollection(command.Parameters)
        End Sub

        ReadOnly Property Parameters() As SqlCeParameterCollection
            Get
                Return mParameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return command.ExecuteNonQuery()
        End Function

        Public Function ExecuteResultSet(ByVal options As ResultSetOptions) As SqlCeResultSet
            Return New SqlCeResultSet(command.ExecuteReader())
        End Function
    End Class

    Public Class SqlCeParameterCollection
        Private parameters As SqliteParameterCollection

        Friend Sub New(ByVal parameters As SqliteParameterCollection)
            Me.parameters = parameters
        End Sub

        Public Sub Add(ByVal parameterName As String, ByVal value As Object)
            parameters.AddWithValue(parameterName, value)
        End Sub
    End Class

    Public Class SqlCeResultSet
        Private reader As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            Me.reader = reader
        End Sub

        ReadOnly Property HasRows() As Boolean
            Get
                Return reader.HasRows
            End Get
        End Property

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Public Sub Close()
            reader.Close()
        End Sub

        ReadOnly Property Item(ByVal columnName As String) As Object
            Get
                Return reader(columnName)
            End Get
        End Property
    End Class

End Namespace
