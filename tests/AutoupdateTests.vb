Imports System.Diagnostics
Imports System.Threading

' Runs the built autoupdate.exe (part 001) as a user would. Each test copies the exe into a folder of its own
' (so Autoupdate.txt and the written config touch nothing else) and gives it an X server of its own (so the keys
' the test sends reach this program only).
Public Class AutoupdateTests
    Implements IDisposable

    Private ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "autoupdate-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Xvfb As Process
    Private ReadOnly Display As String

    Public Sub New()
        Dim root As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        Do Until Directory.Exists(Path.Combine(root, "001_autoupdate"))
            root = Path.GetDirectoryName(root)
        Loop
        Directory.CreateDirectory(Work)
        File.Copy(Path.Combine(root, "out", "autoupdate.exe"), Path.Combine(Work, "autoupdate.exe"))
        Xvfb = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1024x768x24") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Display = ":" & Xvfb.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Xvfb.Kill()
        Directory.Delete(Work, True)
    End Sub

    Private Function Run(file As String, args As String) As Process
        Dim psi As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("DISPLAY") = Display
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(psi)
    End Function

    Private Function StartAutoupdate(args As String) As Process
        Return Run("mono", Path.Combine(Work, "autoupdate.exe") & " " & args)
    End Function

    ' The id of the first window (Mono gives every control one, named by its text) matching the pattern;
    ' empty when none comes within 30 seconds.
    ' A search is repeated, as xdotool gives up when a window goes away while it searches.
    Private Function WaitWindow(pattern As String) As String
        Dim watch = Stopwatch.StartNew()
        Do
            Using p = Run("xdotool", "search --name """ & pattern & """")
                Dim found = p.StandardOutput.ReadToEnd().Split(CChar(vbLf))(0).Trim()
                p.WaitForExit()
                If found <> "" OrElse watch.Elapsed.TotalSeconds > 30 Then Return found
            End Using
            Threading.Thread.Sleep(100)
        Loop
    End Function

    Private Sub PressReturn(window As String)
        Run("xdotool", "key --window " & window & " Return").WaitForExit()
    End Sub

    <Fact>
    Public Sub CopiesFolderStartsAppAndWritesConfig()
        Dim src = Path.Combine(Work, "from"), dst = Path.Combine(Work, "to"), app = Path.Combine(Work, "app.sh")
        Directory.CreateDirectory(Path.Combine(src, "sub"))
        Directory.CreateDirectory(dst)
        File.WriteAllText(Path.Combine(src, "a.txt"), "new")
        File.WriteAllText(Path.Combine(src, "b.dll"), "b")
        File.WriteAllText(Path.Combine(src, "sub", "c.txt"), "c")
        File.WriteAllText(Path.Combine(dst, "a.txt"), "old")
        File.WriteAllText(app, "#!/bin/sh" & vbLf & "touch " & app & ".started" & vbLf)
        Run("chmod", "+x " & app).WaitForExit()
        File.WriteAllText(Path.Combine(Work, "Autoupdate.txt"), "1")

        Using p = StartAutoupdate(src & " " & dst & " " & app)
            Assert.NotEmpty(WaitWindow("^" & src & "$"))
            Assert.True(p.WaitForExit(30000))
        End Using

        Assert.Equal("new", File.ReadAllText(Path.Combine(dst, "a.txt")))
        Assert.Equal("b", File.ReadAllText(Path.Combine(dst, "b.dll")))
        Assert.Equal("c", File.ReadAllText(Path.Combine(dst, "sub", "c.txt")))
        Assert.True(SpinWait.SpinUntil(Function() File.Exists(app & ".started"), 5000))
        Assert.Contains("<supportedRuntime", File.ReadAllText(Path.Combine(Work, "autoupdate.exe.config")))
    End Sub

    <Fact>
    Public Sub ShowsUsageAndLogsMistakes()
        ' No arguments, or FROM alone: the usage message; the program ends when it is closed.
        For Each args In {"", Work}
            Using p = StartAutoupdate(args)
                PressReturn(WaitWindow("^Acme Updater - ERROR"))
                Assert.True(p.WaitForExit(10000))
            End Using
        Next

        ' FROM missing, Autoupdate.txt not a number, APP missing.
        Dim dst = Path.Combine(Work, "to")
        Directory.CreateDirectory(dst)
        File.WriteAllText(Path.Combine(Work, "Autoupdate.txt"), "x")
        Dim watch = Stopwatch.StartNew()
        Using p = StartAutoupdate(Path.Combine(Work, "missing") & " " & dst & " " & Path.Combine(Work, "app.sh"))
            Assert.NotEmpty(WaitWindow("^1 Error"))
            Dim box = WaitWindow("^Fehler$")
            Assert.True(watch.Elapsed.TotalSeconds >= 9, "the default delay is used")
            PressReturn(box)
            Assert.NotEmpty(WaitWindow("^2 Error"))
            p.Kill()
        End Using
        Assert.Empty(Directory.GetFileSystemEntries(dst))
    End Sub

End Class
