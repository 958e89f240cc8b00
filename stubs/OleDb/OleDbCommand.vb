' Stand-in for System.Data.OleDb.OleDbCommand (Jet SQL): runs the command on the connection's
' SQLite database through Mono.Data.Sqlite. The '?' parameters are bound by position, as OLE DB
' does. The few Jet statements SQLite does not take are translated before they run.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbCommand
        Implements IDisposable

        Private _commandText As String = String.Empty
        Private _connection As OleDbConnection
        Private ReadOnly _parameters As New OleDbParameterCollection()

        Public Sub New()
        End Sub

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            _commandText = commandText
            _connection = connection
        End Sub

        Public Property CommandText() As String
            Get
                Return _commandText
            End Get
            Set(ByVal value As String)
                _commandText = value
            End Set
        End Property

        Public Property Connection() As OleDbConnection
            Get
                Return _connection
            End Get
            Set(ByVal value As OleDbConnection)
                _connection = value
            End Set
        End Property

        Public ReadOnly Property Parameters() As OleDbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Using command As SqliteCommand = BuildSqliteCommand()
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using command As SqliteCommand = BuildSqliteCommand()
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Dim command As SqliteCommand = BuildSqliteCommand()
            Return New OleDbDataReader(command, command.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Function BuildSqliteCommand() As SqliteCommand
            Dim command As New SqliteCommand(ToSqlite(_commandText), _connection.SqliteConnection)
            For Each parameter As OleDbParameter In _parameters
                command.Parameters.Add(New SqliteParameter() With {.Value = parameter.Value})
            Next
            Return command
        End Function

        ''' <summary>
        ''' Jet fills a new Yes/No column with No and never holds Null in it; Jet compares text without
        ''' regard to case; Jet's ADD PRIMARY KEY, "DELETE * FROM" and @@IDENTITY have no SQLite syntax.
        ''' </summary>
        Private Shared Function ToSqlite(ByVal sql As String) As String
            If Regex.IsMatch(sql, "^\s*(CREATE|ALTER)\s+TABLE\b", RegexOptions.IgnoreCase) Then
                sql = Regex.Replace(sql, "\b(TEXT|MEMO)\b(\s*\(\d+\))?", "$0 COLLATE NOCASE", RegexOptions.IgnoreCase)
            End If
            If Regex.IsMatch(sql, "^\s*ALTER\s+TABLE\s+.+\s+ADD\s+(COLUMN\s+)?\S+\s+BIT\s*$", RegexOptions.IgnoreCase) Then
                Return sql & " NOT NULL DEFAULT 0"
            End If
            Dim primaryKey As Match = Regex.Match(sql, "^\s*ALTER\s+TABLE\s+[`\[]?([^`\]]+?)[`\]]?\s+ADD\s+PRIMARY\s+KEY\s*(\(.+\))\s*$", RegexOptions.IgnoreCase)
            If primaryKey.Success Then
                Dim table As String = primaryKey.Groups(1).Value
                Return "CREATE UNIQUE INDEX [PK_" & table & "] ON [" & table & "] " & primaryKey.Groups(2).Value
            End If
            sql = Regex.Replace(sql, "^\s*DELETE\s+\*\s+FROM\b", "DELETE FROM", RegexOptions.IgnoreCase)
            Return sql.Replace("@@IDENTITY", "last_insert_rowid()")
        End Function

    End Class

End Namespace
