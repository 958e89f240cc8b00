' Stand-in for System.Data.OleDb.OleDbDataReader: reads the rows of a Mono.Data.Sqlite reader.
' Columns are found by name without regard to case, as in Jet.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Wraps a SQLite reader; closing or disposing it also disposes the SQLite command behind it,
    ''' which an OleDb reader leaves to its owner.
    ''' </summary>
    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly _command As SqliteCommand
        Private ReadOnly _reader As SqliteDataReader

        Friend Sub New(ByVal command As SqliteCommand, ByVal reader As SqliteDataReader)
            _command = command
            _reader = reader
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return _reader(name)
            End Get
        End Property

        Public Function Read() As Boolean
            Return _reader.Read()
        End Function

        Public Function GetOrdinal(ByVal name As String) As Integer
            Return _reader.GetOrdinal(name)
        End Function

        Public Function GetInt32(ByVal ordinal As Integer) As Integer
            Return _reader.GetInt32(ordinal)
        End Function

        Public Function GetBoolean(ByVal ordinal As Integer) As Boolean
            Return _reader.GetBoolean(ordinal)
        End Function

        Public ReadOnly Property IsClosed() As Boolean
            Get
                Return _reader.IsClosed
            End Get
        End Property

        Public Sub Close()
            _reader.Close()
            _command.Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

    End Class

End Namespace
