' Builds a version 4 install in a fresh temp folder, then drives the update window as a user would
' and checks what reaches the service mailbox and the version 5 configuration file. The
' constructor seeds the database through sqlite3 and sets the shared module values, such as
' cSettings, DBPath and IniFile, that the window reads. RunUpdate is the single way each test
' triggers the update, and StoredContacts queries the server directly, without going through
' clsWebService.
Imports System.Windows.Forms
Imports Independentsoft.Exchange
Imports Update4to5

' The update window (frmMain) moves the version 4 settings, templates, groups and users
' into the service mailbox on the Exchange stand-in and writes the version 5 configuration.
Public Class UpdateWindowTests
    Implements IDisposable

    Private Const ServiceMailbox As String = "administrator@example.test"
    ''' <summary>
    ''' The GUID makes the folder unique to each test instance, and the trailing slash lets later
    ''' paths be built by plain concatenation.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "update-" & Guid.NewGuid().ToString("N")) & "/"
    Private ReadOnly db As String = folder & "ci-oof.mdb"

    ' A version 4 folder as the start leaves it: the database lifted and read (its service account
    ' is Administrator@example.test), two groups, two users and a template folder.
    Public Sub New()
        Directory.CreateDirectory(folder & "Vorlagen")
        File.WriteAllText(folder & "Vorlagen/staff.txt", "Hello @@givenName, I am away.")
        File.WriteAllText(folder & "Vorlagen/sales.htm", "<html><body><p>Dear <b>@@givenName</b> &amp; team</p></body></html>")
        ' The schema script is found relative to the test assembly, and the inserts are appended
        ' so one sqlite3 call creates and fills the database. The Sales template is given as a
        ' full path, yet the check on stored groups expects only "sales.htm".
        Sqlite(File.ReadAllText(Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "../../002_Update4to5/src/ci-oof.sql")) &
               "INSERT INTO Groups (Groupname, OOFTemplate, Priority) VALUES ('Sales', 'C:\Vorlagen\sales.htm', 2), ('Staff', 'staff.txt', 1);" &
               "INSERT INTO Users (UserName, Language) VALUES ('aberg', 'en'), ('bkurz', 'de');")
        ' The directory sits inside the test folder, so Dispose removes whatever is written there.
        Environment.SetEnvironmentVariable("EXCHANGE_STUB_DIR", folder & "exchange")
        Dim conStr As String = "Data Source=" & db & ";Provider=Microsoft.Jet.OLEDB.4.0;"
        ' The order matters: the connection is opened first, then the database is updated, and
        ' settings are read only after cSettings has been replaced. This resets the shared values
        ' that an earlier test may have changed.
        OofDb.ConnectDb(conStr)
        connProvider = New AccessDBConnectionProvider(conStr)
        OofDb.MakeDataBaseUpdate()
        cSettings = New Settings
        OofDb.ReadSettings()
        INI_StartUpLanguage = "en-US"
        DBPath = folder
        IniFile = folder & "ci-oof.xml"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub Update_MovesSettingsTemplatesGroupsUsers_ReadBackAlike_ConfigIsVersion5()
        Assert.Equal({"Exchange: OK", "Settings: OK", "Templates: OK", "Groups: OK", "Users: OK", IniFile & ": OK"}, RunUpdate())

        ' Only the connection values are set, so the values checked next can only come from
        ' Service_Settings_Read.
        cSettings = New Settings With {.User = "Administrator", .Password = "", .Domain = "example.test", .EWSMail = ServiceMailbox, .ExchangeServer = "127.0.0.1"}
        Dim ws As New clsWebService(cSettings.User, cSettings.Password, cSettings.Domain, False)
        Assert.True(ws.Service_Settings_Read())
        Assert.Equal({"Administrator", "admin@example.test", "Admin#2024", "admin", "Vorlagen"},
                     {cSettings.Name, cSettings.EMail, cSettings.Password, cSettings.AdminPass, cSettings.TemplateDir})
        Assert.Equal({"sales.htm", "staff.txt"}, ws.Service_Template_List_All().OrderBy(Function(n) n))
        ' The HTML template is read back as plain text: the tags are dropped and &amp; becomes &.
        Assert.Equal("Dear @@givenName & team", ws.Service_Template_Read("sales.htm"))
        Assert.Equal("Hello @@givenName, I am away.", ws.Service_Template_Read("staff.txt"))
        Assert.Equal({"Sales|sales.htm|2", "Staff|staff.txt|1"}, ws.Service_Group_Read_All().Select(Function(g) g.Groupname & "|" & g.OOFTemplate & "|" & g.Priority))
        Assert.Equal({"aberg|en", "bkurz|de"}, ws.Service_UsersTable_Read_All().Select(Function(u) u.Username & "|" & u.Language))

        ' Clearing the mailbox first proves that XMLReader5 read it from the written file.
        cSettings.EWSMail = ""
        XMLReader5(IniFile)
        Assert.Equal("5", INI_INIVersion)
        Assert.Equal(ServiceMailbox, cSettings.EWSMail)
    End Sub

    ' A second Update replaces the stored items; a template folder that is gone only warns
    ' (the modal box, whose text Mono keeps in msgbox_text, is closed here) and leaves the stored templates as they were.
    <Fact>
    Public Sub UpdateTwice_OneItemOfEach_NewTemplates_MissingTemplateFolderWarnsKeepsThem()
        RunUpdate()
        File.Delete(folder & "Vorlagen/staff.txt")
        File.WriteAllText(folder & "Vorlagen/holiday.txt", "On holiday.")
        Assert.All(RunUpdate(), Sub(s) Assert.EndsWith(": OK", s))
        ' After two runs each key still matches exactly one contact, so an update replaces the
        ' stored item instead of adding another.
        For Each key As String In {"_ci-oof-service", "_ci-oof-groups", "_ci-oof-users"}
            Assert.Single(StoredContacts(key & "@defaultdomain.com"))
        Next
        Dim ws As New clsWebService(cSettings.User, cSettings.Password, cSettings.Domain, False)
        Assert.Equal({"holiday.txt", "sales.htm"}, ws.Service_Template_List_All().OrderBy(Function(n) n))

        ' The relative name is resolved under the test folder, as the expected warning shows.
        cSettings.TemplateDir = "Missing"
        Dim warning As String = Nothing
        ' A Windows Forms timer ticks on the UI thread even while the modal box runs its own
        ' message loop. Closing the box lets the click handler return.
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Text = "Error").ToList()
                                        warning = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                                        box.Close()
                                    Next
                                End Sub
        closer.Start()
        Dim steps() As String = RunUpdate()
        closer.Stop()
        Assert.Equal("Templatepath not exist: " & folder & "Missing", warning)
        ' The warning does not fail any step.
        Assert.All(steps, Sub(s) Assert.EndsWith(": OK", s))
        ' The list matches the one taken before the folder went missing.
        Assert.Equal({"holiday.txt", "sales.htm"}, ws.Service_Template_List_All().OrderBy(Function(n) n))
    End Sub

    ''' <summary>
    ''' Opens the update window, types the service mailbox, clicks Update and returns the outcomes
    ''' the window lists.
    ''' </summary>
    Private Shared Function RunUpdate() As String()
        Using window As New frmMain
            ' PerformClick raises Click only on a button that can be selected, so the window must
            ' be shown first.
            window.Show()
            window.Controls("txtEWSMail").Text = ServiceMailbox
            DirectCast(window.Controls("btnUpdate"), Button).PerformClick()
            ' The click runs synchronously, so the list is complete by the time PerformClick
            ' returns.
            Return DirectCast(window.Controls("lstSteps"), ListBox).Items.Cast(Of String)().ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The contacts the service mailbox holds under a key, as the server sees them.
    ''' </summary>
    Private Shared Function StoredContacts(ByVal key As String) As IList(Of Item)
        Dim server As New Service("http://127.0.0.1/ews/Exchange.asmx", New Net.NetworkCredential("Administrator", "", "example.test"))
        Return server.FindItem(New StandardFolderId(StandardFolder.Contacts, New Mailbox(ServiceMailbox)), New IsEqualTo(ContactPropertyPath.Email1Address, key)).Items
    End Function

    Private Sub Sqlite(ByVal sql As String)
        ' The path is quoted in case it has spaces. Input is redirected so the SQL can be piped
        ' in, and closing it ends the input so sqlite3 exits.
        Dim start As New Diagnostics.ProcessStartInfo("sqlite3", """" & db & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True}
        Using shell As Diagnostics.Process = Diagnostics.Process.Start(start)
            shell.StandardInput.Write(sql)
            shell.StandardInput.Close()
            shell.WaitForExit()
        End Using
    End Sub

End Class
