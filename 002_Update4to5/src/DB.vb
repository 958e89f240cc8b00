' Data classes for absence entries and groups, forward-only readers over OleDb query results, one
' shared connection, and a base class that exposes a table as an enumerable of T. A caller gets
' the OleDbConnection from AccessDBConnectionProvider and runs a query. It hands the resulting
' OleDbDataReader to UsersDataReader, GroupDataReader or QueryEnumerator, which close it on
' Dispose while the connection stays open. Each of them reads the current row only after Read or
' MoveNext has returned True. QueryEnumerator calls back into its collection's Fetch for each row,
' so rows reach the caller as typed items.
Imports System.Data.OleDb

Namespace DB

    ''' <summary>
    ''' One absence entry of a user (a UserProperties row, or an appointment read from the mailbox).
    ''' </summary>
    Public Class UserPropertiesInfo
        Public Property Id() As Integer
        Public Property SAMAccountName() As String = String.Empty
        Public Property eMail() As String = String.Empty
        Public Property [From]() As Date
        Public Property [To]() As Date
        Public Property UserTimezone() As String = String.Empty
        Public Property Forward() As String = String.Empty
        Public Property ForwardDGN() As String = String.Empty
        Public Property ForwardsAMAccountName() As String = String.Empty
        Public Property ForwardInfoOnly() As Boolean
        Public Property ToMeToo() As Boolean
        Public Property Category() As String = String.Empty
        Public Property CategoryID() As Integer
        Public Property Notes() As String = String.Empty
        Public Property NoteXtnd() As String = String.Empty
        Public Property OutOfOffice() As Boolean
        Public Property TFrom() As String = String.Empty
        Public Property TTo() As String = String.Empty
        Public Property Template() As String = String.Empty
        Public Property ExtSend() As Integer
        Public Property AppointmentType() As Integer
        Public Property ExchangeID() As String = String.Empty
        Public Property ChangeKey() As String = String.Empty
        Public Property IsReadComplete() As Boolean

        ''' <summary>
        ''' Shallow copy; every property is a value type or an immutable String, so the copy can be
        ''' changed without touching the original.
        ''' </summary>
        Public Function Clone() As UserPropertiesInfo
            Return DirectCast(MemberwiseClone(), UserPropertiesInfo)
        End Function
    End Class

    ''' <summary>
    ''' One row of the Groups table.
    ''' </summary>
    Public Class GroupInfo
        Public Property Id() As Integer
        Public Property Groupname() As String = String.Empty
        Public Property OOFTemplate() As String = String.Empty
        Public Property Priority() As Integer
        Public Property PublicFolder() As String = String.Empty
        Public Property PublicFolderIsRessourceMailbox() As Boolean
    End Class

    ''' <summary>
    ''' Reads the rows of a Users query. Disposing it closes the reader.
    ''' </summary>
    Public Class UsersDataReader
        Implements IDisposable

        ''' <summary>
        ''' Closed by Dispose; the connection it came from is left open.
        ''' </summary>
        Private ReadOnly _reader As OleDbDataReader

        Public Sub New(ByVal reader As OleDbDataReader)
            _reader = reader
        End Sub

        ''' <summary>
        ''' Moves to the next row; the properties below read whatever row is current, so call this
        ''' first and stop once it returns False.
        ''' </summary>
        Public Function Read() As Boolean
            Return _reader.Read()
        End Function

        Public ReadOnly Property Id() As Integer
            Get
                ' ZahlAuslesen reads a NULL or non-numeric id as 0.
                Return ZahlAuslesen(_reader("id"))
            End Get
        End Property

        Public ReadOnly Property UserName() As String
            Get
                ' auslesen turns a NULL column into an empty string, as for Language and
                ' ShowOnlyThisGrp.
                Return auslesen(_reader("UserName"))
            End Get
        End Property

        Public ReadOnly Property Language() As String
            Get
                Return auslesen(_reader("Language"))
            End Get
        End Property

        Public ReadOnly Property ShowForwardPanel() As Boolean
            Get
                ' Convert.ToBoolean takes a stored Boolean, a number (0 is False, any other is
                ' True) or the text True/False; a NULL here throws instead of giving False, unlike
                ' the text columns.
                Return Convert.ToBoolean(_reader("ShowFwdPnl"))
            End Get
        End Property

        Public ReadOnly Property ShowDateButton() As Boolean
            Get
                Return Convert.ToBoolean(_reader("ShowDateBtn"))
            End Get
        End Property

        Public ReadOnly Property ShowHideGrpMnu() As Boolean
            Get
                Return Convert.ToBoolean(_reader("ShowHideGrpMnu"))
            End Get
        End Property

        Public ReadOnly Property ShowOnlyThisGrp() As String
            Get
                Return auslesen(_reader("ShowOnlyThisGrp"))
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _reader.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Reads the rows of a Groups query. Disposing it closes the reader.
    ''' </summary>
    Public Class GroupDataReader
        Implements IDisposable

        Private ReadOnly _reader As OleDbDataReader

        Public Sub New(ByVal reader As OleDbDataReader)
            _reader = reader
        End Sub

        Public Function Read() As Boolean
            Return _reader.Read()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _reader.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Hands out one connection to the database, opening it on first use or after it was closed.
    ''' </summary>
    Public Class AccessDBConnectionProvider
        ''' <summary>
        ''' Created once and never closed or disposed by this class; every GetConnection call
        ''' returns this same object.
        ''' </summary>
        Private ReadOnly _connection As OleDbConnection

        Public Sub New(ByVal connectionString As String)
            _connection = New OleDbConnection(connectionString)
        End Sub

        Public Function GetConnection() As OleDbConnection
            ' Any state other than Open leads to Open, so a connection closed elsewhere is
            ' reopened on the next call.
            If _connection.State <> ConnectionState.Open Then _connection.Open()
            Return _connection
        End Function
    End Class

    ''' <summary>
    ''' A table read as a collection of T: the subclass supplies the queries and Fetch, which turns
    ''' the reader's current row into a T.
    ''' </summary>
    Public MustInherit Class DbEnityCollectionBase(Of T)
        Implements IEnumerable(Of T)

        ''' <summary>
        ''' The subclass decides what id means for DeleteItem, GetItem and UpdateItem; the base
        ''' never calls them.
        ''' </summary>
        Public MustOverride Sub DeleteItem(ByVal id As Object)
        ''' <summary>
        ''' Called by QueryEnumerator once per row; it must build T from the current row and not
        ''' advance the reader, or rows would be skipped.
        ''' </summary>
        Public MustOverride Function Fetch(ByVal reader As OleDbDataReader) As T
        Public MustOverride Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Public MustOverride Function GetItem(ByVal id As Object) As T
        Public MustOverride Function UpdateItem(ByVal id As Object, ByVal item As T) As T

        ''' <summary>
        ''' The non-generic IEnumerable forwards here, so untyped For Each loops see the same items
        ''' as typed ones.
        ''' </summary>
        Private Function GetObjectEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>
        ''' Walks an open reader once, fetching each row through the collection; disposing it
        ''' closes the reader.
        ''' </summary>
        Public Class QueryEnumerator
            Implements IEnumerator(Of T)

            Private ReadOnly _collection As DbEnityCollectionBase(Of T)
            Private ReadOnly _reader As OleDbDataReader
            ''' <summary>
            ''' Holds the last fetched row: the default of T before the first MoveNext, and still
            ''' the last item after the reader runs out.
            ''' </summary>
            Private _current As T

            Public Sub New(ByVal collection As DbEnityCollectionBase(Of T), ByVal reader As OleDbDataReader)
                _collection = collection
                _reader = reader
            End Sub

            Public ReadOnly Property Current() As T Implements IEnumerator(Of T).Current
                Get
                    Return _current
                End Get
            End Property

            Private ReadOnly Property CurrentObject() As Object Implements IEnumerator.Current
                Get
                    Return _current
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                ' After the last row Read gives False and _current is left unchanged.
                If Not _reader.Read() Then Return False
                _current = _collection.Fetch(_reader)
                Return True
            End Function

            ''' <summary>
            ''' The reader only goes forward.
            ''' </summary>
            Public Sub Reset() Implements IEnumerator.Reset
                Throw New NotSupportedException()
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' Closes the reader the enumerator was given; a For Each loop disposes the
                ' enumerator when it ends or is left early.
                _reader.Close()
            End Sub
        End Class
    End Class

End Namespace
