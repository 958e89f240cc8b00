' Stand-in for the Exchange server behind the Independentsoft.Exchange EWS client (no Exchange here):
' the mailboxes (folders, items, out-of-office settings, rules) and the public folders, kept in one
' file in the folder named by the environment variable EXCHANGE_STUB_DIR (default: ExchangeStub in
' the temp folder). Every call reads the file and writes it back, so all Service instances of a
' process, and later runs, see what earlier calls stored; a new folder starts an empty store.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Independentsoft.Exchange

    Public Enum StandardFolder
        Inbox
        Calendar
        Contacts
        Tasks
        DeletedItems
        PublicFoldersRoot
    End Enum

    Public NotInheritable Class FolderClass
        Public Const MailFolder As String = "IPF.Note"
    End Class

    Public Class Folder
        Public Property FolderId As FolderId
        Public Property DisplayName As String
        Public Property FolderClass As String
        Public Property HasSubFolders As Boolean
    End Class

    Public MustInherit Class BaseFolderId
        Friend MustOverride Function Locate(ByVal store As StoreData, ByVal ownMailbox As String) As FolderData
    End Class

    Public Class FolderId
        Inherits BaseFolderId

        Public Property Id As String

        Public Sub New(ByVal id As String)
            Me.Id = id
        End Sub

        Friend Overrides Function Locate(ByVal store As StoreData, ByVal ownMailbox As String) As FolderData
            Dim found = store.Folders.Find(Function(f) f.Id = Id)
            If found Is Nothing Then Throw New ServiceRequestException("The specified folder could not be found in the store.")
            Return found
        End Function
    End Class

    ''' <summary>A standard folder of a mailbox; without a mailbox, of the service's own mailbox.</summary>
    Public Class StandardFolderId
        Inherits BaseFolderId

        Private ReadOnly _folder As StandardFolder
        Private ReadOnly _mailbox As Mailbox

        Public Sub New(ByVal folder As StandardFolder)
            _folder = folder
        End Sub

        Public Sub New(ByVal folder As StandardFolder, ByVal mailbox As Mailbox)
            _folder = folder
            _mailbox = mailbox
        End Sub

        Friend Overrides Function Locate(ByVal store As StoreData, ByVal ownMailbox As String) As FolderData
            Return store.StandardFolderOf(If(_mailbox Is Nothing, ownMailbox, _mailbox.EmailAddress), _folder)
        End Function
    End Class

    <Serializable>
    Friend Class FolderData
        Public Id As String = StoreData.NewKey()
        Public ParentId As String
        Public Mailbox As String
        Public Standard As StandardFolder?
        Public DisplayName As String
        Public FolderClass As String
        Public Items As New List(Of Item)
    End Class

    <Serializable>
    Friend Class MailboxData
        Public Address As String
        Public OutOfOffice As OutOfOffice
        Public Rules As New List(Of Rule)
    End Class

    <Serializable>
    Friend Class StoreData
        Public Mailboxes As New List(Of MailboxData)
        Public Folders As New List(Of FolderData)

        Private Shared ReadOnly Gate As New Object

        ''' <summary>Runs work on the stored data and saves what it changed.</summary>
        Public Shared Function Use(Of T)(ByVal work As Func(Of StoreData, T)) As T
            SyncLock Gate
                Dim dir As String = Environment.GetEnvironmentVariable("EXCHANGE_STUB_DIR")
                If String.IsNullOrEmpty(dir) Then dir = Path.Combine(Path.GetTempPath(), "ExchangeStub")
                Dim file As String = Path.Combine(dir, "store.bin")
                Dim data As New StoreData
                If IO.File.Exists(file) Then
                    Using stream = IO.File.OpenRead(file)
                        data = DirectCast(New BinaryFormatter().Deserialize(stream), StoreData)
                    End Using
                End If
                Dim result As T = work(data)
                Directory.CreateDirectory(dir)
                Using stream = IO.File.Create(file)
                    Call New BinaryFormatter().Serialize(stream, data)
                End Using
                Return result
            End SyncLock
        End Function

        Public Shared Function Copy(Of T)(ByVal value As T) As T
            Using stream As New MemoryStream
                Dim formatter As New BinaryFormatter()
                formatter.Serialize(stream, value)
                stream.Position = 0
                Return DirectCast(formatter.Deserialize(stream), T)
            End Using
        End Function

        Public Shared Function NewKey() As String
            Return Guid.NewGuid().ToString("N")
        End Function

        ''' <summary>The mailbox of an address; a mailbox not seen before is set up with its standard folders.</summary>
        Public Function Mailbox(ByVal address As String) As MailboxData
            If String.IsNullOrEmpty(address) Then Throw New ServiceRequestException("The SMTP address has no mailbox associated with it.")
            Dim found = Mailboxes.Find(Function(m) String.Equals(m.Address, address, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then
                found = New MailboxData With {.Address = address}
                Mailboxes.Add(found)
                For Each kind In {StandardFolder.Inbox, StandardFolder.Calendar, StandardFolder.Contacts, StandardFolder.Tasks, StandardFolder.DeletedItems}
                    Dim folderClass = If(kind = StandardFolder.Calendar, "IPF.Appointment", If(kind = StandardFolder.Contacts, "IPF.Contact", If(kind = StandardFolder.Tasks, "IPF.Task", "IPF.Note")))
                    Folders.Add(New FolderData With {.Mailbox = address, .Standard = kind, .DisplayName = kind.ToString(), .FolderClass = folderClass})
                Next
            End If
            Return found
        End Function

        ''' <summary>A standard folder of a mailbox, or the root of the public folders (shared by all).</summary>
        Public Function StandardFolderOf(ByVal address As String, ByVal kind As StandardFolder) As FolderData
            If kind = StandardFolder.PublicFoldersRoot Then
                Dim root = Folders.Find(Function(f) f.Standard.Equals(kind))
                If root Is Nothing Then
                    root = New FolderData With {.Standard = kind, .DisplayName = kind.ToString()}
                    Folders.Add(root)
                End If
                Return root
            End If
            Dim owner = Mailbox(address).Address
            Return Folders.Find(Function(f) f.Standard.Equals(kind) AndAlso f.Mailbox = owner)
        End Function

        ''' <summary>The stored item an id names and its folder; index is the occurrence number for an
        ''' occurrence of a series (the item is then the series), else 0.</summary>
        Public Function Lookup(ByVal id As ItemId, ByRef folder As FolderData, ByRef index As Integer) As Item
            Dim key As String = If(id?.Id, "")
            index = If(TypeOf id Is OccurrenceItemId, DirectCast(id, OccurrenceItemId).Index, 0)
            Dim colon As Integer = key.IndexOf(":"c)
            If colon > 0 Then
                index = CInt(key.Substring(colon + 1))
                key = key.Substring(0, colon)
            End If
            For Each f In Folders
                Dim found = f.Items.Find(Function(i) i.ItemId.Id = key)
                If found IsNot Nothing AndAlso (index = 0 OrElse TypeOf found Is Appointment) Then
                    folder = f
                    Return found
                End If
            Next
            Throw New ServiceRequestException("The specified object was not found in the store.")
        End Function

        Public Function ToFolder(ByVal data As FolderData) As Folder
            Return New Folder With {.FolderId = New FolderId(data.Id), .DisplayName = data.DisplayName, .FolderClass = data.FolderClass,
                                    .HasSubFolders = Folders.Exists(Function(f) f.ParentId = data.Id)}
        End Function
    End Class

End Namespace
