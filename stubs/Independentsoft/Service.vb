' Stand-in for Independentsoft.Exchange.Service, the EWS client (not available here), and the
' Exchange server it talks to: each call acts on the store of Store.vb, the same for every server
' URL. A folder or call without a mailbox means the service's own mailbox: the impersonated one if
' set, else the account of the credential (user@domain, or the user name when it holds "@"; for
' Windows credentials the account the process runs as).
Imports System.Net

Namespace Independentsoft.Exchange

    Public Enum RequestServerVersion
        Exchange2007_SP1
        Exchange2010
        Exchange2010_SP1
        Exchange2010_SP2
        Exchange2013
    End Enum

    Public Enum ResponseCode
        NoError
    End Enum

    Public Enum DeleteType
        HardDelete
        MoveToDeletedItems
    End Enum

    Public Enum SendMeetingInvitations
        None
    End Enum

    Public Enum ResolveNamesSearchScope
        DirectoryOnly
    End Enum

    Public Class ServiceRequestException
        Inherits Exception

        Public ReadOnly Property XmlMessage As String

        Friend Sub New(ByVal message As String)
            MyBase.New(message)
            XmlMessage = "<m:MessageText>" & System.Security.SecurityElement.Escape(message) & "</m:MessageText>"
        End Sub
    End Class

    Public Class Identity
        Friend ReadOnly EmailAddress As String

        Public Sub New(ByVal emailAddress As String)
            Me.EmailAddress = emailAddress
        End Sub
    End Class

    Public Class Response
        Public Property ResponseCode As ResponseCode
        Public Property Message As String
    End Class

    Public Class RuleOperationResponse
        Inherits Response
    End Class

    Public Class OutOfOfficeResponse
        Inherits Response

        Public Property OutOfOffice As OutOfOffice
    End Class

    Public Class FindItemResponse
        Public Property Items As IList(Of Item)
        Public Property IndexedPagingOffset As Integer
        Public Property TotalItemsInView As Integer
    End Class

    Public Class ServerVersionInfo
        Public Property MajorVersion As Integer
        Public Property MinorVersion As Integer
    End Class

    Public Class FindFolderResponse
        Public Property Folders As IList(Of Folder) = New List(Of Folder)
        Public Property ServerVersionInfo As ServerVersionInfo
    End Class

    Public Class GetRulesResponse
        Public Property Rules As IList(Of Rule)

        ''' <summary>No Outlook client writes rule blobs into the stand-in's mailboxes.</summary>
        Public ReadOnly Property OutlookRuleBlobExists As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    Public Class Resolution
        Public Property Mailbox As Mailbox
        Public Property Contact As Contact
    End Class

    Public Class ResolveNamesResponse
        Public Property Resolutions As IList(Of Resolution)
    End Class

    Public Class GetServerTimeZonesResponse
        Public Property TimeZoneDefinitions As IList(Of TimeZoneDefinition)
    End Class

    Public Enum OutOfOfficeState
        Disabled
        Enabled
        Scheduled
    End Enum

    Public Enum ExternalAudience
        None
        Known
        All
    End Enum

    <Serializable>
    Public Class TimeDuration
        Public Property StartTime As Date
        Public Property EndTime As Date

        Public Sub New(ByVal startTime As Date, ByVal endTime As Date)
            Me.StartTime = startTime
            Me.EndTime = endTime
        End Sub
    End Class

    <Serializable>
    Public Class ReplyBody
        Public Property Message As String
    End Class

    <Serializable>
    Public Class OutOfOffice
        Public Property State As OutOfOfficeState
        Public Property ExternalAudience As ExternalAudience
        Public Property Duration As TimeDuration
        Public Property InternalReply As New ReplyBody
        Public Property ExternalReply As New ReplyBody
    End Class

    <Serializable>
    Public Class RuleActions
        Public Property ForwardToRecipients As New List(Of Mailbox)
    End Class

    <Serializable>
    Public Class Rule
        Public Property Id As String
        Public Property DisplayName As String
        Public Property IsEnabled As Boolean
        Public Property Actions As RuleActions
    End Class

    Public Class Service
        Private ReadOnly _account As String

        Public Property KeepAlive As Boolean
        Public Property RequestServerVersion As RequestServerVersion
        Public Property ExchangeImpersonation As Identity

        Public Sub New(ByVal url As String, ByVal credential As ICredentials)
            Dim named = TryCast(credential, NetworkCredential)
            If named Is Nothing OrElse String.IsNullOrEmpty(named.UserName) Then
                _account = Environment.UserName & "@" & Environment.UserDomainName
            ElseIf named.UserName.Contains("@") OrElse String.IsNullOrEmpty(named.Domain) Then
                _account = named.UserName
            Else
                _account = named.UserName & "@" & named.Domain
            End If
        End Sub

        Private ReadOnly Property OwnMailbox As String
            Get
                Return If(ExchangeImpersonation Is Nothing, _account, ExchangeImpersonation.EmailAddress)
            End Get
        End Property

#Region "Folders"

        Public Function FindFolder(ByVal parentFolder As StandardFolder) As FindFolderResponse
            Return FindFolders(New StandardFolderId(parentFolder), Nothing)
        End Function

        Public Function FindFolder(ByVal parentFolder As StandardFolder, ByVal restriction As Restriction) As FindFolderResponse
            Return FindFolders(New StandardFolderId(parentFolder), restriction)
        End Function

        Public Function FindFolder(ByVal parentFolderId As BaseFolderId, ByVal properties As IList(Of PropertyPath)) As FindFolderResponse
            ' The properties list is ignored here, so each folder comes back whole. An EWS
            ' FindFolder response carries only the folder properties that were asked for.
            Return FindFolders(parentFolderId, Nothing)
        End Function

        ''' <summary>The sub-folders of a folder that match the restriction.</summary>
        Private Function FindFolders(ByVal parentFolderId As BaseFolderId, ByVal restriction As Restriction) As FindFolderResponse
            Return StoreData.Use(Function(store)
                                     Dim parent = parentFolderId.Locate(store, OwnMailbox)
                                     ' The version is fixed at 15.0 here, whatever the URL or
                                     ' RequestServerVersion. A real Exchange server reports the
                                     ' version of its own build in this field.
                                     Dim response As New FindFolderResponse With {.ServerVersionInfo = New ServerVersionInfo With {.MajorVersion = 15, .MinorVersion = 0}}
                                     For Each child In store.Folders.Where(Function(f) f.ParentId = parent.Id)
                                         Dim folder = store.ToFolder(child)
                                         If restriction Is Nothing OrElse restriction.Matches(folder) Then response.Folders.Add(folder)
                                     Next
                                     Return response
                                 End Function)
        End Function

        ''' <summary>Makes a sub-folder (of the same folder class); under PublicFoldersRoot a public folder.
        ''' The program only reads folders: this is how a test or an administrator sets them up.</summary>
        Public Function CreateFolder(ByVal displayName As String, ByVal parentFolderId As BaseFolderId) As FolderId
            Return StoreData.Use(Function(store)
                                     Dim parent = parentFolderId.Locate(store, OwnMailbox)
                                     Dim created As New FolderData With {.ParentId = parent.Id, .Mailbox = parent.Mailbox, .DisplayName = displayName, .FolderClass = parent.FolderClass}
                                     store.Folders.Add(created)
                                     Return New FolderId(created.Id)
                                 End Function)
        End Function

#End Region

#Region "Items"

        Public Function FindItem(ByVal folderId As BaseFolderId) As FindItemResponse
            Return FindItem(folderId, Nothing, Nothing, Nothing)
        End Function

        Public Function FindItem(ByVal folderId As BaseFolderId, ByVal restriction As Restriction) As FindItemResponse
            Return FindItem(folderId, Nothing, restriction, Nothing)
        End Function

        Public Function FindItem(ByVal folder As StandardFolder, ByVal properties As IList(Of PropertyPath), ByVal restriction As Restriction) As FindItemResponse
            Return FindItem(New StandardFolderId(folder), properties, restriction, Nothing)
        End Function

        Public Function FindItem(ByVal folderId As BaseFolderId, ByVal properties As IList(Of PropertyPath), ByVal restriction As Restriction) As FindItemResponse
            Return FindItem(folderId, properties, restriction, Nothing)
        End Function

        ''' <summary>The items of the folder that match the restriction (whole items, whatever properties
        ''' are named), one page of them when a view is given.</summary>
        Public Function FindItem(ByVal folderId As BaseFolderId, ByVal properties As IList(Of PropertyPath), ByVal restriction As Restriction, ByVal view As IndexedPageView) As FindItemResponse
            Return StoreData.Use(Function(store)
                                     Dim hits = folderId.Locate(store, OwnMailbox).Items.FindAll(Function(i) restriction Is Nothing OrElse restriction.Matches(i))
                                     Dim first = If(view Is Nothing, 0, Math.Min(view.Offset, hits.Count))
                                     Dim count = If(view Is Nothing, hits.Count, Math.Min(view.MaxEntriesReturned, hits.Count - first))
                                     Return New FindItemResponse With {.Items = hits.GetRange(first, count), .IndexedPagingOffset = first + count, .TotalItemsInView = hits.Count}
                                 End Function)
        End Function

        Public Function CreateItem(ByVal item As Item, ByVal folderId As BaseFolderId) As ItemId
            Return StoreData.Use(Function(store)
                                     Dim stored = StoreData.Copy(item)
                                     stored.ItemId = New ItemId(StoreData.NewKey(), StoreData.NewKey())
                                     Dim received = TryCast(stored, Message)
                                     If received IsNot Nothing AndAlso received.ReceivedTime = Nothing Then received.ReceivedTime = Now
                                     folderId.Locate(store, OwnMailbox).Items.Add(stored)
                                     Return stored.ItemId
                                 End Function)
        End Function

        Public Function UpdateItem(ByVal itemId As ItemId, ByVal properties As IList(Of [Property])) As ItemId
            Return StoreData.Use(Function(store)
                                     Dim folder As FolderData = Nothing
                                     Dim index As Integer
                                     Dim found = store.Lookup(itemId, folder, index)
                                     If index > 0 Then Throw New ServiceRequestException("A single occurrence cannot be updated.")
                                     For Each change In properties
                                         change.Path.SetValue(found, change.Value)
                                     Next
                                     found.ItemId.ChangeKey = StoreData.NewKey()
                                     Return found.ItemId
                                 End Function)
        End Function

        Public Function DeleteItem(ByVal itemId As ItemId) As Response
            Return DeleteItem(itemId, DeleteType.HardDelete)
        End Function

        Public Function DeleteItem(ByVal itemId As ItemId, ByVal sendMeetingCancellations As SendMeetingInvitations) As Response
            Return DeleteItem(itemId, DeleteType.HardDelete)
        End Function

        ''' <summary>Removes the item (an occurrence: from its series); MoveToDeletedItems puts a mailbox
        ''' item into the mailbox's Deleted Items.</summary>
        Public Function DeleteItem(ByVal itemId As ItemId, ByVal deleteType As DeleteType) As Response
            Return StoreData.Use(Function(store)
                                     Dim folder As FolderData = Nothing
                                     Dim index As Integer
                                     Dim found = store.Lookup(itemId, folder, index)
                                     If index > 0 Then
                                         DirectCast(found, Appointment).Occurrence(index)
                                         DirectCast(found, Appointment).DeletedOccurrences.Add(index)
                                     Else
                                         folder.Items.Remove(found)
                                         If deleteType = DeleteType.MoveToDeletedItems AndAlso folder.Mailbox IsNot Nothing AndAlso Not folder.Standard.Equals(StandardFolder.DeletedItems) Then
                                             store.StandardFolderOf(folder.Mailbox, StandardFolder.DeletedItems).Items.Add(found)
                                         End If
                                     End If
                                     Return New Response
                                 End Function)
        End Function

        Public Function GetContact(ByVal itemId As ItemId) As Contact
            Return GetItem(Of Contact)(itemId)
        End Function

        Public Function GetMessage(ByVal itemId As ItemId) As Message
            Return GetItem(Of Message)(itemId)
        End Function

        Public Function GetAppointment(ByVal itemId As ItemId) As Appointment
            Return GetItem(Of Appointment)(itemId)
        End Function

        Public Function GetAppointment(ByVal itemId As String) As Appointment
            Return GetItem(Of Appointment)(New ItemId(itemId, Nothing))
        End Function

        Private Function GetItem(Of T As Item)(ByVal itemId As ItemId) As T
            Return StoreData.Use(Function(store)
                                     Dim folder As FolderData = Nothing
                                     Dim index As Integer
                                     Dim found = store.Lookup(itemId, folder, index)
                                     If index > 0 Then found = DirectCast(found, Appointment).Occurrence(index)
                                     If Not TypeOf found Is T Then Throw New ServiceRequestException("The item is not a " & GetType(T).Name & ".")
                                     Return DirectCast(found, T)
                                 End Function)
        End Function

#End Region

#Region "Mailbox settings, directory, time zones"

        ''' <summary>The mailboxes whose address or name (or a word of it) starts with the entry, by name.
        ''' A mailbox's name comes from a contact the store holds for its address, else its alias.</summary>
        Public Function ResolveNames(ByVal unresolvedEntry As String, ByVal scope As ResolveNamesSearchScope) As ResolveNamesResponse
            Return StoreData.Use(Function(store)
                                     Dim contacts = store.Folders.SelectMany(Function(f) f.Items).OfType(Of Contact)().ToList()
                                     Dim found As New List(Of Resolution)
                                     For Each box In store.Mailboxes
                                         Dim contact = contacts.Find(Function(c) String.Equals(c.Email1Address, box.Address, StringComparison.OrdinalIgnoreCase))
                                         Dim name = If(String.IsNullOrEmpty(contact?.Email1DisplayName), box.Address.Split("@"c)(0), contact.Email1DisplayName)
                                         If {box.Address, name}.Concat(name.Split(" "c)).Any(Function(w) w.StartsWith(unresolvedEntry, StringComparison.OrdinalIgnoreCase)) Then
                                             found.Add(New Resolution With {.Mailbox = New Mailbox(box.Address) With {.Name = name}, .Contact = contact})
                                         End If
                                     Next
                                     Return New ResolveNamesResponse With {.Resolutions = found.OrderBy(Function(r) r.Mailbox.Name).ToList()}
                                 End Function)
        End Function

        Public Function GetOutOfOffice(ByVal mailbox As String) As OutOfOfficeResponse
            Return StoreData.Use(Function(store)
                                     Dim settings = If(store.Mailbox(mailbox).OutOfOffice, New OutOfOffice)
                                     If settings.InternalReply Is Nothing Then settings.InternalReply = New ReplyBody
                                     If settings.ExternalReply Is Nothing Then settings.ExternalReply = New ReplyBody
                                     Return New OutOfOfficeResponse With {.OutOfOffice = settings}
                                 End Function)
        End Function

        Public Function SetOutOfOffice(ByVal outOfOffice As OutOfOffice, ByVal mailbox As String) As Response
            Return StoreData.Use(Function(store)
                                     store.Mailbox(mailbox).OutOfOffice = outOfOffice
                                     Return New Response
                                 End Function)
        End Function

        ''' <summary>The inbox rules of the service's own mailbox.</summary>
        Public Function GetRules() As GetRulesResponse
            Return StoreData.Use(Function(store) New GetRulesResponse With {.Rules = store.Mailbox(OwnMailbox).Rules})
        End Function

        ''' <summary>Adds the rule with a new id (there are no Outlook rule blobs to remove).</summary>
        Public Function CreateRule(ByVal rule As Rule, ByVal removeOutlookRuleBlob As Boolean) As RuleOperationResponse
            Return StoreData.Use(Function(store)
                                     Dim stored = StoreData.Copy(rule)
                                     stored.Id = StoreData.NewKey()
                                     store.Mailbox(OwnMailbox).Rules.Add(stored)
                                     Return New RuleOperationResponse
                                 End Function)
        End Function

        Public Function UpdateRule(ByVal rule As Rule, ByVal removeOutlookRuleBlob As Boolean) As RuleOperationResponse
            Return StoreData.Use(Function(store)
                                     Dim rules = store.Mailbox(OwnMailbox).Rules
                                     rules(IndexOfRule(rules, rule.Id)) = rule
                                     Return New RuleOperationResponse
                                 End Function)
        End Function

        Public Function DeleteRule(ByVal ruleId As String) As RuleOperationResponse
            Return StoreData.Use(Function(store)
                                     Dim rules = store.Mailbox(OwnMailbox).Rules
                                     rules.RemoveAt(IndexOfRule(rules, ruleId))
                                     Return New RuleOperationResponse
                                 End Function)
        End Function

        Private Shared Function IndexOfRule(ByVal rules As List(Of Rule), ByVal ruleId As String) As Integer
            Dim index = rules.FindIndex(Function(r) r.Id = ruleId)
            If index < 0 Then Throw New ServiceRequestException("The rule was not found.")
            Return index
        End Function

        ''' <summary>The time zones of this machine, named like "(UTC+01:00) Europe/Berlin" where the
        ''' system gives no longer display name than the abbreviation (Mono on Linux).</summary>
        Public Function GetServerTimeZones() As GetServerTimeZonesResponse
            Return New GetServerTimeZonesResponse With {.TimeZoneDefinitions = TimeZoneInfo.GetSystemTimeZones().Select(
                Function(z) New TimeZoneDefinition With {.Id = z.Id, .Name = If(z.DisplayName <> z.StandardName, z.DisplayName,
                    String.Format("(UTC{0}{1:hh\:mm}) {2}", If(z.BaseUtcOffset < TimeSpan.Zero, "-", "+"), z.BaseUtcOffset.Duration(), z.Id))}).ToList()}
        End Function

#End Region

    End Class

End Namespace
