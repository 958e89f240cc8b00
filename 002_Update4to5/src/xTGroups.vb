' Maps rows of the database table Groups to GroupInfo objects keyed by Groupname, using OLE DB
' commands on the connection that the constructor's provider supplies. GetEnumerator and
' GetIAlltems both read the table ordered by Priority from high to low and turn each row into an
' item through Fetch, while GetItem returns the first row with a given name or Nothing. UpdateItem
' calls GetItem first and then either inserts or updates, so one method both creates and saves a
' group. Fetch and UpdateItem show errors in a message box and then pass them on.
Imports Update4to5.modConvert4to5
Imports System.Data.OleDb

Public Class xTGroups
    Inherits DbEnityCollectionBase(Of GroupInfo)

    ''' <summary>
    ''' Set only in the constructor, and every method takes its connection from it.
    ''' </summary>
    Private _provider As AccessDBConnectionProvider

    Public Sub New(ByVal provider As AccessDBConnectionProvider)
        _provider = provider
    End Sub

    ''' <summary>
    ''' The id is turned into a string and matched on Groupname. If no row matches, nothing is
    ''' deleted and no error is raised, and the result of ExecuteScalar is ignored.
    ''' </summary>
    Public Overrides Sub DeleteItem(ByVal id As Object)
        Dim command As OleDbCommand = New OleDbCommand("DELETE FROM Groups WHERE [Groupname]=?", _
        _provider.GetConnection)
        ' OLE DB binds "?" placeholders by position, so the parameter name is only a label and the
        ' order of the Add calls is what counts.
        command.Parameters.AddWithValue("@Groupname", Convert.ToString(id))
        command.ExecuteScalar()

    End Sub

    Public Overrides Function Fetch(ByVal reader As OleDbDataReader) As GroupInfo
        Dim item As New GroupInfo
        With item
            Try
                .Groupname = auslesen(reader("Groupname"))
                .OOFTemplate = auslesen(reader("OOFTemplate"))
                ' A null Priority reads as 0. GetBoolean throws on DBNull or on another column type.
                .Priority = ZahlAuslesen(reader("Priority"))
                .PublicFolder = auslesen(reader("PublicFolder"))
                .PublicFolderIsRessourceMailbox = reader.GetBoolean(reader.GetOrdinal("PublicFolderIsRessourceMailbox"))

            Catch ex As Exception
                ' The error is shown to the user and then rethrown, so callers still see it.
                TraceUtils.WriteLine("MBox Fetch TGroups")
                MessageBox.Show(ex.ToString, ReturnLanguageString("ErrorInfo"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Throw
            End Try
        End With
        ' After a read error the exception is passed on, so no partly filled item is returned.
        Return item
    End Function

    ''' <summary>
    ''' The reader is not closed here. It is passed open, together with this collection, to
    ''' QueryEnumerator.
    ''' </summary>
    Public Overrides Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of GroupInfo)
        Dim command As OleDbCommand = New OleDbCommand("SELECT * FROM Groups ORDER BY Priority desc", _
        _provider.GetConnection)
        Dim reader As OleDbDataReader = command.ExecuteReader()
        Return New QueryEnumerator(CType(Me, DbEnityCollectionBase(Of GroupInfo)), reader)
    End Function

    ''' <summary>
    ''' Unlike GetEnumerator, this reads every row at once into a list. An empty table gives an
    ''' empty list.
    ''' </summary>
    Public Function GetIAlltems() As List(Of GroupInfo)
        Dim List As New List(Of GroupInfo)
        Dim command As OleDbCommand = New OleDbCommand("SELECT * FROM Groups ORDER BY Priority desc", _
        _provider.GetConnection)
        Dim reader As OleDbDataReader = command.ExecuteReader()
        Do While reader.Read
            Try
                ' Fetch passes its read errors on, so partly read groups are skipped here.
                List.Add(Fetch(reader))
            Catch ex As Exception
            End Try
        Loop
        reader.Close()
        Return List
    End Function

    Public Overrides Function GetItem(ByVal id As Object) As GroupInfo
        Dim command As OleDbCommand = New OleDbCommand("SELECT * FROM Groups WHERE Groupname=?", _
        _provider.GetConnection)
        command.Parameters.AddWithValue("@Groupname", Convert.ToString(id))
        Dim reader As OleDbDataReader = command.ExecuteReader()
        Try
            ' Only the first matching row is read, so any later rows with the same Groupname are
            ' ignored.
            If reader.Read Then
                Return Fetch(reader)
            Else
                Return Nothing
            End If
        Finally
            ' The reader is disposed even when Fetch throws.
            If Not (reader Is Nothing) Then
                reader.Dispose()
            End If

        End Try
    End Function

    Public Overrides Function UpdateItem(ByVal id As Object, ByVal item As GroupInfo) As GroupInfo
        Dim command As OleDbCommand = New OleDbCommand()
        Try
            command.Connection = _provider.GetConnection
            ' The existence check uses id, but both statements below use item.Groupname. For
            ' example, with id "A" and item.Groupname "B", the update branch runs if "A" exists
            ' and then updates the row named "B".
            If (GetItem(id) Is Nothing) Then
                Try
                    command.CommandText = "INSERT INTO Groups ([Groupname],[OOFTemplate],[Priority],[PublicFolder],[PublicFolderIsRessourceMailbox]) Values(?,?,?,?,?)"
                    ' A Groupname of Nothing is stored as an empty string, and the same holds for
                    ' the other text columns.
                    command.Parameters.AddWithValue("@Groupname", If(item.Groupname, String.Empty))
                    command.Parameters.AddWithValue("@OOFTemplate", If(item.OOFTemplate, String.Empty))
                    command.Parameters.AddWithValue("@Priority", item.Priority)
                    command.Parameters.AddWithValue("@PublicFolder", If(item.PublicFolder, String.Empty))
                    ' In VB, CInt(True) is -1 and CInt(False) is 0.
                    command.Parameters.AddWithValue("@PublicFolderIsRessourceMailbox", CInt(item.PublicFolderIsRessourceMailbox))
                    command.ExecuteScalar()
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    Throw
                End Try
            Else
                Try
                    command.CommandText = "UPDATE Groups SET [OOFTemplate]=?,[Priority]=?,[PublicFolder]=?,[PublicFolderIsRessourceMailbox]=? WHERE Groupname=?"
                    command.Parameters.AddWithValue("@OOFTemplate", If(item.OOFTemplate, String.Empty))
                    command.Parameters.AddWithValue("@Priority", item.Priority)
                    command.Parameters.AddWithValue("@PublicFolder", If(item.PublicFolder, String.Empty))
                    command.Parameters.AddWithValue("@PublicFolderIsRessourceMailbox", CInt(item.PublicFolderIsRessourceMailbox))
                    ' Groupname is added last because the WHERE placeholder comes after the four
                    ' SET placeholders.
                    command.Parameters.AddWithValue("@Groupname", If(item.Groupname, String.Empty))
                    command.ExecuteScalar()
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    Throw
                End Try
            End If
            ' The same item that was passed in is returned, unchanged.
            Return item
        Finally
            ' Only the command is disposed here. The connection from the provider is left open.
            If Not (command Is Nothing) Then
                command.Dispose()
            End If
        End Try
    End Function
End Class
