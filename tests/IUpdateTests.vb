Imports System.Diagnostics
Imports System.Drawing
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports Update4to5

' The internet update window against the download server stand-in
' (stubs/DownloadServer), reached through the window's own proxy fields.
Public Class IUpdateTests
    Implements IDisposable

    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), "iupdate-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly served As String = Path.Combine(work, "served")
    Private ReadOnly dbFolder As String = Path.Combine(work, "db") & "/"
    Private ReadOnly servers As New List(Of Process)
    Private ReadOnly messages As New List(Of String)
    Private failure As Exception
    Private Shared ReadOnly binFolder As String = Path.GetDirectoryName(GetType(IUpdateTests).Assembly.Location)

    Public Sub New()
        Directory.CreateDirectory(served)
        Directory.CreateDirectory(dbFolder)
        INI_StartUpLanguage = "en-US"
        DBPath = dbFolder
        ' The window reads the date with the culture's layout; the settings' default is day.month.year.
        cSettings.INI_MaintenanceDate = Today.ToString("yyyy-MM-dd")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each server As Process In servers
            server.Kill()
            server.WaitForExit()
        Next
        Directory.Delete(work, True)
    End Sub

    <Fact>
    Public Sub Window_ShowsSupportUntil_GreenWhileAhead_RedWhenPast()
        cSettings.INI_Username = "Test User"
        cSettings.INI_MaintenanceDate = Today.AddYears(-2).ToString("yyyy-MM-dd")
        OnUiThread(
            Sub()
                cSettings.INI_MaintenanceDuration = 3
                Using f As New IUpdate
                    f.Show()
                    Assert.Equal("Registered for: Test User", f.lblUserInfo.Text)
                    Assert.Equal("Support until: " & String.Format("{0:d}", Today.AddYears(1)), f.lblSupportInfo.Text)
                    Assert.Equal(Color.DarkGreen, f.lblSupportInfo.ForeColor)
                End Using
                cSettings.INI_MaintenanceDuration = 1
                Using f As New IUpdate
                    f.Show()
                    Assert.Equal(Color.DarkRed, f.lblSupportInfo.ForeColor)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub Check_SavesVersion_NewerEnablesDownload_OlderIsUpToDate()
        ' Application.ProductVersion is the entry assembly's, and the test host's is no number;
        ' in a domain of its own there is no entry assembly and it is Update4to5's (1.0.0).
        Dim domain As AppDomain = AppDomain.CreateDomain("check", Nothing, New AppDomainSetup With {.ApplicationBase = binFolder})
        Try
            domain.DoCallBack(AddressOf CheckInOwnDomain)
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    Private Shared Sub CheckInOwnDomain()
        Using t As New IUpdateTests()
            t.Check()
        End Using
    End Sub

    Private Sub Check()
        Dim port As Integer = StartServer(0)
        File.WriteAllText(Path.Combine(served, "version4.txt"), "99.0.0.0")
        OnUiThread(
            Sub()
                Using f As IUpdate = ShowWindow(port.ToString())
                    Click(f, f.btnCheck)
                    Assert.Equal("99.0.0.0", File.ReadAllText(dbFolder & "Version5.txt"))
                    Assert.Equal("Internet Version: 99.0.0.0", f.lblversionInternet.Text)
                    Assert.True(f.btnDownload.Enabled)
                    Assert.Empty(messages)
                End Using

                File.WriteAllText(Path.Combine(served, "version4.txt"), "0.0.0.1")
                Using f As IUpdate = ShowWindow(port.ToString())
                    Click(f, f.btnCheck)
                    Assert.Equal({ReturnLanguageString("VersionisUpToDate")}, messages)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub Download_SavesZipWithProgress_ThenZipLicenceRefuses()
        Dim port As Integer = StartServer(0)
        Dim data(200 * 1024 - 1) As Byte
        Call New Random(5).NextBytes(data)
        File.WriteAllBytes(Path.Combine(served, "4-ci-oof-update.zip"), data)
        OnUiThread(
            Sub()
                Using f As IUpdate = ShowWindow(port.ToString())
                    Dim loadTexts As New List(Of String)
                    Dim speedTexts As New List(Of String)
                    AddHandler f.Label4.TextChanged, Sub() loadTexts.Add(f.Label4.Text)
                    AddHandler f.Label2.TextChanged, Sub() speedTexts.Add(f.Label2.Text)
                    f.btnDownload.Enabled = True
                    Click(f, f.btnDownload)

                    Assert.Equal(data, File.ReadAllBytes(dbFolder & "ci-oof-update.zip"))
                    Dim loads As List(Of String) = loadTexts.Where(Function(s) s.StartsWith("Load ")).Distinct().ToList()
                    Assert.True(loads.Count > 2, String.Join(" | ", loads))
                    Assert.StartsWith("Load 200 KB of 200 KB", loads.Last())
                    Assert.Contains(speedTexts, Function(s) s.Contains("KB/s") AndAlso s.EndsWith("200 KB"))
                    ' The licence check of the zip component refuses: the job ends before unzipping.
                    Assert.Equal({"Init of ZIP-Modul failed!"}, messages)
                    Assert.False(Directory.Exists(dbFolder & "Update"))
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub Cancel_DuringDownload_DeletesPartialFile()
        Dim port As Integer = StartServer(20)
        File.WriteAllBytes(Path.Combine(served, "4-ci-oof-update.zip"), New Byte(1024 * 1024 - 1) {})
        OnUiThread(
            Sub()
                Using f As IUpdate = ShowWindow(port.ToString())
                    f.btnDownload.Enabled = True
                    Press(f.btnDownload)
                    PumpUntil(Function() f.Label4.Text.StartsWith("Load "))
                    Click(f, f.btnCancel)
                    Assert.Equal({"Download aborted"}, messages)
                    Assert.False(File.Exists(dbFolder & "ci-oof-update.zip"))
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub Download_NoProxyOrPortNotANumber_ShowsDownloadError()
        Dim expected As String() = {ReturnLanguageString("DownloadErrorOccured") & vbCrLf & ReturnLanguageString("DownloadFileNotExist") & vbCrLf & ReturnLanguageString("DownloadServerError"), "Download aborted"}
        OnUiThread(
            Sub()
                Using f As IUpdate = ShowWindow("80x")
                    f.chkUseProxy.Checked = False
                    f.btnDownload.Enabled = True
                    Click(f, f.btnDownload)
                    Assert.Equal(expected, messages)
                End Using

                messages.Clear()
                Using f As IUpdate = ShowWindow("80x")
                    f.btnDownload.Enabled = True
                    Click(f, f.btnDownload)
                    Assert.Equal(expected, messages)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub ZipUnzip_UnpacksIntoUpdate_AndAutoupdateCopiesIntoInstallation()
        MakeProgramFolder(True)
        Dim install As String = Path.Combine(work, "install")
        Directory.CreateDirectory(install)
        INI_PathToServerExecutable = install & "/ci-oof.exe"
        MakeZip(dbFolder & "ci-oof-update.zip")
        File.WriteAllText(dbFolder & "Version5.txt", "99.0.0.0")
        ' autoupdate joins its paths with backslashes: it runs as the program does, with Mono's path mapping.
        Environment.SetEnvironmentVariable("MONO_IOMAP", "all")
        OnUiThread(
            Sub()
                Using f As IUpdate = ShowWindow("")
                    f.Zip_Unzip()
                End Using
            End Sub)

        Assert.Equal({ReturnLanguageString("UpdateAfterRestart")}, messages)
        Assert.Equal("new readme", File.ReadAllText(dbFolder & "Update/readme.txt"))
        Assert.False(File.Exists(dbFolder & "Version5.txt"))
        ' autoupdate.exe "<Update folder>" "<installation folder>" copies the files, then waits on its own message box.
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until File.Exists(Path.Combine(install, "lang", "de.txt")) OrElse sw.Elapsed.TotalSeconds > 60
            Thread.Sleep(200)
        Loop
        EndAutoupdate(dbFolder & "Update")
        Assert.Equal("new readme", File.ReadAllText(Path.Combine(install, "readme.txt")))
        Assert.Equal("deutsch", File.ReadAllText(Path.Combine(install, "lang", "de.txt")))
    End Sub

    <Fact>
    Public Sub ZipUnzip_NotAZip_OrNoAutoupdate_ShowsError()
        MakeProgramFolder(False)
        INI_PathToServerExecutable = Path.Combine(work, "install") & "/ci-oof.exe"
        File.WriteAllText(dbFolder & "ci-oof-update.zip", "not a zip")
        OnUiThread(
            Sub()
                Using f As IUpdate = ShowWindow("")
                    f.Zip_Unzip()
                End Using
                Assert.Equal({ReturnLanguageString("NotAZipFile") & " " & dbFolder & "ci-oof-update.zip"}, messages)

                messages.Clear()
                MakeZip(dbFolder & "ci-oof-update.zip")
                Using f As IUpdate = ShowWindow("")
                    f.Zip_Unzip()
                End Using
                Assert.Equal({ReturnLanguageString("UpdateAfterRestart"), ReturnLanguageString("FileNotFound") & " " & PathForOpen & "autoupdate.exe"}, messages)
            End Sub)
    End Sub

    ' Starts the download server on a free port, serving the test's folder; delayMs slows it down.
    Private Function StartServer(ByVal delayMs As Integer) As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim exe As String = Path.Combine(binFolder, "DownloadServer.exe")
        Dim info As New ProcessStartInfo(exe, """" & served & """ " & port & " " & delayMs) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        servers.Add(Process.Start(info))
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            Try
                Using c As New TcpClient("127.0.0.1", port)
                End Using
                Return port
            Catch ex As SocketException
                If sw.Elapsed.TotalSeconds > 20 Then Throw
                Thread.Sleep(100)
            End Try
        Loop
    End Function

    ' The update window with the proxy fields pointing at this machine.
    Private Function ShowWindow(ByVal proxyPort As String) As IUpdate
        Dim f As New IUpdate
        AddHandler f.BackgroundWorker1.RunWorkerCompleted, Sub(o, e) If e.Error IsNot Nothing Then Fail(e.Error)
        f.Show()
        f.chkUseProxy.Checked = True
        f.txtProxyAddress.Text = "127.0.0.1"
        f.txtProxyPort.Text = proxyPort
        Return f
    End Function

    ' Clicks the button. Mono's WinForms context hands the worker's end to the first UI thread
    ' of the process, so the end is handed to the thread pool instead.
    Private Shared Sub Press(ByVal button As Control)
        SynchronizationContext.SetSynchronizationContext(New SynchronizationContext())
        CType(button, Button).PerformClick()
    End Sub

    ' Clicks the button and waits until the download it started has ended.
    Private Shared Sub Click(ByVal f As IUpdate, ByVal button As Control)
        Press(button)
        PumpUntil(Function() Not f.BackgroundWorker1.IsBusy)
    End Sub

    Private Shared Sub PumpUntil(ByVal done As Func(Of Boolean))
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until done()
            If sw.Elapsed.TotalSeconds > 60 Then Throw New TimeoutException()
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ' Runs body on a UI thread of its own. Every message box shown meanwhile (from any thread) is
    ' recorded in messages and closed, as a user pressing OK, by a watcher thread (a WinForms
    ' timer stops ticking under Mono once a box of a worker thread was closed). An exception the
    ' window swallows (in Load, in the download worker) fails the test.
    Private Sub OnUiThread(ByVal body As Action)
        Dim done As Boolean = False
        Dim watcher As New Thread(
            Sub()
                Dim seen As New HashSet(Of Form)
                Do Until done
                    CloseMessageBoxes(seen)
                    Thread.Sleep(50)
                Loop
            End Sub)
        Dim t As New Thread(
            Sub()
                AddHandler Application.ThreadException, Sub(o, e) Fail(e.Exception)
                Try
                    body()
                Catch ex As Exception
                    Fail(ex)
                End Try
            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        watcher.Start()
        t.Start()
        t.Join()
        done = True
        watcher.Join()
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    Private Sub Fail(ByVal ex As Exception)
        If failure Is Nothing Then failure = ex
    End Sub

    ' Mono's message box is a form of its own keeping its text in msgbox_text. It is closed on its
    ' own thread once it has a window.
    Private Sub CloseMessageBoxes(ByVal seen As HashSet(Of Form))
        Dim forms As List(Of Form)
        Try
            forms = Application.OpenForms.Cast(Of Form)().ToList()
        Catch ex As InvalidOperationException
            Return ' changed while read: next round
        End Try
        For Each box As Form In forms
            If box.GetType().Name = "MessageBoxForm" AndAlso box.IsHandleCreated AndAlso seen.Add(box) Then
                messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                box.BeginInvoke(New MethodInvoker(AddressOf box.Close))
            End If
        Next
    End Sub

    ' A program folder for PathForOpen, with or without autoupdate.exe (made to skip its wait).
    Private Sub MakeProgramFolder(ByVal withAutoupdate As Boolean)
        Dim program As String = Path.Combine(work, "program") & "/"
        Directory.CreateDirectory(program)
        If withAutoupdate Then
            File.Copy(Path.Combine(binFolder, "autoupdate.exe"), program & "autoupdate.exe")
            File.WriteAllText(program & "Autoupdate.txt", "-1")
        End If
        PathForOpen = program
    End Sub

    Private Shared Sub MakeZip(ByVal zipPath As String)
        Using archive As New ZipArchive(File.Create(zipPath), ZipArchiveMode.Create)
            For Each entry As String() In {New String() {"readme.txt", "new readme"}, New String() {"lang/de.txt", "deutsch"}}
                Using w As New StreamWriter(archive.CreateEntry(entry(0)).Open())
                    w.Write(entry(1))
                End Using
            Next
        End Using
    End Sub

    ' autoupdate stays open on its closing message box: end the one started for this test's folder.
    Private Shared Sub EndAutoupdate(ByVal fromFolder As String)
        For Each proc As String In Directory.GetDirectories("/proc")
            Dim pid As Integer
            If Integer.TryParse(Path.GetFileName(proc), pid) Then
                Try
                    If File.ReadAllText(proc & "/cmdline").Contains(fromFolder) Then Process.GetProcessById(pid).Kill()
                Catch ex As Exception
                End Try
            End If
        Next
    End Sub

End Class
