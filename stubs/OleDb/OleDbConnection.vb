' Stand-in for System.Data.OleDb.OleDbConnection with the Jet provider (Mono's OleDb is not
' implemented): opens the file named by the connection string's "Data Source" as a SQLite
' database through Mono.Data.Sqlite. The other keys (Provider, Jet password) are not used.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Private ReadOnly _sqlite As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim jet As New Common.DbConnectionStringBuilder()
            jet.ConnectionString = connectionString
            Dim builder As New SqliteConnectionStringBuilder()
            builder.DataSource = CStr(jet("Data Source")).Replace("\", "/")
            ' Jet cannot open a missing file; SQLite would create an empty one.
            builder.FailIfMissing = True
            _sqlite = New SqliteConnection(builder.ConnectionString)
        End Sub

        Friend ReadOnly Property SqliteConnection() As SqliteConnection
            Get
                Return _sqlite
            End Get
        End Property

        Public ReadOnly Property State() As ConnectionState
            Get
                Return _sqlite.State
            End Get
        End Property

        Public Sub Open()
            _sqlite.Open()
        End Sub

        Public Sub Close()
            _sqlite.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _sqlite.Dispose()
        End Sub

    End Class

End Namespace
