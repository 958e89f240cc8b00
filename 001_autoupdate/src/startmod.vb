' Runs a command-line driven update. It writes a default config file next to itself if one is
' absent, reads the source folder, the target folder and an optional program to launch from the
' arguments, and shows them on a MainForm. It then waits through a configurable countdown and
' copies the source tree over the target. WriteToTBLog records progress and errors in the shared
' ErrorCount and ErrorStrings and drops every message while mf is Nothing, so the form must be
' created first. Finally it starts the given program or asks the user to restart, pausing 30
' seconds before closing if any error was logged.
Imports System.IO
Imports System.IO.Directory
Imports System.Reflection
Imports Microsoft.VisualBasic


Module startmod
    Private mf As MainForm
    Private PathFrom As String = String.Empty
    Private PathTo As String = String.Empty
    ''' <summary>
    ''' Holds every logged message that starts with "error" (case-insensitive), kept in step with
    ''' ErrorCount.
    ''' </summary>
    Public Property ErrorStrings As New List(Of String)
    Private ErrorCount As Integer = 0

    Public Sub main()
        Dim cargs() = System.Environment.GetCommandLineArgs()
        Dim PathAutoUpdate As String = Application.StartupPath
        Try
            ' A failure to write the config, for example in a read-only folder, is swallowed so
            ' the update still goes ahead.
            If File.Exists(Path.Combine(PathAutoUpdate, "autoupdate.exe.config")) = False Then
                File.WriteAllText(Path.Combine(PathAutoUpdate, "autoupdate.exe.config"), My.Resources._autoupdate_exe)
            End If
        Catch ex As Exception
        End Try


        ' Index 0 is the executable path, so source and target need at least three entries; a
        ' fourth entry names the program to start afterwards.
        If cargs.Length < 3 Then
            MessageBox.Show("Parameter ertwaret: von, nach [,zu startende Anwendung]" & Environment.NewLine & Environment.NewLine & "In der Datei autoupdate.txt kann der Wert für Delay erhöht werden. Standard = 10 sec", "Acme Updater - ERROR - Build: " & My.Application.Info.Version.ToString, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            Dim Startanwendung As String = String.Empty

            If cargs.Length = 4 Then
                Startanwendung = cargs(3)
            End If

            Try
                PathFrom = cargs(1)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Exit Sub
            End Try

            Try
                PathTo = cargs(2)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Exit Sub
            End Try

            mf = New MainForm
            mf.Show()

            mf.Label6.Text = "Version: " & Application.ProductVersion.ToString
            mf.Label4.Text = PathFrom
            mf.Label5.Text = PathTo
            Application.DoEvents()

            Dim ok As Boolean = True

            ' A missing folder is marked red but the countdown still runs; ok = False only skips
            ' the copy.
            If Directory.Exists(PathFrom) = False Then
                ok = False
                mf.Label4.BackColor = Color.Red
                Application.DoEvents()
            End If
            Application.DoEvents()
            If Directory.Exists(PathTo) = False Then
                ok = False
                mf.Label5.BackColor = Color.Red
                Application.DoEvents()
            End If
            Application.DoEvents()

            'delay
            Dim s As String = Application.StartupPath
            If s.EndsWith("\") = False Then s = s & "\"
            Dim fi As String = s & "Autoupdate.txt"
            'default 9 restliche 1 sekunde für die kopieraktion
            Dim i As Integer = 9
            ' The file content must convert with CInt: "10" gives i = 10, while text like "ten" is
            ' logged as an error and falls back to 9.
            If File.Exists(fi) Then
                Dim t As String = File.ReadAllText(fi)
                Try
                    i = CInt(t)
                Catch ex As Exception
                    WriteToTBLog("ERROR in ConfigFile (" & fi & "):" & ex.Message)
                    i = 9
                End Try
            End If

            mf.ProgressBar1.Minimum = 0
            ' The loop below runs i + 1 times, once per second, so the bar fills exactly: i = 9
            ' gives ten one-second steps up to Maximum 10.
            mf.ProgressBar1.Maximum = i + 1

            For t = i To 0 Step -1
                mf.ProgressBar1.Value += 1
                Delay(1)
            Next

            ' Marquee shows activity during the copy, which reports no measurable progress.
            mf.ProgressBar1.Style = ProgressBarStyle.Marquee

            If ok = True Then
                CopyFolder(PathFrom, PathTo)
            End If

            If cargs.Length = 4 Then
                Startanwendung = cargs(3)
                If File.Exists(Startanwendung) Then
                    ' Shell is called with Wait = False, so the updater closes without waiting for
                    ' the started program.
                    Dim Pid = Shell(Startanwendung, AppWinStyle.NormalFocus, False)
                    ' The 30-second pause leaves the error log visible before the form closes.
                    If ErrorCount > 0 Then Delay(30)
                    mf.Close()
                Else
                    MessageBox.Show("Datei: " & Startanwendung & " nicht gefunden.", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    WriteToTBLog("ERROR: File | Datei: " & Startanwendung & " not found | nicht gefunden")
                    If ErrorCount > 0 Then Delay(30)
                    mf.Close()
                End If
            Else
                MessageBox.Show("Ihre Software wurde aktualisiert. Starten Sie diese neu.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information)
                If ErrorCount > 0 Then Delay(30)
                mf.Close()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only messages beginning with "error" raise the count and reveal the error label, icon and
    ''' close button; other lines are just appended to the log.
    ''' </summary>
    Private Sub WriteToTBLog(ByVal s As String)
        If mf IsNot Nothing Then
            If s.ToLower.StartsWith("error") Then
                ErrorCount += 1
                ErrorStrings.Add(s)
            End If
            mf.tbLog.Text &= s & Environment.NewLine
            If ErrorCount > 0 Then
                mf.lblErrors.Text = ErrorCount & " Error(s)   |   " & ErrorCount & " Fehler"
                mf.pbError.Visible = True
                mf.btnClose.Visible = True
            End If
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' OverWrite affects only the top-level call, because recursive calls always pass True.
    ''' </summary>
    Private Sub CopyFolder(ByVal Path As String, ByVal NewPath As String, Optional ByVal OverWrite As Boolean = True)

        'make sure new path exists -  if not, create it

        If Not Exists(NewPath) Then

            CreateDirectory(NewPath)

        End If

        Dim _Files_ As String() = GetFiles(Path)

        Dim _Folders_ As String() = GetDirectories(Path)


        Dim cnt As Integer = 0

        For _Each_ = 0 To _Files_.Length - 1

            Try

                ' An existing target file is deleted first, because File.Copy without an overwrite
                ' flag throws when the destination exists.
                If OverWrite = True Then

                    ' The file name is the last segment after splitting on a backslash or a slash. For
                    ' example, "C:\a\b.dll" or "/a/b.dll" gives "b.dll".
                    If File.Exists(NewPath & "\" & _Files_(_Each_).ToString.Split(CChar("\"), "/")(_Files_(_Each_).ToString.Split(CChar("\"), "/").Length - 1)) Then

                        File.Delete(NewPath & "\" & _Files_(_Each_).ToString.Split(CChar("\"), "/")(_Files_(_Each_).ToString.Split(CChar("\"), "/").Length - 1))

                    End If

                End If

                File.Copy(_Files_(_Each_).ToString, NewPath & "\" & _Files_(_Each_).ToString.Split(CChar("\"), "/")(_Files_(_Each_).ToString.Split(CChar("\"), "/").Length - 1))

                ' cnt counts only successful copies; a failed file is logged and the loop moves
                ' on.
                cnt += 1

            Catch ex As Exception

                WriteToTBLog("ERROR:" & ex.Message)

            End Try

        Next

        'recursively run the sub within itself

        For _Each_ = 0 To _Folders_.Length - 1

            Try

                ' Skipping a subfolder equal to NewPath prevents endless recursion when the target
                ' lies directly inside the source.
                If _Folders_(_Each_) <> NewPath Then

                    CopyFolder(_Folders_(_Each_), NewPath & "\" & _Folders_(_Each_).ToString.Split(CChar("\"), "/")(_Folders_(_Each_).ToString.Split(CChar("\"), "/").Length - 1), True)

                End If

            Catch ex As Exception

                WriteToTBLog("ERROR:" & ex.Message)

            End Try

        Next

        ' Gives a line such as "C:\app\bin (12)", which does not start with "error" and so is not
        ' counted as one.
        WriteToTBLog(NewPath & " (" & cnt & ")")

    End Sub

    ''' <summary>
    ''' Busy-waits while calling DoEvents so the form keeps repainting and responding, then returns
    ''' the argument unchanged; with 0 seconds the loop body still runs once.
    ''' </summary>
    Public Function Delay(ByVal seconds As Integer) As Integer
        Dim start As New DateTime()
        Dim instant As DateTime
        Dim interval As TimeSpan
        start = DateTime.Now
        Do
            Application.DoEvents()
            instant = DateTime.Now
            interval = instant.Subtract(start)
        Loop While interval.TotalSeconds < seconds
        Return seconds
    End Function

End Module
