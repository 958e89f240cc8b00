Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports Update4to5

' Directory login and ADController's lookups, lists and writes against the Active
' Directory stand-in (stubs/ActiveDirectory, directory.ldif), started by the fixture.
Public Class DirectoryTests
    Implements IClassFixture(Of DirectoryServer), IDisposable

    ''' <summary>
    ''' Suffix appended to a CN to form the distinguished name of a user entry in the Staff
    ''' organizational unit, for example "CN=Bernd Vogel" &amp; Staff.
    ''' </summary>
    Private Const Staff As String = ",OU=Staff,DC=example,DC=test"
    Private ReadOnly server As DirectoryServer
    ''' <summary>
    ''' Collects everything written to Trace while the listener is registered; the Connect test
    ''' searches it for ADController's init lines.
    ''' </summary>
    Private ReadOnly log As New IO.StringWriter()
    Private ReadOnly listener As New TextWriterTraceListener(log)
    Private ReadOnly ui As New UiThread
    ''' <summary>
    ''' The same list object the UI thread records message box texts into, so assertions see every
    ''' box shown during the current test.
    ''' </summary>
    Private ReadOnly messages As List(Of String) = ui.Messages

    ''' <summary>
    ''' xUnit builds a new instance for each test but shares the DirectoryServer fixture, so these
    ''' module-level globals are reset before every test. They must be set before CheckSettings
    ''' reads them; the Connect test relies on that call having set up myADcontroller's
    ''' configuration entry.
    ''' </summary>
    Public Sub New(ByVal server As DirectoryServer)
        Me.server = server
        ' English is chosen so message texts match asserted strings such as "Wrong username or
        ' password.".
        INI_StartUpLanguage = "en-US"
        WorkModeEWSOnly = False
        ' With no other LDAP host, lookups go to INI_ADController, the loopback address where the
        ' fixture listens on port 389.
        UseOtherLdap = String.Empty
        INI_ADController = "127.0.0.1"
        ' Cleared so no remembered host from an earlier test is in place; the Connect test clears
        ' it again before its second check.
        LastSucessFullADController = String.Empty
        With cSettings
            .Domain = "example.test"
            .User = "Administrator"
            .Password = "Admin#2024"
            .ExchangeServer = "EX1"
            .xtensionAttribut = "15"
        End With
        ' Registered before CheckSettings so the init trace lines of this construction reach the
        ' log.
        Trace.Listeners.Add(listener)
        Settings.CheckSettings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Trace.Listeners is process-wide, so the listener is removed here; otherwise later tests
        ' would keep writing into this instance's writer.
        Trace.Listeners.Remove(listener)
    End Sub

    <Fact>
    Public Sub Login_RightPasswordAndRowOpens_AnyCase_NoRowRefused_WrongPasswordWarned()
        ' A GUID in the folder name keeps each run apart; the Finally block deletes the folder and
        ' its contents.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "dir-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            Dim db As String = Path.Combine(folder, "ci-oof.mdb")
            ' Builds the database by piping the schema script into sqlite3; the script path is
            ' relative to the test assembly's folder.
            Sqlite(db, File.ReadAllText(Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "../../002_Update4to5/src/ci-oof.sql")))
            Dim conStr As String = "Data Source=" & db & ";Provider=Microsoft.Jet.OLEDB.4.0;"
            OofDb.ConnectDb(conStr)
            connProvider = New AccessDBConnectionProvider(conStr)
            ' Runs only after both ConnectDb and connProvider point at the new file.
            OofDb.MakeDataBaseUpdate()
            ' Only aberg gets a Users row, which is why bvogel logs in at the directory but is
            ' refused by CheckNormalUser. ShowFwdPnl 0 and ShowDateBtn 1 are what the flag asserts
            ' below expect.
            Sqlite(db, "INSERT INTO Users (UserName, Language, ShowFwdPnl, ShowDateBtn, ShowHideGrpMnu, ShowOnlyThisGrp) VALUES ('aberg', 'en', 0, 1, 0, 'Sales Team');")
            ' Login binds go to the loopback address, where the test server runs.
            OtherLoginDomain = "127.0.0.1"

            Assert.True(LogIn("aberg", "Anna#2024"))
            Assert.Equal("aberg", strLoggedInUser)
            Assert.True(CheckNormalUser("aberg"))
            Assert.Equal("en", strLoggedInUserLanguage)
            Assert.False(bnViewShowFwdPnl)
            Assert.True(bnViewShowDateBtn)
            Assert.Equal("Sales Team", StrShowOnlyThisGrp)

            ' The directory takes the name in any case; the Users row is found as Jet finds it.
            Assert.True(LogIn("ABERG", "Anna#2024"))
            ' Passes the name as stored by the upper-case login, not a literal, so the row lookup
            ' receives whatever case LogIn left behind.
            Assert.True(CheckNormalUser(strLoggedInUser))

            Assert.True(LogIn("bvogel", "Bernd#2024"))
            Assert.False(CheckNormalUser("bvogel"))

            ' messages accumulates across the whole test, so an exact one-item list also shows
            ' that none of the earlier logins raised a box.
            Assert.False(LogIn("aberg", "wrong"))
            Assert.Equal({"Wrong username or password."}, messages)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub Connect_ReadsConfigurationAndStoresOfTheServer_StoppedDirectoryStillReturns()
        ' The path is built from the host and the domain's DC components, with the configuration
        ' partition prefixed.
        Assert.Equal("LDAP://127.0.0.1/CN=Configuration,DC=example,DC=test", myADcontroller.configurationADEntry.Path)
        Assert.Contains("ADC Init - Homemdb-Count: 2", log.ToString())

        ' Stopped: Init ends in an error (no fallback host, example.test does not resolve), which
        ' EntryPoint's first CheckSettings ignores; the login dialog follows and Admin gets in.
        server.Stop()
        Try
            LastSucessFullADController = String.Empty
            ' Cleared so the DoesNotContain check below sees only the second init.
            log.GetStringBuilder().Clear()
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' Whatever CheckSettings throws is discarded; the test requires only that it returns
            ' within 10 seconds.
            Record.Exception(Sub() Settings.CheckSettings())
            Assert.InRange(sw.Elapsed.TotalSeconds, 0, 10)
            Assert.DoesNotContain("Homemdb-Count", log.ToString())
            ' The admin account gets in with cSettings.AdminPass even though no directory answers.
            Assert.True(LogIn("Admin", cSettings.AdminPass))
        Finally
            ' Restarted in Finally because the fixture is shared; Start returns once the port
            ' accepts connections again.
            server.Start()
        End Try
    End Sub

    <Fact>
    Public Sub Lookups_UserByNameMailDn_GroupsOfUser_HomeStore_ServerVersion()
        Dim anna As User = myADcontroller.GetUserBysAMAccountName("aberg")
        ' The display name is built as "Last, First [mail]".
        Assert.Equal("Berg, Anna [anna.berg@example.test]", anna.OurDisplayName)
        Assert.Equal("CN=Anna Berg" & Staff, anna.DistinguishedName)
        Assert.Equal("Vertrieb", anna.xData(1))
        Assert.Equal(2, anna.MemberOf.Length)
        ' The sAMAccountName lookup also accepts a mail address and resolves it to the same login.
        Assert.Equal("aberg", myADcontroller.GetUserBysAMAccountName("anna.berg@example.test").Login)
        Assert.Equal("aberg", myADcontroller.GetUserByMail("anna.berg@example.test").Login)
        ' An unknown account yields Nothing rather than an exception.
        Assert.Null(myADcontroller.GetUserBysAMAccountName("nobody"))

        Assert.Equal("bvogel", myADcontroller.GetUserByDistinguishedName("CN=Bernd Vogel" & Staff).Login)

        ' Group names come back lower-cased and in the order shown.
        Assert.Equal({"sales team", "management"}, myADcontroller.GetUserMemberOf("aberg"))
        Assert.Equal("EX1", myADcontroller.GetUserHomeMDBBysAMAccountName("aberg"))
        Assert.Equal("15.1", myADcontroller.GetExchangeServerVersionbyServername("EX1"))
        Assert.Equal("Support team", myADcontroller.GetGroupByName("Support").Description)
    End Sub

    <Fact>
    Public Sub Lists_Users_ChangedSince_ServerUsers_ExcludeMarkedAndSystemMailboxes()
        Dim mailboxes As String() = {"Administrator", "aberg", "bvogel", "dkern", "elang"}
        ' Assert.Equal compares sequences in order, so Administrator must come first in both
        ' lists.
        Assert.Equal(mailboxes, Logins(myADcontroller.GetAllUsers()))
        Assert.Equal(mailboxes, Logins(myADcontroller.GetAllExchangeServerUsers()))
        ' Only entries changed after the cutoff are returned, here two of the five.
        Assert.Equal({"aberg", "elang"}, Logins(myADcontroller.GetAllNewUsers(#2/1/2024#)))
        ' /defg: pairs of name and filter; the users of every pair's filter are listed.
        MyDefinedGroups = "Anna;(sAMAccountName=aberg);Eva;(sAMAccountName=elang)"
        Try
            Assert.Equal({"aberg", "elang"}, Logins(myADcontroller.GetAllExchangeServerUsers()))
        Finally
            ' Reset in Finally so the shared global cannot narrow the lists of other tests.
            MyDefinedGroups = String.Empty
        End Try
    End Sub

    <Fact>
    Public Sub Lists_Groups_Members_OUs_BothForms()
        Dim groups As ArrayList = myADcontroller.GetAllGroupsNew()
        ' The first entry is the all-users group, named by the language string, so its name
        ' follows INI_StartUpLanguage.
        Assert.Equal({ReturnLanguageString("xallUsersGroup"), "Sales Team", "Support"}, groups.Cast(Of Group)().Select(Function(g) g.Name))
        ' Index 2 is Support; its Users list holds only bvogel, while GetGroupMembers below
        ' returns two names for the same group.
        Assert.Equal({"bvogel"}, Logins(CType(groups(2), Group).Users))
        ' This list includes Management, which GetAllGroupsNew does not return.
        Assert.Equal({"Sales Team", "Support", "Management"}, myADcontroller.GetAllGroupsAsList())
        Dim sales As Group = myADcontroller.GetGroupByName("Sales Team")
        Assert.Equal({"aberg", "dkern", "elang"}, Logins(myADcontroller.GetUserListOfGroup(sales, Nothing)))
        Assert.Equal({"bvogel", "cengel"}, myADcontroller.GetGroupMembers("Support"))
        Assert.Equal(3, myADcontroller.GetAllOUs().Count)
    End Sub

    <Fact>
    Public Sub Lists_UsersAndGroups_AddressList_CNVariants()
        Dim both As List(Of User) = myADcontroller.GetAllUsers_And_Groups()
        ' Skips the first five entries, the users listed in the previous test, so only the groups
        ' remain.
        Assert.Equal({"Sales Team", "Support"}, both.Skip(5).Select(Function(u) u.Login))

        Dim gal As String() = Logins(myADcontroller.GetAllUsers_And_Groups_From_GlobalAdressList(""))
        Assert.Contains("aberg", gal)
        Assert.Contains("Support", gal)
        ' The address list leaves out elang and cengel, though both are directory users.
        Assert.DoesNotContain("elang", gal)
        Assert.DoesNotContain("cengel", gal)

        Dim support As String = "CN=Support,OU=Groups,DC=example,DC=test"
        Assert.Equal({"bvogel", "cengel"}, myADcontroller.GetCNGroupMembers(support))
        Assert.Equal({"bvogel", "cengel"}, Logins(myADcontroller.GetAllCNUsersToTreeViewNew(support)))
        Dim allUsers As Group = CType(myADcontroller.GetAllCNGroupsNew(support)(0), Group)
        ' The all-users group at index 0 holds the five mailboxes followed by the CN's members, so
        ' bvogel appears twice.
        Assert.Equal({"Administrator", "aberg", "bvogel", "dkern", "elang", "bvogel", "cengel"}, Logins(allUsers.Users))
    End Sub

    <Fact>
    Public Sub Writes_SetAndRemoveProperty_ForwardingSetReadReset()
        ' The service account: in no list, so its changed whenChanged leaves the other tests alone.
        Dim svc As String = "CN=Backup Service,CN=Users,DC=example,DC=test"
        myADcontroller.SetProperty(svc, "extensionAttribute5", "x5")
        Assert.Equal("x5", myADcontroller.GetUserByDistinguishedName(svc).xData(5))
        myADcontroller.RemovePropertyValue(svc, "extensionAttribute5", "x5")
        ' After the value is removed, xData reports an empty string rather than Nothing.
        Assert.Equal("", myADcontroller.GetUserByDistinguishedName(svc).xData(5))

        Dim svcUser As User = myADcontroller.GetUserBysAMAccountName("svc-backup")
        ' This overload takes a User and a flag. The overload at 178 takes two DN strings and no
        ' flag, after which DeliverAndRedirect reads False.
        myADcontroller.SetForwardingAddressForUser(svcUser, "CN=Anna Berg" & Staff, True)
        Assert.Equal("aberg", myADcontroller.GetForwardingAddressForUser(svc).Login)
        Assert.True(myADcontroller.GetUserByDistinguishedName(svc).DeliverAndRedirect)
        myADcontroller.SetForwardingAddressForUser(svc, "CN=Bernd Vogel" & Staff)
        Dim moved As User = myADcontroller.GetUserByDistinguishedName(svc)
        Assert.Equal("CN=Bernd Vogel" & Staff, moved.AltRecipient)
        Assert.False(moved.DeliverAndRedirect)
        ' Reset is tested through both overloads: here with a User, and again below with a DN
        ' string.
        myADcontroller.ResetForwardingAddressForUser(svcUser)
        Assert.Equal("", myADcontroller.GetUserByDistinguishedName(svc).AltRecipient)

        myADcontroller.SetForwardingAddressForUser(svc, "CN=Anna Berg" & Staff, True)
        myADcontroller.ResetForwardingAddressForUser(svc)
        Dim reset As User = myADcontroller.GetUserByDistinguishedName(svc)
        Assert.Equal("", reset.AltRecipient)
        Assert.False(reset.DeliverAndRedirect)
    End Sub

    <Fact>
    Public Sub Writes_ThroughUserResourceAndWebService()
        ' Cleared so the test starts with no user selected.
        mySelected_user = Nothing
        Dim carla As New UserResource("cengel")
        ' The directory data starts cengel with a forward to bvogel.
        Assert.Equal("CN=Bernd Vogel" & Staff, carla.GetForwardInfo().AltRecipient)
        Dim saved As clsWebService = cWS
        ' A web service whose EWS endpoint is the loopback address; the global is restored in
        ' Finally even if SetForwardInfo throws.
        cWS = New clsWebService("Administrator", "Admin#2024", "example.test", False)
        cWS.ewsService = New Independentsoft.Exchange.Service("http://127.0.0.1/ews/Exchange.asmx", New Net.NetworkCredential("Administrator", "Admin#2024")) With {
            .RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2013}
        Try
            carla.SetForwardInfo(New ForwardInfo With {.AltRecipient = "CN=Anna Berg" & Staff, .DeliverAndRedirect = True})
        Finally
            cWS = saved
        End Try
        ' The write through UserResource shows up directly in the directory entry.
        Assert.Equal("CN=Anna Berg" & Staff, myADcontroller.GetUserBysAMAccountName("cengel").AltRecipient)
        carla.ResetForwardInfo()
        Assert.Equal("", myADcontroller.GetUserBysAMAccountName("cengel").AltRecipient)

        myADcontroller.SetForwardingAddressForUser("CN=Carla Engel" & Staff, "CN=Anna Berg" & Staff)
        ' Set before the call because ResetForwardInfo on the new web service is expected to act
        ' on CurrentUser.
        CurrentUser = myADcontroller.GetUserBysAMAccountName("cengel")
        Call New clsWebService("Administrator", "Admin#2024", "example.test", False).ResetForwardInfo()
        Assert.Equal("", myADcontroller.GetUserBysAMAccountName("cengel").AltRecipient)
    End Sub

    ' The login dialog's own OK handler, on a UI thread whose message boxes are recorded and closed.
    Private Function LogIn(ByVal name As String, ByVal password As String) As Boolean
        ' The form is created, filled and submitted on the UI thread, where its message boxes are
        ' recorded and closed.
        ui.Run(
            Sub()
                Using f As New frmLogin
                    f.txtUserName.Text = name
                    f.txtPassword.Text = password
                    ' The private handler is called by reflection, with cmdOK as the sender, just
                    ' as a button click would call it.
                    GetType(frmLogin).GetMethod("cmdOK_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {f.cmdOK, EventArgs.Empty})
                End Using
            End Sub)
        ' The handler returns nothing, so the outcome is read from the global flag it sets.
        Return blnAuthenticated
    End Function

    ' EntryPoint's check after the login: a Users row for the name, whose options it loads.
    Private Shared Function CheckNormalUser(ByVal name As String) As Boolean
        ' EntryPoint's private static method is invoked by reflection; its Boolean result comes
        ' back boxed, hence CBool.
        Return CBool(GetType(EntryPoint).GetMethod("CheckNormalUser", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {name}))
    End Function

    Private Shared Function Logins(ByVal users As IEnumerable) As String()
        ' Cast throws InvalidCastException if any item is not a User.
        Return users.Cast(Of User)().Select(Function(u) u.Login).ToArray()
    End Function

    Private Shared Sub Sqlite(ByVal db As String, ByVal sql As String)
        ' sqlite3 must be on PATH; the database path is quoted so spaces survive, and standard
        ' input is redirected to feed the SQL.
        Dim start As New ProcessStartInfo("sqlite3", """" & db & """") With {.UseShellExecute = False, .RedirectStandardInput = True}
        Using shell As Process = Process.Start(start)
            shell.StandardInput.Write(sql)
            ' Closing standard input ends sqlite3's input so it exits; without it WaitForExit
            ' would not return.
            shell.StandardInput.Close()
            shell.WaitForExit()
        End Using
    End Sub

End Class

''' <summary>
''' Runs the directory stand-in on 127.0.0.1:389, the port the program's ADController setting and
''' /lido: switch reach (a port in the setting would fail the program's own host lookup).
''' </summary>
Public Class DirectoryServer
    Implements IDisposable

    ''' <summary>
    ''' Replaced on every Start, so Stop always acts on the most recent process.
    ''' </summary>
    Private process As Process

    Public Sub New()
        Start()
    End Sub

    Public Sub Start()
        Dim exe As String = Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "../../stubs/ActiveDirectory/bin/ActiveDirectory.exe")
        ' Output is redirected and read asynchronously so a full pipe cannot block the server
        ' process.
        process = Process.Start(New ProcessStartInfo(exe, "389") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        process.BeginOutputReadLine()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Polls with a TCP connect every 100 ms and returns at the first accepted connection. It
        ' gives up after 20 seconds, or at once if the process has exited.
        Do
            Try
                Using c As New TcpClient("127.0.0.1", 389)
                End Using
                Return
            Catch ex As SocketException
                If sw.Elapsed.TotalSeconds > 20 OrElse process.HasExited Then Throw New InvalidOperationException("directory stand-in did not start on port 389", ex)
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub [Stop]()
        process.Kill()
        ' Waits until the process has ended, so Stop returns only after the server is gone.
        process.WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Called by xUnit when the shared fixture is disposed, after its tests.
        [Stop]()
    End Sub

End Class
