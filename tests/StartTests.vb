' Tests the start of Update4to5 in two ways. Some tests call module members in the test process
' (frmLogin, CheckUserView through reflection, CryptEncrypt). Others run the built exe under Mono.
' The constructor copies the files from "out" and the SQL script into a new work folder and starts
' Xvfb. Each start goes through StartProgram, which first ends the previous run held in program.
' WaitWindow and Key drive the windows with xdotool, and the results are read from the work folder
' and, through Sqlite, from its database. Dispose ends the program before it kills Xvfb and
' deletes the folder.
Imports System.Diagnostics
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports Update4to5

' The start of Update4to5 (EntryPoint.Main): configuration, database, login, switches.
' The end-to-end jobs run the built exe from a folder of its own (configuration, database, backup
' and log land there; HOME there keeps Mono's registry apart) on an X server of its own, with the
' directory stand-in the configuration's ADController points at.
Public Class StartTests
    Implements IClassFixture(Of DirectoryServer), IDisposable

    ''' <summary>
    ''' The patterns are regular expressions that xdotool matches against window names, anchored so
    ''' that longer titles do not match.
    ''' </summary>
    Private Const MainWindow As String = "^CI-OoF Update 4 -> 5$"
    Private Const LoginWindow As String = "^Login --- CI-OoF Update 4 -> 5$"
    ''' <summary>
    ''' The trailing slash lets names be appended directly, as in work &amp; "ci-oof.xml".
    ''' </summary>
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), "start-" & Guid.NewGuid().ToString("N")) & "/"
    Private ReadOnly xvfb As Process
    Private ReadOnly display As String
    ''' <summary>
    ''' Not ReadOnly, because each StartProgram replaces it.
    ''' </summary>
    Private program As Process
    Private ReadOnly ui As New UiThread
    Private ReadOnly messages As List(Of String) = ui.Messages

    Public Sub New()
        ' The folder two levels above the test assembly, which holds "out" and the source tree.
        Dim root As String = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "../..")
        Directory.CreateDirectory(work)
        For Each f As String In Directory.GetFiles(Path.Combine(root, "out"))
            File.Copy(f, work & Path.GetFileName(f))
        Next
        ' Copied next to the exe so that MakeDatabase can feed it to sqlite3.
        File.Copy(Path.Combine(root, "002_Update4to5", "src", "ci-oof.sql"), work & "ci-oof.sql")
        ' With -displayfd 1, Xvfb picks a free display and writes its number to standard output
        ' once it is ready. Reading that line both waits for the server and learns the display.
        xvfb = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1024x768x24") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        display = ":" & xvfb.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The program is ended first so that no process still uses the display or the folder when
        ' they go.
        EndProgram()
        xvfb.Kill()
        Directory.Delete(work, True)
    End Sub

    <Fact>
    Public Sub NoDatabase_WritesVersion5Config_ShowsNotFound_Ends()
        ' No database is made, so the start reports that it is not found. The version 5
        ' configuration is still written.
        StartProgram("")
        Dim box As String = WaitWindow("^Fehler$")
        Assert.NotEmpty(box)
        Assert.Contains("<Option INIVersion=""5"" />", File.ReadAllText(work & "ci-oof.xml"))
        ' Confirming the error box ends the program, and the test waits up to 30 seconds for it.
        Key(box, "Return")
        Assert.True(program.WaitForExit(30000))
    End Sub

    <Fact>
    Public Sub Version4ConfigAndDatabase_BackupOnce_English_LiftedTo30_SplashThenUpdateWindow()
        MakeDatabase()
        WriteVersion4Config()
        ' Kept to compare with the backup that the start writes.
        Dim version4 As String = File.ReadAllText(work & "ci-oof.xml")

        StartProgram("")
        Dim login As String = WaitWindow(LoginWindow)
        Assert.NotEmpty(login)
        ' Selects the user name that is already in the field, so the typed name replaces it.
        Key(login, "ctrl+a")
        Run("xdotool", "type --window " & login & " Admin").WaitForExit()
        Key(login, "Tab")
        TypeAndReturn(login, "admin")
        Assert.NotEmpty(WaitWindow("^Bitte warten...$"))
        Assert.NotEmpty(WaitWindow(MainWindow))
        ' The backup is the untouched version 4 configuration.
        Assert.Equal(version4, File.ReadAllText(work & "ci-oof-backup.xml"))
        ' sqlite3 separates columns with "|" by default, which gives three fields.
        Dim stored() As String = Sqlite("SELECT dbVersion, Adminpass, [PassWord] FROM Preferences WHERE id=1;").Trim().Split("|"c)
        Assert.Equal("30", stored(0))
        ' PassWord_EnCrypt reverses PassWord_Crypt, so the stored columns hold encrypted text.
        Assert.Equal("admin", New CryptEncrypt().PassWord_EnCrypt(stored(1)))
        Assert.Equal("Admin#2024", New CryptEncrypt().PassWord_EnCrypt(stored(2)))

        ' A marker that a second start must leave alone, which shows that the backup is written
        ' only once.
        File.WriteAllText(work & "ci-oof-backup.xml", "kept")
        StartProgram("/admin:admin")
        Assert.NotEmpty(WaitWindow(MainWindow))
        Assert.Equal("kept", File.ReadAllText(work & "ci-oof-backup.xml"))
    End Sub

    <Fact>
    Public Sub Login_WrongPasswordWarnsAndStays_AdminPasswordCloses_CancelEndsProgram()
        INI_StartUpLanguage = "en-US"
        cSettings.AdminPass = "admin"
        ' The password tries, each once the window has answered the one before.
        Dim tries As New Queue(Of String)({"wrong", "admin"})
        ' Tick can fire again while PerformClick is still running inside the handler, for example
        ' while a message box is open. busy keeps a second tick from acting.
        Dim busy, stillShown As Boolean
        Dim shownName As String = Nothing
        ui.Run(
            Sub()
                Using f As New frmLogin
                    f.Init()
                    Using timer As New System.Windows.Forms.Timer With {.Interval = 200}
                        AddHandler timer.Tick,
                            Sub()
                                ' With two tries left the test answers at once. With one left it
                                ' waits until one message has arrived, the wrong-password warning.
                                ' With none left it stops.
                                If busy OrElse tries.Count = 0 OrElse messages.Count < 2 - tries.Count Then Return
                                busy = True
                                ' Recorded before each click. At the second click it shows that
                                ' the form stayed visible after the wrong password.
                                stillShown = f.Visible
                                ' Only on the first tick, to capture the user name the form filled
                                ' in.
                                If shownName Is Nothing Then shownName = f.txtUserName.Text
                                f.txtUserName.Text = "Admin"
                                f.txtPassword.Text = tries.Dequeue()
                                f.cmdOK.PerformClick()
                                busy = False
                            End Sub
                        timer.Start()
                        ' ShowDialog returns once the correct password closes the form.
                        f.ShowDialog()
                    End Using
                End Using
            End Sub)
        ' Exactly one warning, for the wrong password only.
        Assert.Equal({"Wrong username or password."}, messages)
        Assert.Equal(Environment.UserName, shownName)
        Assert.True(stillShown)
        Assert.True(blnAuthenticated)
        Assert.True(bUsrAdmin)
        Assert.Equal("Admin", strLoggedInUser)

        MakeDatabase()
        WriteVersion4Config()
        StartProgram("")
        ' Escape on the login window ends the whole program.
        Key(WaitWindow(LoginWindow), "Escape")
        Assert.True(program.WaitForExit(30000))
    End Sub

    <Fact>
    Public Sub Switches_AdminSkipsLogin_LogGoesToFolder_ViewLoadsUserOptions()
        MakeDatabase()
        WriteVersion4Config()
        Sqlite("INSERT INTO Users (UserName, Language) VALUES ('aberg', 'en');")
        Dim logs As String = work & "logs/"
        Directory.CreateDirectory(logs)

        StartProgram("/admin:admin /log:" & logs & " /view:aberg")
        Assert.NotEmpty(WaitWindow(MainWindow))
        ' Zero seconds makes a single search, because the main window is already up by now.
        Assert.Empty(WaitWindow(LoginWindow, 0))
        ' The log is named after today's date (ddMMyyyy) plus "_debug.log". It is read with
        ' sharing because the running program may still hold it open.
        Assert.Contains("*** Application started ***", ReadShared(logs & Format(Now(), "ddMMyyyy") & "_debug.log"))

        ' A wrong admin password falls back to the login window.
        StartProgram("/admin:nimda")
        Assert.NotEmpty(WaitWindow(LoginWindow))

        ' /view: hands the name to CheckUserView, which loads that Users row's options.
        Sqlite("UPDATE Users SET ShowFwdPnl = 0, ShowDateBtn = 1, ShowHideGrpMnu = 1, ShowOnlyThisGrp = 'Sales Team';")
        Dim conStr As String = "Data Source=" & work & "ci-oof.mdb;Provider=Microsoft.Jet.OLEDB.4.0;"
        OofDb.ConnectDb(conStr)
        ' The test process connects to the same database file, so that CheckUserView runs
        ' in-process.
        connProvider = New AccessDBConnectionProvider(conStr)
        ' Set True first, so that the False read back must come from the Users row.
        bnViewShowFwdPnl = True
        Assert.True(CheckUserView("aberg"))
        Assert.Equal({"en", "False", "True", "True", "Sales Team"},
                     {strLoggedInUserLanguage, CStr(bnViewShowFwdPnl), CStr(bnViewShowDateBtn), CStr(bnViewShowHideGrpMnu), StrShowOnlyThisGrp})
        ' An unknown name returns False and keeps the group that was loaded before.
        Assert.False(CheckUserView("nobody"))
        Assert.Equal("Sales Team", StrShowOnlyThisGrp)
    End Sub

    ' Switches match in any case and keep their value's case; a value a switch cannot take ends
    ' the start, with the error shown (/port:, /sdate:) or silently (/setstate:).
    <Fact>
    Public Sub SwitchParsing_AnyCase_ValuesKeepCase_BadValuesEnd()
        MakeDatabase()
        WriteVersion4Config()

        StartProgram("/ADMIN:admin")
        Assert.NotEmpty(WaitWindow(MainWindow))
        ' The switch name matches in capitals, but the value does not, so it is compared with its
        ' case.
        StartProgram("/admin:ADMIN")
        Assert.NotEmpty(WaitWindow(LoginWindow))
        For Each bad As String In {"/port:80x", "/sdate:1.2.2024"}
            StartProgram("/admin:admin " & bad)
            Dim ok As String = WaitWindow("^OK$")
            Assert.NotEmpty(ok)
            ' Space presses the OK button.
            Key(ok, "space")
            Assert.True(program.WaitForExit(30000), bad)
        Next
        StartProgram("/admin:admin /setstate:maybe")
        Assert.True(program.WaitForExit(30000))
        ' Zero seconds makes one check, after the exit, that no error box was shown.
        Assert.Empty(WaitWindow("^OK$", 0))
    End Sub

    <Fact>
    Public Sub CryptEncrypt_RoundTrips_RandomIV_EmptyStaysEmpty_PlainTextThrows()
        Dim crypt As New CryptEncrypt
        ' Includes non-ASCII characters and a 100-character value.
        For Each value As String In {"admin", "Admin#2024", "Kennwort ÄÖÜß €", New String("x"c, 100)}
            Dim once As String = crypt.PassWord_Crypt(value)
            Assert.NotEqual(value, once)
            ' Two encryptions of one value differ, because the IV is random each time.
            Assert.NotEqual(once, crypt.PassWord_Crypt(value))
            Assert.Equal(value, crypt.PassWord_EnCrypt(once))
        Next
        Assert.Equal("", crypt.PassWord_Crypt(""))
        Assert.Equal("", crypt.PassWord_EnCrypt(Nothing))
        ' Text that PassWord_Crypt did not produce makes decryption throw.
        Assert.ThrowsAny(Of Exception)(Function() crypt.PassWord_EnCrypt("admin"))
        Assert.ThrowsAny(Of Exception)(Function() crypt.PassWord_EnCrypt("YWRtaW4="))
    End Sub

    ' Ends the program of the step before, so window names found are this start's.
    Private Sub StartProgram(ByVal args As String)
        EndProgram()
        ' Runs the exe under Mono with the environment that Run sets.
        program = Run("mono", work & "Update4to5.exe " & args)
    End Sub

    Private Sub EndProgram()
        If program Is Nothing Then Return
        If Not program.HasExited Then program.Kill()
        ' Waits after Kill so that the process is gone before the next start or the cleanup.
        program.WaitForExit()
    End Sub

    Private Function Run(ByVal file As String, ByVal args As String) As Process
        Dim psi As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' Each child gets this test's display, Mono's path-case mapping and the work folder as
        ' HOME.
        psi.EnvironmentVariables("DISPLAY") = display
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("HOME") = work
        Dim p As Process = Process.Start(psi)
        ' The program's output is drained asynchronously so that a full pipe cannot block it.
        ' Callers read xdotool's output with ReadToEnd.
        If file = "mono" Then p.BeginOutputReadLine()
        Return p
    End Function

    ' The id of the first window (Mono names each control's window by its text) matching the
    ' pattern; empty when none comes within the given seconds.
    Private Function WaitWindow(ByVal pattern As String, Optional ByVal seconds As Integer = 30) As String
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            Using p = Run("xdotool", "search --onlyvisible --name """ & pattern & """")
                ' xdotool prints one window id per line, and only the first is used.
                Dim found As String = p.StandardOutput.ReadToEnd().Split(CChar(vbLf))(0).Trim()
                p.WaitForExit()
                ' After the time limit it returns an empty string. With 0 seconds it makes exactly
                ' one search.
                If found <> "" OrElse sw.Elapsed.TotalSeconds >= seconds Then Return found
            End Using
            Thread.Sleep(20)
        Loop
    End Function

    Private Sub Key(ByVal window As String, ByVal keys As String)
        Run("xdotool", "key --window " & window & " " & keys).WaitForExit()
    End Sub

    Private Sub TypeAndReturn(ByVal window As String, ByVal text As String)
        Run("xdotool", "type --window " & window & " " & text).WaitForExit()
        Key(window, "Return")
    End Sub

    Private Sub MakeDatabase()
        Sqlite(File.ReadAllText(work & "ci-oof.sql"))
    End Sub

    ' A version 4 configuration in the program's own version 4 layout: English, no INIVersion.
    Private Sub WriteVersion4Config()
        INI_StartUpLanguage = "en-US"
        INI_DatabasePath = String.Empty
        INI_SQLConnection = String.Empty
        INI_ADController = "127.0.0.1"
        ' XMLWriter writes the module fields just set, in the version 4 layout.
        XMLWriter(work & "ci-oof.xml")
    End Sub

    Private Shared Function CheckUserView(ByVal name As String) As Boolean
        ' CheckUserView is private and shared in EntryPoint, so it is reached through reflection.
        Return CBool(GetType(EntryPoint).GetMethod("CheckUserView", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {name}))
    End Function

    Private Shared Function ReadShared(ByVal file As String) As String
        ' ReadWrite sharing allows the open while the program keeps writing.
        Using r As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return r.ReadToEnd()
        End Using
    End Function

    Private Function Sqlite(ByVal sql As String) As String
        Dim start As New ProcessStartInfo("sqlite3", """" & work & "ci-oof.mdb""") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using shell As Process = Process.Start(start)
            ' Closing stdin ends sqlite3's input. Output is read before WaitForExit so that a full
            ' pipe cannot deadlock.
            shell.StandardInput.Write(sql)
            shell.StandardInput.Close()
            Dim output As String = shell.StandardOutput.ReadToEnd()
            shell.WaitForExit()
            Return output
        End Using
    End Function

End Class
