' Exercises one user's mailbox through the web service class and UserResource: out-of-office
' settings, address book lookups, forwarding rules, message, appointment and task reading, and
' schedule entries. The constructor resets the module-wide settings and globals, because they
' outlive each test in the process, and it points the mail server at a new store folder. A second
' Service session seeds items directly, so each check reads back only what the code under test
' returns. Calls that raise message boxes run through the UiThread helper, which records their
' texts in messages.
Imports System.Diagnostics
Imports System.Net
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Independentsoft.Exchange
Imports Update4to5

' One user's mailbox through clsWebService and UserResource on the Exchange stand-in
' (a fresh store for each test) and the directory stand-in: out-of-office, GAL, rules, mailbox
' reading, schedule entries.
Public Class MailboxTests
    Implements IClassFixture(Of DirectoryServer), IDisposable

    ''' <summary>
    ''' The two mailbox addresses used throughout; the second one also exists in the directory
    ''' fixture.
    ''' </summary>
    Private Const Anna As String = "anna.berg@example.test"
    Private Const Bernd As String = "bernd.vogel@example.test"
    ''' <summary>
    ''' A new folder per test instance, handed over through the EXCHANGE_STUB_DIR variable in the
    ''' constructor.
    ''' </summary>
    Private ReadOnly store As String = Path.Combine(Path.GetTempPath(), "mbx-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Trace output is captured here, so tests can count the "SetOofSettings" lines written by the
    ''' code under test.
    ''' </summary>
    Private ReadOnly log As New IO.StringWriter()
    Private ReadOnly listener As New TextWriterTraceListener(log)
    Private ReadOnly ui As New UiThread
    ''' <summary>
    ''' Holds the list that ui.Messages returned, so box texts recorded by ui.Run appear here.
    ''' </summary>
    Private ReadOnly messages As List(Of String) = ui.Messages

    ''' <summary>
    ''' IClassFixture gives one DirectoryServer to every test in this class, while this constructor
    ''' runs again for each test.
    ''' </summary>
    Public Sub New(ByVal server As DirectoryServer)
        Environment.SetEnvironmentVariable("EXCHANGE_STUB_DIR", store)
        INI_StartUpLanguage = "en-US"
        INI_ADController = "127.0.0.1"
        UseOtherLdap = String.Empty
        LastSucessFullADController = String.Empty
        WorkModeEWSOnly = False
        WorkModeEWSAuthenticatedUser = String.Empty
        OtherServer = String.Empty
        SetADForwarding = False
        DebugMode = False
        myFontFace = String.Empty
        myFontSize = String.Empty
        ' Clears any session left by an earlier test, because the code under test keeps it in this
        ' global.
        cWS = Nothing
        With cSettings
            .Domain = "example.test"
            .User = "Administrator"
            .Password = "Admin#2024"
            .ExchangeServer = "127.0.0.1"
            .MultiServer = False
            .UseSSL2010 = False
            .EWSMail = "administrator@example.test"
            .EWSServerUrl = "127.0.0.1"
            .UseHTMFormat = False
            .chkResetOofRules = False
            .PublicFolder = "Abwesenheiten"
            .PublicFolderIsRessourceMailbox = False
        End With
        ' Removed again in Dispose; otherwise every test's listener would stay in the process-wide
        ' Trace.Listeners collection.
        Trace.Listeners.Add(listener)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Trace.Listeners.Remove(listener)
        cWS = Nothing
        ' The store folder is deleted only when it exists.
        If Directory.Exists(store) Then Directory.Delete(store, True)
    End Sub

    <Fact>
    Public Sub Oof_ThroughWebService_NamedAndWindowsCredentials_EmptyMailboxRefused()
        Dim ws As New clsWebService("Administrator", "Admin#2024", "example.test", False)
        ' Assert.Throws(Of Exception) requires exactly the Exception type, not a subclass, and the
        ' message must contain the empty-address text.
        Assert.Contains("Empty E-Mail Adress!", Assert.Throws(Of Exception)(Function() ws.InitSession2010("")).Message)

        Assert.True(ws.InitSession2010(Anna))
        ' The session requests the 2013 schema version.
        Assert.Equal(RequestServerVersion.Exchange2013, ws.ewsService.RequestServerVersion)
        Assert.Equal(OutOfOfficeState.Disabled, ws.WebServiceGet(Anna).State)
        Dim oof As New OutOfOffice With {.State = OutOfOfficeState.Scheduled, .ExternalAudience = ExternalAudience.Known,
                                         .Duration = New TimeDuration(#3/2/2026 8:00:00 AM#, #3/6/2026 6:00:00 PM#)}
        oof.InternalReply.Message = "<div>Intern</div>"
        oof.ExternalReply.Message = "<div>Extern</div>"
        Assert.True(ws.WebServiceSet(New User("aberg") With {.Mail = Anna}, oof))

        ' Windows credentials: the session of the process's account reads what the other stored.
        Dim wia As New clsWebService("", "", "", True)
        Assert.True(wia.InitSession2010(Anna))
        Dim read As OutOfOffice = wia.WebServiceGet(Anna)
        Assert.Equal(OutOfOfficeState.Scheduled, read.State)
        Assert.Equal(ExternalAudience.Known, read.ExternalAudience)
        Assert.Equal(#3/6/2026 6:00:00 PM#, read.Duration.EndTime)
        Assert.Equal("<div>Intern</div>", read.InternalReply.Message)
        Assert.Equal("<div>Extern</div>", read.ExternalReply.Message)
        ' Initialising again moves the session to the other mailbox.
        Assert.True(wia.InitSession2010(Bernd))
        Assert.Equal(Bernd, wia.ewsMailbox.EmailAddress)
    End Sub

    <Fact>
    Public Sub Oof_ThroughUserResource_SetGetReset_FromUserAndFromDirectory()
        ' With a font face and size set, a plain reply is wrapped into HTML: "Bin weg" + newline +
        ' "Gruss" becomes a div and font tag with "Bin weg<br>Gruss", and both internal and
        ' external replies get it.
        myFontFace = "Arial"
        myFontSize = "2"
        cSettings.chkResetOofRules = True
        Dim res As New UserResource(New User("aberg") With {.Mail = Anna})
        Dim oof As New OutOfOffice With {.State = OutOfOfficeState.Enabled, .ExternalAudience = ExternalAudience.All}
        Dim text As String = "Bin weg" & Environment.NewLine & "Gruss"
        oof.ExternalReply.Message = text
        res.SetOofSettings(oof)
        Dim html As String = "<div><font face=""Arial"" size= 2>Bin weg<br>Gruss</font></div>"
        Assert.Equal(html, cWS.WebServiceGet(Anna).ExternalReply.Message)
        Assert.Equal(html, cWS.WebServiceGet(Anna).InternalReply.Message)
        Assert.Equal(Anna, res.GetReadUserMailbox())

        ' With True, the stored HTML comes back as the original plain text with its newline, and
        ' the external audience is kept.
        Dim got As OutOfOffice = res.GetOofSettings(True)
        Assert.Equal(ExternalAudience.All, got.ExternalAudience)
        Assert.Equal(text, got.InternalReply.Message)

        ' An enabled reply is written twice (disabled, then enabled) and stays as it was.
        log.GetStringBuilder().Clear()
        res.ResetOOF()
        ' Each write leaves one trace line naming the mailbox, so two matches prove the
        ' disabled-then-enabled pair.
        Assert.Equal(2, Regex.Matches(log.ToString(), "SetOofSettings: " & Anna).Count)
        Assert.Equal(OutOfOfficeState.Enabled, cWS.WebServiceGet(Anna).State)
        Assert.Equal(html, cWS.WebServiceGet(Anna).ExternalReply.Message)

        ' A user read from the directory by sAMAccountName; a disabled reply is not reset.
        Settings.CheckSettings()
        ' Built from an account name, which is looked up in the directory fixture; the mailbox
        ' address comes from there.
        Dim bernhard As New UserResource("bvogel")
        log.GetStringBuilder().Clear()
        bernhard.ResetOOF()
        ' No trace line means nothing was written for a disabled reply.
        Assert.DoesNotContain("SetOofSettings", log.ToString())
        Assert.Equal(Bernd, bernhard.GetReadUserMailbox())
        Assert.Equal(String.Empty, bernhard.GetOofSettings(False).ExternalReply.Message)
    End Sub

    <Fact>
    Public Sub Gal_NamesAndUserByMail_CheckSettingsBranches()
        Dim ws As New clsWebService("Administrator", "Admin#2024", "example.test", False)
        cWS = ws
        ' The stand-in knows a mailbox once it is used; Anna's stored contact gives her name.
        ws.InitSession2010(Anna)
        ws.WebServiceGet(Bernd)
        ' An empty MemberOf array is passed, not Nothing.
        Assert.True(ws.Service_Contact_Create(New User("aberg") With {.Mail = Anna, .DisplayName = "Berg, Anna", .givenName = "Anna", .MemberOf = {}}))

        ' Each hit is {display name, address}. A stored contact supplies its display name, while a
        ' mailbox without one shows the part of the address before "@".
        Dim found As List(Of String()) = ws.GetGALUsers(0, "b")
        Assert.Equal({"Berg, Anna", "bernd.vogel"}, found.Select(Function(f) f(0)))
        Assert.Equal({Anna, Bernd}, found.Select(Function(f) f(1)))
        ' With 1 as the first argument only one of the two entries matches "b".
        Assert.Single(ws.GetGALUsers(1, "b"))
        ' No match gives an empty list, not Nothing.
        Assert.Empty(ws.GetGALUsers(0, "x"))

        ' Given a mail address here; without a contact, the display name is the address's local
        ' part.
        Dim b As User = ws.GetGALUserBysAMAccountName(Bernd)
        Assert.Equal("bernd.vogel", b.OurDisplayName)
        Assert.Equal(Bernd, b.Mail)
        ' A stored contact replaces the address book entry.
        Dim a As User = ws.GetGALUserBysAMAccountName(Anna)
        Assert.Equal("Anna", a.givenName)
        ' A user built from a stored contact carries its item id.
        Assert.False(String.IsNullOrEmpty(a.ExchangeID))

        ' Both calls show a message box, so they run on the UI thread; the texts arrive in call
        ' order.
        ui.Run(Sub() Assert.False(CheckSettings("Administrator", "Admin#2024", "example.test", "", False)))
        ui.Run(Sub() Assert.False(CheckSettings("Administrator", "Admin#2024", "example.test", Bernd, False)))
        Assert.Equal({"E-Mail Adresse muss angegeben werden.", "Nicht für diesen Kontext"}, messages)

        ' In this mode the check succeeds without a box, records the authenticated address and
        ' leaves the global session unset.
        WorkModeEWSOnly = True
        cWS = Nothing
        Assert.True(CheckSettings("Administrator", "Admin#2024", "example.test", Bernd, False))
        Assert.Equal(Bernd, WorkModeEWSAuthenticatedUser)
        Assert.Null(cWS)
    End Sub

    <Fact>
    Public Sub Mailbox_MessagesAppointmentsTasks_ForwardingRule_TimeZone_HtmlTags()
        Dim ws As New clsWebService("Administrator", "Admin#2024", "example.test", False)
        ws.InitSession2010(Anna)
        ' A separate session seeds items directly, independent of the class under test.
        Dim setup As New Service("http://127.0.0.1/ews/Exchange.asmx", New NetworkCredential("Administrator", "Admin#2024", "example.test"))
        Dim inbox As New StandardFolderId(StandardFolder.Inbox, New Mailbox(Anna))
        Dim sender As New Mailbox(Bernd) With {.Name = "Bernd"}
        setup.CreateItem(New Message With {.Subject = "alt", .From = sender, .IsRead = True, .ReceivedTime = #1/5/2026#}, inbox)
        setup.CreateItem(New Message With {.Subject = "neu", .From = sender, .HasAttachments = True, .IsRead = True, .ReceivedTime = #2/5/2026#,
                                           .ToRecipients = New List(Of Mailbox) From {New Mailbox(Anna) With {.Name = "Anna"}, New Mailbox(Bernd) With {.Name = "Bernd"}}}, inbox)
        setup.CreateItem(New Message With {.Subject = "offen", .From = sender, .ReceivedTime = #2/6/2026#}, inbox)

        ' All three inbox items come back without filters. With the second flag True only the item
        ' never marked read remains.
        Assert.Equal(3, ws.GetMessagesFromMailbox(Anna, False, False, False, False, Nothing).Count)
        Assert.Equal({"offen"}, ws.GetMessagesFromMailbox(Anna, False, True, False, False, Nothing).Select(Function(m) m.Subject))
        ' With the first, third and fourth flags and a cutoff date, only the item received after
        ' the cutoff that has attachments and two recipients is left.
        Dim hit As clsMessage = Assert.Single(ws.GetMessagesFromMailbox(Anna, True, False, True, True, #2/1/2026#))
        Assert.Equal("neu", hit.Subject)
        Assert.Equal("Bernd", hit.FromName)
        ' ToMail joins the recipients' display names with ";", not their addresses.
        Assert.Equal("Anna;Bernd", hit.ToMail)
        Assert.True(hit.IsRead AndAlso hit.HasAttachments)

        Dim calendar As New StandardFolderId(StandardFolder.Calendar, New Mailbox(Anna))
        setup.CreateItem(New Appointment With {.Subject = "Messe", .StartTime = Today.AddDays(-2), .EndTime = Today.AddDays(3)}, calendar)
        setup.CreateItem(New Appointment With {.Subject = "Sommer", .StartTime = Today.AddDays(20), .EndTime = Today.AddDays(30)}, calendar)
        ' With "7", the entry running from two days ago to three days ahead is returned, and the
        ' one starting twenty days ahead is not.
        Assert.Equal({"Messe"}, ws.GetAppointmentsFromMailbox(Anna, "7").Select(Function(m) m.Subject))
        setup.CreateItem(New Task With {.Subject = "Bericht", .DueDate = #3/1/2026#, .Owner = "Anna"}, New StandardFolderId(StandardFolder.Tasks, New Mailbox(Anna)))
        Dim task As clsTasks = Assert.Single(ws.GetTasksFromMailbox(Anna))
        Assert.Equal({"Bericht", "Anna"}, {task.Subject, task.Owner})
        Assert.Equal(#3/1/2026#, task.DueDate)

        ' WebServiceSet replaces the forwarding rule of the mailbox; an info-only user keeps none.
        Dim user As New User("aberg") With {.Mail = Anna, .AltRecipientmail = Bernd}
        Assert.Null(ws.RuleForwardingUser())
        ' Each WebServiceSet rewrites the forwarding rule: after two calls with different targets
        ' only one rule exists, pointing at the latest target.
        ws.WebServiceSet(user, New OutOfOffice)
        user.AltRecipientmail = "carla.engel@example.test"
        ws.WebServiceSet(user, New OutOfOffice)
        Assert.Equal("carla.engel@example.test", ws.RuleForwardingUser())
        Assert.Single(ws.ewsService.GetRules().Rules)
        ' With fwdInfoOnly set, the rule is removed, so no forwarding target remains.
        user.fwdInfoOnly = True
        ws.WebServiceSet(user, New OutOfOffice)
        Assert.Null(ws.RuleForwardingUser())

        ' GetTimeZone is private and shared, so it is reached by reflection; an unknown city name
        ' gives Nothing.
        Dim getTimeZone As MethodInfo = GetType(clsWebService).GetMethod("GetTimeZone", BindingFlags.NonPublic Or BindingFlags.Static)
        Assert.Equal("Europe/Berlin", CType(getTimeZone.Invoke(Nothing, {ws.ewsService, "Berlin"}), TimeZoneDefinition).Id)
        Assert.Null(getTimeZone.Invoke(Nothing, {ws.ewsService, "Atlantis"}))

        ' Tags are stripped while HTML entities stay encoded.
        Assert.Equal("Hallo Welt &amp; Co", ws.RemoveHTMLTags("<p>Hallo <b>Welt</b> &amp; Co</p>"))
    End Sub

    <Fact>
    Public Sub Schedule_PublicFolderAndResourceMailbox_CreateAndKill_MissingFolderReported()
        ' The shared session is set before the resource writes schedule entries.
        cWS = New clsWebService("Administrator", "Admin#2024", "example.test", False)
        cWS.InitSession2010(Anna)
        Dim res As New UserResource(New User("aberg") With {.Mail = Anna})
        ' The folder does not exist yet, so the call only reports it in a message box, which needs
        ' the UI thread.
        ui.Run(Sub() res.DateToPublicFolder2010("41", #3/2/2026#, #3/4/2026#, "Urlaub", True))
        Assert.Equal({"Public Folder 2010 not found"}, messages)

        Dim setup As New Service("http://127.0.0.1/ews/Exchange.asmx", New NetworkCredential("Administrator", "Admin#2024", "example.test"))
        ' The folder name matches the PublicFolder set in the constructor.
        Dim folder As FolderId = setup.CreateFolder("Abwesenheiten", New StandardFolderId(StandardFolder.PublicFoldersRoot))
        res.DateToPublicFolder2010("42", #3/2/2026#, #3/4/2026#, "Urlaub", True)
        Dim entry As Appointment = DirectCast(Assert.Single(setup.FindItem(folder).Items), Appointment)
        Assert.Equal("Urlaub", entry.Subject)
        ' An all-day entry ends at midnight after the given last day, one day past the passed end.
        Assert.Equal({#3/2/2026#, #3/5/2026#}, {entry.StartTime, entry.EndTime})
        Assert.True(entry.IsAllDayEvent)
        Assert.Equal(BusyStatus.OutOfOffice, entry.BusyStatus)
        Assert.Contains("Berlin", entry.StartTimeZone.Name)
        ' The passed id string is the entry's only extended property. Deleting id 41, which was
        ' never written, leaves the entry, and id 42 removes it.
        Assert.Equal("42", entry.ExtendedProperties.Single().Value)
        res.DateKillInPublicFolder2010(New UserPropertiesInfo With {.Id = 41})
        Assert.Single(setup.FindItem(folder).Items)
        res.DateKillInPublicFolder2010(New UserPropertiesInfo With {.Id = 42})
        Assert.Empty(setup.FindItem(folder).Items)

        ' The folder names a resource mailbox: its calendar; removed entries go to its Deleted Items.
        cSettings.PublicFolderIsRessourceMailbox = True
        cSettings.PublicFolder = "raum@example.test"
        Dim room As New Mailbox(cSettings.PublicFolder)
        res.DateToPublicFolder2010("43", #3/2/2026 9:00:00 AM#, #3/2/2026 11:00:00 AM#, "Termin", False)
        Dim meeting As Appointment = DirectCast(Assert.Single(setup.FindItem(New StandardFolderId(StandardFolder.Calendar, room)).Items), Appointment)
        ' An entry that is not all-day keeps the given start and end times.
        Assert.Equal({#3/2/2026 9:00:00 AM#, #3/2/2026 11:00:00 AM#}, {meeting.StartTime, meeting.EndTime})
        Assert.False(meeting.IsAllDayEvent)
        res.DateKillInPublicFolder2010(New UserPropertiesInfo With {.Id = 43})
        Assert.Empty(setup.FindItem(New StandardFolderId(StandardFolder.Calendar, room)).Items)
        ' Deleting moves the entry into the resource mailbox's Deleted Items instead of removing
        ' it outright.
        Assert.Single(setup.FindItem(New StandardFolderId(StandardFolder.DeletedItems, room)).Items)

        ' No resource mailbox given: the calendar of the session's mailbox.
        res.DateToLocalFolder2010("", "44", #3/9/2026#, #3/9/2026#, "Kurs", "", True)
        Assert.Single(setup.FindItem(New StandardFolderId(StandardFolder.Calendar, New Mailbox(Anna))).Items)
        res.DateKillInLocalFolder2010("", New UserPropertiesInfo With {.Id = 44})
        Assert.Empty(setup.FindItem(New StandardFolderId(StandardFolder.Calendar, New Mailbox(Anna))).Items)
    End Sub

End Class
