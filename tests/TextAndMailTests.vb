' Tests UserResource.ReplaceTextVariables, the helpers AddWorkingDays, getDatStr and
' CheckforOtherTemplate, EndWithSendEMailReport, and the version 4 configuration through XMLWriter
' and XMLReader. All of them use the shared module fields and cSettings, so each test sets what it
' needs. The text test loads its user from the DirectoryServer fixture. The mail test starts
' aiosmtpd, which stores each message it receives as a file in a Maildir folder, and parses the
' one file it finds there.
Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Update4to5

' Out-of-office texts with template variables, the helpers of modConvert4to5, the mail
' report (Debian's python3-aiosmtpd as the mail server) and the version 4 configuration file.
Public Class TextAndMailTests
    Implements IClassFixture(Of DirectoryServer)

    Public Sub New(ByVal server As DirectoryServer)
        ' xUnit builds a new instance for each test, so these shared fields are reset each time.
        ' The Helpers test, for example, leaves the language set to de-DE.
        INI_StartUpLanguage = "en-US"
        WorkModeEWSOnly = False
        Demoversion = False
    End Sub

    <Fact>
    Public Sub ReplaceTextVariables_TextAndHtml_FieldsDatesMonthsForwarding_EmptyLinesDropped()
        ' Anna Berg of the directory stand-in; the forwarding recipient is looked up there too.
        UseOtherLdap = String.Empty
        INI_ADController = "127.0.0.1"
        ' Cleared so that the directory lookup uses INI_ADController.
        LastSucessFullADController = String.Empty
        With cSettings
            .Domain = "example.test"
            .User = "Administrator"
            .Password = "Admin#2024"
            .ExchangeServer = "EX1"
            .DateFormatString = "dd.MM.yyyy"
            .LowerCaseMail = False
        End With
        Settings.CheckSettings()
        ' Loads the user's fields from the directory.
        Dim anna As New UserResource("aberg")

        ' Mon to Fri, then an absence from the following Monday: the end and the return day move on.
        ' The user's own xData stay when the forwarding fields are blanked (here) or filled (below).
        Dim away As New UserPropertiesInfo With {.From = #3/4/2024#, .To = #3/8/2024#, .NoteXtnd = "fair"}
        Dim nextAway As New UserPropertiesInfo With {.From = #3/11/2024#, .To = #3/13/2024#}
        Dim text As String = String.Join(vbCrLf, {
            "@@givenName @@sn is away from @@ooffrom to @@oofto (@@personalInfo).",
            "Pager: ##pager",
            "PCs: ##logonWorkstations",
            "Region: @@xData1",
            "##oofforwardtrue Mail goes to @@oofforwarddisplayName.",
            "##oofforwardfalse Mail is @@oofforwardornot forwarded.",
            "Back FuncMonthEN(back, MM)/FuncMonthDE(back, MM) @@oofformatback(yyyy-MM-dd)",
            "##oofexternal Outside",
            "##oofinternal Inside"})
        ' The first absence ends on a Friday and the next one starts the following Monday, so
        ' @@oofto shows the later end, and the return day is the day after it. The Pager and PCs
        ' lines are dropped because those fields are empty. There is no forwarding, so the
        ' forwardtrue line goes and the forwardfalse line stays with only its marker removed.
        ' False as the last argument drops the ##oofexternal line.
        Assert.Equal(String.Join(vbCrLf, {
            "Anna Berg is away from 04.03.2024 to 13.03.2024 (fair).",
            "Region: Vertrieb",
            " Mail is nicht forwarded.",
            "Back March/März 2024-03-14",
            " Inside"}), anna.ReplaceTextVariables(text, New List(Of UserPropertiesInfo) From {away, nextAway}, New ForwardInfo, away, False))
        ' An empty field's line is dropped also when it is the first.
        Assert.Equal("Hi", anna.ReplaceTextVariables("##pager Pager" & vbCrLf & "Hi", New List(Of UserPropertiesInfo) From {away}, New ForwardInfo, away, False))

        ' One day (a Friday): oofAt, back on Monday; mail forwarded to Bernd Vogel; for outside.
        Dim oneDay As New UserPropertiesInfo With {.From = #3/15/2024#, .To = #3/15/2024#}
        ' Forwarding is given as a directory name. The text shows that entry's display name, as
        ' read from the directory.
        Dim forward As New ForwardInfo With {.AltRecipient = "CN=Bernd Vogel,OU=Staff,DC=example,DC=test"}
        Dim html As String = "<html><body><div>Away from ##ooffrom to ##oofto.</div><div>Away on @@oofat, back @@oofback.</div>" &
            "Phone @@telephoneNumber<br>Pager ##pager<br>##oofforwardtrue Mail goes to @@oofforwarddisplayName<br>" &
            "##oofforwardfalse Mail stays<br>##oofinternal Inside<br>Region @@xData1 FuncMonthEN(at, MM)</body></html>"
        ' For a one-day absence, the div with ##ooffrom disappears and @@oofat and @@oofback fill
        ' in, with the return moving from Friday to Monday. True keeps external text, so the
        ' ##oofinternal part and the empty pager part are cut out.
        Assert.Equal("<html><body><div>Away on 15.03.2024, back 18.03.2024.</div>Phone +49 30 1234-101<br> Mail goes to Vogel, Bernd<br>" &
            "Region Vertrieb March</body></html>", anna.ReplaceTextVariables(html, New List(Of UserPropertiesInfo) From {oneDay}, forward, oneDay, True))
    End Sub

    <Fact>
    Public Sub Helpers_WorkingDays_DateText_TemplateOfGroup()
        ' Friday plus one gives Monday.
        Assert.Equal(#3/11/2024#, AddWorkingDays(#3/8/2024#, 1))
        ' Friday plus seven gives the Friday a week later.
        Assert.Equal(#3/15/2024#, AddWorkingDays(#3/8/2024#, 7))
        ' Monday minus one gives the Friday before.
        Assert.Equal(#3/8/2024#, AddWorkingDays(#3/11/2024#, -1))
        ' Saturday plus zero moves forward to Monday.
        Assert.Equal(#3/11/2024#, AddWorkingDays(#3/9/2024#, 0))

        INI_FormatStringCulture = "de-DE"
        Assert.Equal("08.03.2024", getDatStr(#3/8/2024#))
        INI_FormatStringCulture = ""
        ' An empty culture formats as en-US and writes "en-US" back into INI_FormatStringCulture.
        Assert.Equal("3/8/2024", getDatStr(#3/8/2024#))
        Assert.Equal("en-US", INI_FormatStringCulture)

        Dim groups As New List(Of GroupInfo) From {
            New GroupInfo With {.Groupname = "Alle Benutzer", .OOFTemplate = "all-de"},
            New GroupInfo With {.Groupname = "All Users (oof)", .OOFTemplate = "all-en"},
            New GroupInfo With {.Groupname = "Support", .OOFTemplate = "support"},
            New GroupInfo With {.Groupname = "Sales Team", .OOFTemplate = "sales"}}
        Dim member As New User("aberg") With {.MemberOf = {"CN=Management,OU=Groups,DC=example,DC=test", "CN=Sales Team,OU=Groups,DC=example,DC=test"}}
        Dim other As New User("elang") With {.MemberOf = {"CN=Management,OU=Groups,DC=example,DC=test"}}
        ' The CN in MemberOf matches a group, so that group's template is used. A user with no
        ' matching group gets the all-users group for the current language. Without those groups
        ' the result is empty.
        Assert.Equal("sales", CheckforOtherTemplate(member, groups))
        Assert.Equal("all-en", CheckforOtherTemplate(other, groups))
        INI_StartUpLanguage = "de-DE"
        Assert.Equal("all-de", CheckforOtherTemplate(other, groups))
        Assert.Equal("", CheckforOtherTemplate(other, groups.Skip(2).ToList()))
    End Sub

    <Fact>
    Public Sub MailReport_SentToSettingsServer_NothingWithoutRecipientOrWhenOff()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "mail-" & Guid.NewGuid().ToString("N"))
        Dim server As Process = StartMailServer(folder)
        Try
            With cSettings
                .MailLogsOverMail = True
                .MailServer = "127.0.0.1"
                .MailUser = "report"
                .MailPass = "Report#2024"
                .MailFrom = "oof@example.test"
                .MailTo = ""
                .MailSubject = "Out-of-office report"
            End With
            ' With no recipient nothing is sent, and the same holds when mailing is off. So only
            ' the third call leaves a message, and Assert.Single checks that.
            EndWithSendEMailReport("no recipient" & vbCrLf)
            cSettings.MailTo = "admin@example.test"
            cSettings.MailLogsOverMail = False
            EndWithSendEMailReport("mailing off" & vbCrLf)
            cSettings.MailLogsOverMail = True
            EndWithSendEMailReport("3 users set" & vbCrLf)
        Finally
            ' The server is stopped before the Maildir is read, so no later delivery can add a
            ' file.
            server.Kill()
            server.WaitForExit()
        End Try
        Try
            ' Maildir puts newly delivered messages in "new". Carriage returns are removed so that
            ' the parsing splits on LF only.
            Dim stored As String = File.ReadAllText(Assert.Single(Directory.GetFiles(Path.Combine(folder, "new")))).Replace(vbCr, "")
            ' The first blank line separates the headers from the body.
            Dim parts As String() = stored.Split({vbLf & vbLf}, 2, StringSplitOptions.None)
            ' The last header then also ends in LF, for the Contains checks.
            parts(0) &= vbLf
            Assert.Contains("Subject: Out-of-office report" & vbLf, parts(0))
            ' The server adds the envelope sender and recipient as X- headers.
            Assert.Contains("X-MailFrom: oof@example.test" & vbLf, parts(0))
            Assert.Contains("X-RcptTo: admin@example.test" & vbLf, parts(0))
            ' The body is the report text followed by a single line "End RE-CCS - ".
            Assert.Matches("^3 users set\nEnd RE-CCS - [^\n]+$", parts(1).TrimEnd())
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub Config4_WrittenAndReadBack_CredentialsEncrypted_UnreadablePasswordFallsBack()
        Dim file As String = Path.Combine(Path.GetTempPath(), "config4-" & Guid.NewGuid().ToString("N") & ".xml")
        INI_DatabasePath = "/srv/oof/ci-oof.mdb"
        INI_StartUpLanguage = "english"
        INI_FormatStringCulture = "de-DE"
        INI_ADController = "127.0.0.1"
        INI_ForwardTo_DE = "Weiterleiten an"
        INI_Note_EN = "Note"
        cSettings = New Settings
        With cSettings
            .ExchangeSrvVersion = "2016"
            .UseFBA2010 = False
            .User = "oofadmin"
            .Password = "Oof#2024"
            .Domain = "example.test"
            .EWSMail = "oof@example.test"
            .EWSServerUrl = "https://127.0.0.1/EWS/Exchange.asmx"
            .EWSSettingsUrl = "https://127.0.0.1/settings"
        End With
        Try
            XMLWriter(file)
            Dim written As String = System.IO.File.ReadAllText(file)
            ' Neither the user nor the password appears in plain text in the file.
            Assert.DoesNotContain("Oof#2024", written)
            Assert.DoesNotContain("oofadmin", written)

            ' Cleared so that every value asserted after XMLReader must come from the file.
            INI_DatabasePath = ""
            INI_FormatStringCulture = ""
            INI_ADController = ""
            INI_ForwardTo_DE = ""
            INI_Note_EN = ""
            cSettings = New Settings
            XMLReader(file)
            ' A language stored as "english" reads back as "en-EN".
            Assert.Equal({"/srv/oof/ci-oof.mdb", "en-EN", "de-DE", "127.0.0.1", "Weiterleiten an", "Note"},
                         {INI_DatabasePath, INI_StartUpLanguage, INI_FormatStringCulture, INI_ADController, INI_ForwardTo_DE, INI_Note_EN})
            With cSettings
                Assert.Equal("2016", .ExchangeSrvVersion)
                Assert.False(.UseFBA2010)
                ' True after reading, although the test never sets it.
                Assert.True(.UseSSL2010)
                Assert.Equal({"oofadmin", "Oof#2024", "example.test", "oof@example.test"}, {.User, .Password, .Domain, .EWSMail})
                Assert.Equal("https://127.0.0.1/EWS/Exchange.asmx", .EWSServerUrl)
                ' ExchangeServer is taken from the EWS URL.
                Assert.Equal(.EWSServerUrl, .ExchangeServer)
                Assert.Equal("https://127.0.0.1/settings", .EWSSettingsUrl)
            End With

            ' Puts the plain password into the file, written as UTF-16. The reader cannot decrypt
            ' it and falls back to the fixed password asserted below.
            System.IO.File.WriteAllText(file, Regex.Replace(written, "Password=""[^""]*""", "Password=""Oof#2024"""), System.Text.Encoding.Unicode)
            XMLReader(file)
            Assert.Equal("admin", cSettings.Password)
        Finally
            System.IO.File.Delete(file)
        End Try
    End Sub

    ' Debian's aiosmtpd on port 25, where the program's SmtpClient sends (it names no port and has
    ' no mail configuration), storing each message in the Maildir folder.
    Private Shared Function StartMailServer(ByVal folder As String) As Process
        ' -n keeps aiosmtpd from dropping privileges, -l sets the listen address, and the Mailbox
        ' handler writes to the given Maildir folder.
        Dim server As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox """ & folder & """") With {.UseShellExecute = False})
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            Try
                ' A successful connection means that the server is listening. The connection is
                ' closed again at once.
                Using c As New TcpClient("127.0.0.1", 25)
                End Using
                Return server
            Catch ex As SocketException
                ' Gives up after 20 seconds, or as soon as the server process has exited, and
                ' keeps the socket error as the inner exception.
                If sw.Elapsed.TotalSeconds > 20 OrElse server.HasExited Then Throw New InvalidOperationException("aiosmtpd did not start on port 25", ex)
                Thread.Sleep(100)
            End Try
        Loop
    End Function

End Class
