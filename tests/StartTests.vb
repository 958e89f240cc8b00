Imports System.Diagnostics
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports Update4to5

' Issue 3: the start of Update4to5 (EntryPoint.Main): configuration, database, login, switches.
' The end-to-end jobs run the built exe from a folder of its own (its configuration, database,
' backup and log land there; HOME there keeps Mono's registry apart) on an X server of its own.
Public Class StartTests
    Implements IDisposable

    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), "start-" & Guid.NewGuid().ToString("N")) & "/"
    Private ReadOnly xvfb As Process
    Private ReadOnly display As String
    Private ReadOnly started As New List(Of Process)
    Private ReadOnly messages As New List(Of String)

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(root, "002_Update4to5"))
            root = Path.GetDirectoryName(root)
        Loop
        Directory.CreateDirectory(work)
        For Each f As String In Directory.GetFiles(Path.Combine(root, "out"))
            File.Copy(f, work & Path.GetFileName(f))
        Next
        File.Copy(Path.Combine(root, "002_Update4to5", "src", "ci-oof.sql"), work & "ci-oof.sql")
        xvfb = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1024x768x24") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        display = ":" & xvfb.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In started
            If Not p.HasExited Then p.Kill()
            p.WaitForExit()
        Next
        xvfb.Kill()
        Directory.Delete(work, True)
    End Sub

    <Fact>
    Public Sub NoDatabase_WritesVersion5Config_ShowsNotFound_Ends()
        Using p = StartProgram("")
            Dim box As String = WaitWindow("^Fehler$")
            Assert.NotEmpty(box)
            Assert.Contains("INIVersion=""5""", File.ReadAllText(work & "ci-oof.xml"))
            Assert.NotEmpty(WaitWindow("Datenbank wurde nicht gefunden!"))
            Key(box, "Return")
            Assert.True(p.WaitForExit(30000))
        End Using
    End Sub

    <Fact>
    Public Sub Version4ConfigAndDatabase_BackupOnce_English_Lifted_SplashShows()
        MakeDatabase()
        WriteVersion4Config()
        Dim version4 As String = File.ReadAllText(work & "ci-oof.xml")

        Using p = StartProgram("/admin:admin")
            Assert.NotEmpty(WaitWindow("^Bitte warten...$"))
            Assert.NotEmpty(WaitWindow("^CI-OoF Update 4 -> 5$"))
        End Using
        Assert.Equal(version4, File.ReadAllText(work & "ci-oof-backup.xml"))
        Dim stored() As String = Sqlite("SELECT dbVersion, Adminpass, [PassWord] FROM Preferences WHERE id=1;").Trim().Split("|"c)
        Assert.Equal("30", stored(0))
        Assert.Equal("admin", New CryptEncrypt().PassWord_EnCrypt(stored(1)))
        Assert.Equal("Admin#2024", New CryptEncrypt().PassWord_EnCrypt(stored(2)))

        File.WriteAllText(work & "ci-oof-backup.xml", "kept")
        Using p = StartProgram("/admin:admin")
            Assert.NotEmpty(WaitWindow("^CI-OoF Update 4 -> 5$"))
        End Using
        Assert.Equal("kept", File.ReadAllText(work & "ci-oof-backup.xml"))
    End Sub

    <Fact>
    Public Sub Login_AdminOpensUpdateWindow_WrongPasswordWarnsAndStays_CancelEnds()
        MakeDatabase()
        WriteVersion4Config()

        Using p = StartProgram("")
            Dim login As String = WaitWindow("^Login --- CI-OoF Update 4 -> 5$")
            Assert.NotEmpty(login)
            TypeInto(login, "Tab", "wrong")
            Dim box As String = WaitWindow("^Login failed$")
            Assert.NotEmpty(box)
            Assert.NotEmpty(WaitWindow("^Wrong username or password.$"))
            Key(box, "Return")
            TypeInto(login, "", "admin")
            Assert.NotEmpty(WaitWindow("^CI-OoF Update 4 -> 5$"))
        End Using

        Using p = StartProgram("")
            Key(WaitWindow("^Login --- CI-OoF Update 4 -> 5$"), "Escape")
            Assert.True(p.WaitForExit(30000))
        End Using
    End Sub

    <Fact>
    Public Sub Switches_AdminSkipsLogin_LogGoesToFolder_ViewLoadsUserOptions()
        MakeDatabase()
        WriteVersion4Config()
        Dim logs As String = work & "logs/"
        Directory.CreateDirectory(logs)

        Using p = StartProgram("/admin:admin /log:" & logs)
            Assert.NotEmpty(WaitWindow("^CI-OoF Update 4 -> 5$"))
            Assert.Empty(WaitWindow("^Login --- ", 0))
        End Using
        Assert.Contains("*** Application started ***", ReadShared(logs & Format(Now(), "ddMMyyyy") & "_debug.log"))

        Using p = StartProgram("/admin:nimda")
            Assert.NotEmpty(WaitWindow("^Login --- CI-OoF Update 4 -> 5$"))
        End Using

        ' /view: hands the name to CheckUserView, which loads that Users row's options.
        Sqlite("INSERT INTO Users (UserName, Language, ShowFwdPnl, ShowDateBtn, ShowHideGrpMnu, ShowOnlyThisGrp) VALUES ('aberg', 'en', 0, 1, 1, 'Sales Team');")
        Dim conStr As String = "Data Source=" & work & "ci-oof.mdb;Provider=Microsoft.Jet.OLEDB.4.0;"
        OofDb.ConnectDb(conStr)
        connProvider = New AccessDBConnectionProvider(conStr)
        bnViewShowFwdPnl = True
        Assert.True(CheckUserView("aberg"))
        Assert.Equal({"en", "False", "True", "True", "Sales Team"},
                     {strLoggedInUserLanguage, CStr(bnViewShowFwdPnl), CStr(bnViewShowDateBtn), CStr(bnViewShowHideGrpMnu), StrShowOnlyThisGrp})
        Assert.False(CheckUserView("nobody"))
        Assert.Equal("Sales Team", StrShowOnlyThisGrp)
    End Sub

    ' Switches match in any case and keep their value's case; a value the switch cannot take
    ' ends the start (with the error shown, or for /setstate: silently).
    <Fact>
    Public Sub SwitchParsing_AnyCase_ValuesKeepCase_BadValuesEnd()
        MakeDatabase()
        WriteVersion4Config()

        Using p = StartProgram("/ADMIN:admin")
            Assert.NotEmpty(WaitWindow("^CI-OoF Update 4 -> 5$"))
        End Using
        Using p = StartProgram("/admin:ADMIN")
            Assert.NotEmpty(WaitWindow("^Login --- "))
        End Using
        For Each bad As String In {"/port:80x", "/sdate:1.2.2024"}
            Using p = StartProgram("/admin:admin " & bad)
                Key(WaitWindow("^$"), "Return")
                Assert.True(p.WaitForExit(30000), bad)
            End Using
        Next
        Using p = StartProgram("/admin:admin /setstate:maybe")
            Assert.True(p.WaitForExit(30000))
        End Using
    End Sub

    <Fact>
    Public Sub CryptEncrypt_RoundTrips_RandomIV_EmptyStaysEmpty_PlainTextThrows()
        Dim crypt As New CryptEncrypt
        For Each value As String In {"admin", "Admin#2024", "Kennwort ÄÖÜß €", New String("x"c, 100)}
            Dim once As String = crypt.PassWord_Crypt(value)
            Assert.NotEqual(value, once)
            Assert.NotEqual(once, crypt.PassWord_Crypt(value))
            Assert.Equal(value, crypt.PassWord_EnCrypt(once))
        Next
        Assert.Equal("", crypt.PassWord_Crypt(""))
        Assert.Equal("", crypt.PassWord_EnCrypt(Nothing))
        Assert.ThrowsAny(Of Exception)(Function() crypt.PassWord_EnCrypt("admin"))
        Assert.ThrowsAny(Of Exception)(Function() crypt.PassWord_EnCrypt("YWRtaW4="))
    End Sub

    Private Function StartProgram(ByVal args As String) As Process
        Dim p As Process = Run("mono", work & "Update4to5.exe " & args)
        started.Add(p)
        Return p
    End Function

    Private Function Run(ByVal file As String, ByVal args As String) As Process
        Dim psi As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("DISPLAY") = display
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("HOME") = work
        Return Process.Start(psi)
    End Function

    ' The id of the first window (Mono names each control's window by its text) matching the
    ' pattern; empty when none comes within the given seconds.
    Private Function WaitWindow(ByVal pattern As String, Optional ByVal seconds As Integer = 30) As String
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            Using p = Run("xdotool", "search --name """ & pattern & """")
                Dim found As String = p.StandardOutput.ReadToEnd().Split(CChar(vbLf))(0).Trim()
                p.WaitForExit()
                If found <> "" OrElse sw.Elapsed.TotalSeconds >= seconds Then Return found
            End Using
            Thread.Sleep(20)
        Loop
    End Function

    Private Sub Key(ByVal window As String, ByVal keys As String)
        Run("xdotool", "key --window " & window & " " & keys).WaitForExit()
    End Sub

    ' Moves on with the keys given, then types the text and presses Return (the login's OK).
    Private Sub TypeInto(ByVal window As String, ByVal keys As String, ByVal text As String)
        If keys <> "" Then Key(window, keys)
        Run("xdotool", "key --window " & window & " ctrl+a").WaitForExit()
        Run("xdotool", "type --window " & window & " " & text).WaitForExit()
        Key(window, "Return")
    End Sub

    Private Sub MakeDatabase()
        Sqlite(File.ReadAllText(work & "ci-oof.sql"))
    End Sub

    ' A version 4 configuration as the program's own version 4 writer lays it out: English, no INIVersion.
    Private Sub WriteVersion4Config()
        INI_StartUpLanguage = "en-US"
        INI_DatabasePath = String.Empty
        INI_SQLConnection = String.Empty
        INI_ADController = "127.0.0.1"
        With cSettings
            .User = "Administrator"
            .Password = "Admin#2024"
            .Domain = "example.test"
        End With
        XMLWriter(work & "ci-oof.xml")
    End Sub

    Private Shared Function CheckUserView(ByVal name As String) As Boolean
        Return CBool(GetType(EntryPoint).GetMethod("CheckUserView", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {name}))
    End Function

    Private Shared Function ReadShared(ByVal file As String) As String
        Using r As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return r.ReadToEnd()
        End Using
    End Function

    Private Function Sqlite(ByVal sql As String) As String
        Dim start As New ProcessStartInfo("sqlite3", """" & work & "ci-oof.mdb""") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using shell As Process = Process.Start(start)
            shell.StandardInput.Write(sql)
            shell.StandardInput.Close()
            Dim output As String = shell.StandardOutput.ReadToEnd()
            shell.WaitForExit()
            Return output
        End Using
    End Function

End Class
