Imports System.IO

Public Class IUpdate
  Private whereToSave As String
  Private StandardUrlVersion As String = "http://www.vendor.example/fileadmin/downloads/ci-oof/version4.txt"
  Private StandardUrlVersionSaveAs As String = DBPath & "Version5.txt"
  Private StandardUrl As String = "http://www.vendor.example/fileadmin/downloads/ci-oof/4-ci-oof-update.zip"
  Private StandardUrlSaveAs As String = DBPath & "ci-oof-update.zip"

  Private DLComplete As Boolean = False
  Private DLError As Boolean = False

  Delegate Sub ChangeTextsSafe(ByVal length As Long, ByVal position As Long, ByVal percent As Integer, ByVal speed As Double)
  Delegate Sub DownloadCompleteSafe(ByVal cancelled As Boolean)

  Public Sub DownloadComplete(ByVal cancelled As Boolean)
    btnDownload.Enabled = True
    btnCancel.Enabled = False
    If cancelled Then
      Label4.Text = ReturnLanguageString("Cancelled")
      MessageBox.Show(ReturnLanguageString("DownloadAborted"), _
      ReturnLanguageString("Aborted"), MessageBoxButtons.OK, _
      MessageBoxIcon.Information)
    Else
      Label4.Text = ReturnLanguageString("DownloadSuccesfull")

      If txtFileName.Text = StandardUrlVersion Then
        Dim checkReader As StreamReader = File.OpenText(StandardUrlVersionSaveAs)
        Dim checkString As String = checkReader.ReadToEnd
        checkReader.Close()
        lblversionInternet.Text = "Internet Version: " & checkString
        Dim currentversion As Int64 = Convert.ToInt64(Application.ProductVersion.Replace(".", ""))
        Dim internetversion As Int64 = Convert.ToInt64(checkString.Replace(".", ""))
        If internetversion > currentversion Then
          btnDownload.Enabled = True
          btnCancel.Enabled = False
        Else
          btnDownload.Enabled = True
          btnCancel.Enabled = False
          MessageBox.Show(ReturnLanguageString("VersionisUpToDate"), ReturnLanguageString("MsgInformation"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
      ElseIf txtFileName.Text = StandardUrl Then
        If sevZIP_Init("YOUR-SEVZIP-LICENSE-KEY") = False Then
          'Initialize failed!
          MessageBox.Show(ReturnLanguageString("ErrorInitZip"), ReturnLanguageString("MsgError"), MessageBoxButtons.OK, MessageBoxIcon.Error)
          Exit Sub
        End If
        ProgressBar1.Value = 0
        Zip_Unzip()
      End If
    End If
    ProgressBar1.Value = 0
    Label5.Text = ReturnLanguageString("Downloading")
    Label6.Text = ReturnLanguageString("Saveto")
    Label2.Text = ReturnLanguageString("Downloadspeed") & " " + ReturnLanguageString("Filesize")
    Label4.Text = ""
    btnCheck.Enabled = True
  End Sub

  Public Sub Zip_Unzip()
    Dim wZipFile As String
    Dim wPass As String
    Dim wDir As String
    Dim oVerbose As Integer
    Dim Result As Integer
    Dim FileMask As String
    Dim Overwrite As Integer

    wPass = String.Empty
    sevZIP_SetLanguage(1)

    wZipFile = StandardUrlSaveAs
    wDir = DBPath & "Update"

    Dim Pfad As String = INI_PathToServerExecutable.Substring(0, Len(INI_PathToServerExecutable) - 10)

    oVerbose = 2
    Overwrite = 1
    'erst überprüfen ob Datei ok ist
    FileMask = ""
    Result = sevZIP_CheckZipFile(wZipFile, FileMask)
    If Result = 0 Then
      'alle Dateien entpacken
      FileMask = "*.*"
      Result = sevZIP_UnzipEx(wZipFile, wDir, FileMask, Overwrite, wPass, oVerbose, txtstatus.Handle.ToInt32)
      Label4.Text = Result & " Datei(en) entpackt."
      File.Delete(StandardUrlVersionSaveAs)
      WriteLine("MBox 123")
      MessageBox.Show(ReturnLanguageString("UpdateAfterRestart"), ReturnLanguageString("MsgInformation"), MessageBoxButtons.OK, MessageBoxIcon.Information)

      Dim strJobUpdate As String = PathForOpen & "autoupdate.exe"

      If File.Exists(strJobUpdate) Then
        strJobUpdate = PathForOpen & "autoupdate.exe " & ControlChars.Quote & wDir & ControlChars.Quote & " " & ControlChars.Quote & Pfad
        Shell(strJobUpdate, AppWinStyle.NormalFocus)
        Application.Exit()
      Else
        WriteLine("MBox 124")
        MessageBox.Show(ReturnLanguageString("FileNotFound") & " " & strJobUpdate, ReturnLanguageString("MsgError"), MessageBoxButtons.OK, MessageBoxIcon.Error)
      End If
      Me.Close()
    Else
      WriteLine("MBox 125")
      MessageBox.Show(ReturnLanguageString("NotAZipFile") & " " & wZipFile, ReturnLanguageString("MsgError"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End If
  End Sub

  Public Sub CopyFolder(ByVal Path As String, ByVal NewPath As String, Optional ByVal OverWrite As Boolean = True)
    'This sub copy all sub dirs too
    If Not IO.Directory.Exists(NewPath) Then IO.Directory.CreateDirectory(NewPath)

    Dim i As Integer

    Dim Files() As String = IO.Directory.GetFiles(Path)
    Dim Folder() As String = IO.Directory.GetDirectories(Path)

    For i = 0 To Files.Length - 1
      If OverWrite Then
        If Not Files(i).ToLower.EndsWith("ci-manager.exe") Then
          If IO.File.Exists(NewPath & "\" & Files(i).ToString.Split("\")(Files(i).ToString.Split("\").Length - 1)) Then
            IO.File.Delete(NewPath & "\" & Files(i).ToString.Split("\")(Files(i).ToString.Split("\").Length - 1))
          End If
        End If
      End If

      'Copy the file 
      Dim NewPathtoCopy As String = NewPath & "\" & Files(i).ToString.Split("\")(Files(i).ToString.Split("\").Length - 1)
      If Not Files(i).ToLower.EndsWith("ci-manager.exe") Then
        IO.File.Copy(Files(i).ToString, NewPathtoCopy)
      Else
        NewPathtoCopy = NewPathtoCopy.ToLower.Replace("ci-manager.exe", "ci-manager_updt.exe")
        IO.File.Copy(Files(i).ToString, NewPathtoCopy, True)
      End If
    Next

    For i = 0 To Folder.Length - 1
      If Folder(i) <> NewPath Then
        CopyFolder(Folder(i), NewPath & "\" & Folder(i).ToString.Split("\")(Folder(i).ToString.Split("\").Length - 1))
      End If
    Next
  End Sub
  Private lastPercent As Int32
  Public Sub ChangeTexts(ByVal length As Long, ByVal position As Long, ByVal percent As Integer, ByVal speed As Double)
    If (lastPercent <> percent) Then
      lastPercent = percent
      Label5.Text = ReturnLanguageString("Downloading") & " " & txtFileName.Text
      Label4.Text = ReturnLanguageString("Load") & " " & Math.Round(position / 1024, 2) & " KB " & ReturnLanguageString("_of") & " " & Math.Round(length / 1024, 2) & " KB (" & ProgressBar1.Value & "%)"
      If speed = -1 Then
        Label2.Text = ReturnLanguageString("Downloadspeed") & " " + ReturnLanguageString("calculate") + " " + ReturnLanguageString("Filesize") & " " & Math.Round(length / 1024, 2) & " KB"
      Else
        Label2.Text = ReturnLanguageString("Downloadspeed") & " " & Math.Round(speed / 1024, 2) & " KB/s " + ReturnLanguageString("Filesize") & " " & Math.Round(length / 1024, 2) & " KB"
      End If
      ProgressBar1.Value = percent
    End If
  End Sub
  Private Sub btnDownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownload.Click
    txtFileName.Text = StandardUrl
    If txtFileName.Text <> "" AndAlso txtFileName.Text.StartsWith("http://") Then
      whereToSave = StandardUrlSaveAs
      Label6.Text = ReturnLanguageString("Saveto") & " " & whereToSave
      btnDownload.Enabled = False
      btnCancel.Enabled = True
      BackgroundWorker1.RunWorkerAsync()
    Else
      MessageBox.Show(ReturnLanguageString("InvalidUrl"), ReturnLanguageString("MsgError"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End If
  End Sub

  Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
    Dim response As Net.WebResponse
    Dim Req As Net.WebRequest
    Dim length As Long
    Dim chgSafe As ChangeTextsSafe
    Dim writeStream As FileStream

    Try
      Req = System.Net.HttpWebRequest.Create(txtFileName.Text)
      If chkUseProxy.Checked Then
        Dim PortNumber As Integer = IIf(IsNumeric(txtProxyPort.Text), _
                                        txtProxyPort.Text, _
                                        0)

        Dim proxy As New System.Net.WebProxy(txtProxyAddress.Text, PortNumber)
        If txtDomain.Text <> "" Then
          proxy.Credentials = New System.Net.NetworkCredential _
              (txtUserName.Text, txtPassword.Text, txtDomain.Text)
        Else
          proxy.Credentials = New System.Net.NetworkCredential _
              (txtUserName.Text, txtPassword.Text)
        End If
        Req.Proxy = proxy
      End If
      response = Req.GetResponse
    Catch ex As Exception
      WriteLine("MBox 127")
      WriteLine("MBox 128")
      MessageBox.Show(ReturnLanguageString("DownloadErrorOccured") & vbCrLf &
                      ReturnLanguageString("DownloadFileNotExist") & vbCrLf &
                      ReturnLanguageString("DownloadServerError"),
      ReturnLanguageString("MsgError"), MessageBoxButtons.OK, MessageBoxIcon.Error)
      Dim DownloadCSafe As New DownloadCompleteSafe(AddressOf DownloadComplete)
      Me.Invoke(DownloadCSafe, True)
      Exit Sub
    End Try

    length = response.ContentLength
    chgSafe = New ChangeTextsSafe(AddressOf ChangeTexts)
    Me.Invoke(chgSafe, length, 0, 0, 0)
    writeStream = New FileStream(whereToSave, FileMode.Create)
    Dim fileStopwatch As New Stopwatch()
    Dim speed As Double = -1
    Dim currentPosition As Long
    Dim elapsedCounter As Integer = 0
    Do
      If BackgroundWorker1.CancellationPending Then
        Exit Do
      End If
      fileStopwatch.Start()

      Dim b(4095) As Byte
      Dim n As Integer = response.GetResponseStream.Read(b, 0, 4096)

      currentPosition += n
      Dim percent As Integer = (currentPosition * 100) / length
      If (speed < 0) Then
        speed = 0
      End If
      Me.Invoke(chgSafe, length, currentPosition, percent, speed)
      If n = 0 Then
        Exit Do
      End If
      writeStream.Write(b, 0, n)

      fileStopwatch.Stop()
      elapsedCounter += 1
      If elapsedCounter >= 5 Then
        speed = (4096 * 5) / (fileStopwatch.ElapsedMilliseconds / 1000)
        fileStopwatch.Reset()
        elapsedCounter = 0
      End If
    Loop
    response.GetResponseStream.Close()
    writeStream.Close()

    If BackgroundWorker1.CancellationPending Then
      File.Delete(whereToSave)
      Dim DownloadCSafe As New DownloadCompleteSafe(AddressOf DownloadComplete)
      Me.Invoke(DownloadCSafe, True)
      Exit Sub
    Else
      Dim DownloadCSafe As New DownloadCompleteSafe(AddressOf DownloadComplete)
      Me.Invoke(DownloadCSafe, False)
    End If

  End Sub

  Private Sub Iupdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    lblVersion.Text = ReturnLanguageString("LocalVersion") + " " + Application.ProductVersion
    Label4.Text = ""
    txtFileName.Text = StandardUrl
    lblUserInfo.Visible = True
    lblSupportInfo.Visible = True
    Dim SupportUntil As DateTime = DateAdd(DateInterval.Year, _
                                cSettings.INI_MaintenanceDuration, _
                                CDate(cSettings.INI_MaintenanceDate))
    If INI_StartUpLanguage.ToLower.StartsWith("en", StringComparison.InvariantCultureIgnoreCase) Then
      lblUserInfo.Text = String.Format(String.Format("Registered for: {0}", cSettings.INI_Username))
      lblSupportInfo.Text = "Support until: " & String.Format("{0:d}", SupportUntil)
    Else

      lblUserInfo.Text = String.Format(String.Format("Registriert für: {0}", cSettings.INI_Username))
      lblSupportInfo.Text = "Support bis: " & String.Format("{0:d}", SupportUntil)
    End If
    If SupportUntil > Today() Then
      lblSupportInfo.ForeColor = Color.DarkGreen
      lblUserInfo.ForeColor = Color.DarkGreen
    Else
      lblSupportInfo.ForeColor = Color.DarkRed
      lblUserInfo.ForeColor = Color.DarkRed
    End If
    btnCheck.Enabled = True
    btnDownload.Enabled = False
    btnCancel.Enabled = False
    SetLanguage()
  End Sub

  Private Sub SetLanguage()
    If INI_StartUpLanguage.ToLower.StartsWith("en", StringComparison.InvariantCultureIgnoreCase) Then
      Me.Text = "Internet update"
      btnCancel.Text = "Cancel"
      btnCheck.Text = "Check"
      btnDownload.Text = "Download"
      chkUseProxy.Text = "Use Proxy"
      'Others:
      Label1.Text = "File (Download):"
      Label2.Text = "Download Speed:"
      Label4.Text = "lbl4"
      Label5.Text = "Download:"
      Label6.Text = "Save to:"
      lblDomain.Text = "Domain:"
      lblPassword.Text = "Password:"
      lblProxy.Text = "Proxy Adress:"
      lblProxyPort.Text = "Port:"
      lblUserName.Text = "User:"
      lblVersion.Text = "Local Versioninfo"
      lblversionInternet.Text = "--- Click on Check-Button to check curent available internet version ---"
      UiGroupBox1.Text = "Options"
      UiGroupBox3.Text = "Proxy"

    Else
      Me.Text = "Internet Update"
      btnCancel.Text = "Abbrechen"
      btnCheck.Text = "Prüfen"
      chkUseProxy.Text = "Verwende Proxy"
      'Others:
      Label1.Text = "Datei (Download):"
      Label2.Text = "Download Geschwindigkeit:"
      Label6.Text = "Speichern:"
      lblDomain.Text = "Domäne:"
      lblPassword.Text = "Passwort:"
      lblProxy.Text = "Proxy Adresse:"
      lblUserName.Text = "Benutzer:"
      lblversionInternet.Text = "--- Klicken Sie auf Prüfen um die Internet Version abzufragen ---"
    End If
  End Sub
  Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
    BackgroundWorker1.CancelAsync()
  End Sub

  Private Sub btnCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheck.Click
    btnCheck.Enabled = False
    txtFileName.Text = StandardUrlVersion
    whereToSave = StandardUrlVersionSaveAs
    btnDownload.Enabled = False
    btnCancel.Enabled = True
    BackgroundWorker1.RunWorkerAsync()
  End Sub


  Private Sub txtstatus_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtstatus.TextChanged
    Dim P% = Val(txtstatus.Text)
    ProgressBar1.Value = P
  End Sub
End Class
