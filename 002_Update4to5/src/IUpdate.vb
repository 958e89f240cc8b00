Imports System.Net
Imports System.IO
Imports System.Security.Cryptography


Public Class IUpdate

#Region "Declarations and Definitions"
    'Delegate for Cross-Thread-Operation
    Delegate Sub ChangeTextsSafe(ByVal length As Long, ByVal position As Long, ByVal percent As Integer, ByVal speed As Double)
    Delegate Sub DownloadCompleteSafe(ByVal cancelled As Boolean)

    'Init variables
    Dim whereToSave As String
    Dim StandardUrlVersion As String = "http://www.vendor.example/fileadmin/downloads/ci-oof/version4.txt"
    Dim StandardUrlVersionSaveAs As String = DBPath & "Version5.txt"
    Dim StandardUrl As String = "http://www.vendor.example/fileadmin/downloads/ci-oof/4-ci-oof-update.zip"
    Dim StandardUrlSaveAs As String = DBPath & "ci-oof-update.zip"
    Dim DLComplete As Boolean = False
    Dim DLError As Boolean = False
#End Region

#Region "Functions and Procedures"
    'Ending Download and update Label
    Sub DownloadComplete(ByVal cancelled As Boolean)
        btnDownload.Enabled = True
        btnCancel.Enabled = False

        If cancelled = True Then
            Label4.Text = ReturnLanguageString("Cancelled")
            MessageBox.Show(ReturnLanguageString("DownloadAborted"), ReturnLanguageString("Aborted"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            Label4.Text = ReturnLanguageString("DownloadSuccesfull")

            If txtFileName.Text = StandardUrlVersion Then
                Dim sr As StreamReader = File.OpenText(StandardUrlVersionSaveAs)
                Dim Version As String = sr.ReadToEnd
                sr.Close()
                lblversionInternet.Text = "Internet Version: " & Version

                Dim VersionInternet As Long = Convert.ToInt64(System.Windows.Forms.Application.ProductVersion.Replace(".", ""))
                Dim VersionLocal As Long = Convert.ToInt64(Version.Replace(".", ""))

                Dim isBigger As Boolean = VersionInternet < VersionLocal


                If isBigger Then
                    btnDownload.Enabled = True
                    btnCancel.Enabled = False
                Else
                    btnDownload.Enabled = True
                    btnCancel.Enabled = False
                    MessageBox.Show(ReturnLanguageString("VersionisUpToDate"), ReturnLanguageString("MsgInformation"), MessageBoxButtons.OK, MessageBoxIcon.Information)

                End If

            ElseIf txtFileName.Text = StandardUrl Then
                Dim SerialNumber As String = "YOUR-SEVZIP-SERIAL"
                Dim isZipWin As Boolean = sevZIP_Init(SerialNumber) 'Checking if serial number is valid
                If isZipWin = False Then
                    MessageBox.Show(ReturnLanguageString("ErrorInitZip"), ReturnLanguageString("MsgError"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                ProgressBar1.Value = 0

                'Unzip files in default installation directory if download successful
                Zip_Unzip()
            End If



        End If

        ProgressBar1.Value = 0
        Label5.Text = ReturnLanguageString("Downloading")
        Label6.Text = ReturnLanguageString("Saveto")
        Label2.Text = ReturnLanguageString("Downloadspeed") & " " & ReturnLanguageString("Filesize")
        Label4.Text = ""
        btnCheck.Enabled = True
    End Sub

    'ZIP and UNZIP
    Sub Zip_Unzip()
        'Init variable
        Dim Serial As String = String.Empty

        sevZIP_SetLanguage(1)
        Dim NameOfUnzipFile As String = StandardUrlSaveAs
        Dim UnZipPath As String = DBPath & "Update"
        Dim BaseFolder As String = INI_PathToServerExecutable.Substring(0, Len(INI_PathToServerExecutable) - 10) '-10 to crop the ci-manager.exe

        Dim ZipMode As Integer
        Dim UnZipMode As Integer

        ZipMode = 2 'Override value ==> the original files should be overwritten by a update
        UnZipMode = 1 'Usually UnzipMode = 1	
        'end declarations

        Dim fileSpec As String = ""

        'end declarations
        Dim rv As Integer 'Return value of sevZip functions

        'Checking if is a Zip file
        rv = sevZIP_CheckZipFile(NameOfUnzipFile, fileSpec)

        If rv = 0 Then
            fileSpec = "*.*"
            rv = sevZIP_UnzipEx(NameOfUnzipFile, UnZipPath, fileSpec, UnZipMode, Serial, ZipMode, txtstatus.Handle.ToInt32)

            Label4.Text = rv & " Datei(en) entpackt."

            System.IO.File.Delete(StandardUrlVersionSaveAs)

            TraceUtils.WriteLine("MBox 123")
            MessageBox.Show(ReturnLanguageString("UpdateAfterRestart"), ReturnLanguageString("MsgInformation"), MessageBoxButtons.OK, MessageBoxIcon.Information)

            Dim AutoUpdateFilePath As String = PathForOpen & "autoupdate.exe"

            If IO.File.Exists(AutoUpdateFilePath) Then
                AutoUpdateFilePath = PathForOpen & "autoupdate.exe " & """" & UnZipPath & """ """ & BaseFolder & """"
                Dim i As Integer = Shell(AutoUpdateFilePath, vbNormalFocus, False, -1)
                Application.Exit()

            Else
                TraceUtils.WriteLine("MBox 124")
                MessageBox.Show(ReturnLanguageString("FileNotFound") & " " & AutoUpdateFilePath, ReturnLanguageString("MsgError"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                'Searching for files failed
            End If

            Me.Close()


        Else
            TraceUtils.WriteLine("MBox 125")
            MessageBox.Show(ReturnLanguageString("NotAZipFile") & " " & NameOfUnzipFile, ReturnLanguageString("MsgError"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub
    'Copy alle files to path
    Sub CopyFolder(ByVal Path As String, ByVal NewPath As String, Optional ByVal OverWrite As Boolean = True)
        'If the directory doesn't exist, create it.
        If Not Directory.Exists(NewPath) Then
            Directory.CreateDirectory(NewPath)
        End If

        Dim files As String() = Directory.GetFiles(Path)
        Dim directories As String() = Directory.GetDirectories(Path)

        For f As Integer = 0 To files.Length - 1
            If OverWrite Then
                If Not (files(f).ToLower.EndsWith("ci-manager.exe")) Then
                    If File.Exists(NewPath & "\" & files(f).ToString.Split("\")(files(f).ToString.Split("\").Length - 1)) Then
                        File.Delete(NewPath & "\" & files(f).ToString.Split("\")(files(f).ToString.Split("\").Length - 1))
                    End If

                End If

            End If
            Dim dest As String = NewPath & "\" & files(f).ToString.Split("\")(files(f).ToString.Split("\").Length - 1)
            If Not (files(f).ToLower.EndsWith("ci-manager.exe")) Then
                File.Copy(files(f).ToString, dest)
            Else
                dest = dest.ToLower.Replace("ci-manager.exe", "ci-manager_updt.exe")
                File.Copy(files(f).ToString, dest, True)
            End If
        Next

        For d As Integer = 0 To directories.Length - 1
            If Not (directories(d) = NewPath) Then
                CopyFolder(directories(d), NewPath & "\" & directories(d).ToString.Split("\")(directories(d).ToString.Split("\").Length - 1))
            End If

        Next
    End Sub


#End Region

#Region "Events and Eventprocedure"

    'Print progressbar states
    Dim lastPercent As Integer
    Public Sub ChangeTexts(ByVal length As Long, ByVal position As Long, ByVal percent As Integer, ByVal speed As Double)
        If lastPercent = percent Then Exit Sub
        lastPercent = percent

        Label5.Text = ReturnLanguageString("Downloading") & " " & txtFileName.Text
        Label4.Text = ReturnLanguageString("Load") & " " & Math.Round(position / 1024, 2) & " KB " & ReturnLanguageString("_of") & " " & Math.Round(length / 1024, 2) & " KB (" & ProgressBar1.Value & "%)"
        If speed = -1 Then Label2.Text = ReturnLanguageString("Downloadspeed") & " " & ReturnLanguageString("calculate") & " " & ReturnLanguageString("Filesize") & " " & Math.Round(length / 1024, 2) & " KB" Else Label2.Text = ReturnLanguageString("Downloadspeed") & " " & Math.Round(speed / 1024, 2) & " KB/s " & ReturnLanguageString("Filesize") & " " & Math.Round(length / 1024, 2) & " KB"
        ProgressBar1.Value = percent
    End Sub

    'Buttonevent
    Private Sub btnDownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownload.Click
        txtFileName.Text = StandardUrl

        If txtFileName.Text = "" OrElse Not txtFileName.Text.StartsWith("http://") Then
            MessageBox.Show(ReturnLanguageString("InvalidUrl"), ReturnLanguageString("MsgError"), MessageBoxButtons.OK, MessageBoxIcon.Warning)

        Else

            Me.whereToSave = StandardUrlSaveAs

            Label6.Text = ReturnLanguageString("Saveto") & " " & Me.whereToSave
            btnDownload.Enabled = False
            btnCancel.Enabled = True

            'Start Download
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub

    'Downloadprocedure in separate thread
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim wreq As WebRequest
        Dim wres As WebResponse
        Try
            'Create webrequest and get response => Start downloading
            wreq = WebRequest.Create(txtFileName.Text)

            If Me.chkUseProxy.Checked Then
                Dim port As Integer = IIf(IsNumeric(txtProxyPort.Text), txtProxyPort.Text, 0)
                Dim wpro As WebProxy = New WebProxy(txtProxyAddress.Text, port)
                If txtDomain.Text <> "" Then
                    wpro.Credentials = New NetworkCredential(Me.txtUserName.Text, Me.txtPassword.Text, Me.txtDomain.Text)
                Else
                    wpro.Credentials = New NetworkCredential(Me.txtUserName.Text, Me.txtPassword.Text)
                End If
                wreq.Proxy = wpro
            End If

            wres = wreq.GetResponse

        Catch ex As Exception ' If file doesn't exist when download started then give me a notice
            TraceUtils.WriteLine("MBox 127")
            TraceUtils.WriteLine("MBox 128")
            MessageBox.Show(ReturnLanguageString("DownloadErrorOccured") & vbCrLf & ReturnLanguageString("DownloadFileNotExist") & vbCrLf & ReturnLanguageString("DownloadServerError"), ReturnLanguageString("MsgError"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Dim d2 As New DownloadCompleteSafe(AddressOf DownloadComplete) 'Initialize delegate
            Invoke(d2, True) 'Start delegate in main thread
            Exit Sub

        End Try
        Dim m_Complete As Long = wres.ContentLength

        Dim d1 As New ChangeTextsSafe(AddressOf ChangeTexts) 'Init delegate
        Invoke(d1, m_Complete, 0, 0, 0) 'Invoke delegate in main thread

        'Create Stream and get webstream
        Dim fs As New FileStream(whereToSave, FileMode.Create)

        Dim tickCount As Integer = 0
        Dim sw As New Stopwatch 'for download speed
        Dim speed As Double = -1

        'Start downloading
        Do
            If Me.BackgroundWorker1.CancellationPending = True Then 'Cancel download action
                Exit Do
            End If

            sw.Start() 'Start stopwatch and get asynchronous the number of bytes that were sent by this request


            Dim m_Sofar As Long
            Dim m_percent As Integer
            Dim buf As Byte() = New Byte(4095) {}
            Dim count As Integer = wres.GetResponseStream.Read(buf, 0, buf.Length)


            m_Sofar += count
            m_percent = m_Sofar * 100 / m_Complete
            If speed < 0 Then speed = 0

            Invoke(d1, m_Complete, m_Sofar, m_percent, speed) 'Invoke delegate in main thread

            If count = 0 Then Exit Do
            fs.Write(buf, 0, count)
            sw.Stop()
            tickCount += 1
            If tickCount >= 5 Then
                speed = (20 * 1024) / (sw.ElapsedMilliseconds / 1000)
                sw.Reset()
                tickCount = 0
            End If
        Loop

        wres.GetResponseStream.Close()
        fs.Close()

        If BackgroundWorker1.CancellationPending = True Then
            File.Delete(whereToSave)
            Dim d2 As New DownloadCompleteSafe(AddressOf DownloadComplete)
            Invoke(d2, True) 'Invoke delegate in main thread
        Else

            Dim d2 As New DownloadCompleteSafe(AddressOf DownloadComplete)
            Invoke(d2, False) 'Invoke delegate in main thread
        End If
    End Sub

    'Form loaded
    Private Sub Iupdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblVersion.Text = ReturnLanguageString("LocalVersion") & " " & System.Windows.Forms.Application.ProductVersion
        Label4.Text = ""
        txtFileName.Text = StandardUrl

        lblUserInfo.Visible = True
        lblSupportInfo.Visible = True
        Dim dtSupportUntil As Date = DateAdd(DateInterval.Year, cSettings.INI_MaintenanceDuration, CDate(cSettings.INI_MaintenanceDate))
        If INI_StartUpLanguage.ToLower.StartsWith("en", StringComparison.InvariantCultureIgnoreCase) Then
            lblUserInfo.Text = String.Format(String.Format("Registered for: {0}", cSettings.INI_Username))
            lblSupportInfo.Text = "Support until: " & String.Format("{0:d}", dtSupportUntil)
        Else
            lblUserInfo.Text = String.Format(String.Format("Registriert für: {0}", cSettings.INI_Username))
            lblSupportInfo.Text = "Support bis: " & String.Format("{0:d}", dtSupportUntil)
        End If
        If dtSupportUntil > Today Then
            lblSupportInfo.ForeColor = System.Drawing.Color.DarkGreen
            lblUserInfo.ForeColor = System.Drawing.Color.DarkGreen
        Else
            lblSupportInfo.ForeColor = System.Drawing.Color.DarkRed
            lblUserInfo.ForeColor = System.Drawing.Color.DarkRed
        End If


        btnCheck.Enabled = True
        btnDownload.Enabled = False
        btnCancel.Enabled = False
        SetLanguage()
    End Sub

    Private Sub SetLanguage()
        If INI_StartUpLanguage.ToLower.StartsWith("en", StringComparison.InvariantCultureIgnoreCase) Then
            Me.Text = "Internet update"
            Me.btnCancel.Text = "Cancel"
            Me.btnCheck.Text = "Check"
            Me.btnDownload.Text = "Download"
            Me.chkUseProxy.Text = "Use Proxy"
            Me.Label1.Text = "File (Download):"
            Me.Label2.Text = "Download Speed:"
            Me.Label4.Text = "lbl4"
            Me.Label5.Text = "Download:"
            Me.Label6.Text = "Save to:"
            Me.lblDomain.Text = "Domain:"
            Me.lblPassword.Text = "Password:"
            Me.lblProxy.Text = "Proxy Adress:"
            Me.lblProxyPort.Text = "Port:"
            Me.lblUserName.Text = "User:"
            Me.lblVersion.Text = "Local Versioninfo"
            Me.lblversionInternet.Text = "--- Click on Check-Button to check curent available internet version ---"
            Me.UiGroupBox1.Text = "Options"
            Me.UiGroupBox3.Text = "Proxy"
        Else
            Me.Text = "Internet Update"
            Me.btnCancel.Text = "Abbrechen"
            Me.btnCheck.Text = "Prüfen"
            Me.chkUseProxy.Text = "Verwende Proxy"
            Me.Label1.Text = "Datei (Download):"
            Me.Label2.Text = "Download Geschwindigkeit:"
            Me.Label6.Text = "Speichern:"
            Me.lblDomain.Text = "Domäne:"
            Me.lblPassword.Text = "Passwort:"
            Me.lblProxy.Text = "Proxy Adresse:"
            Me.lblUserName.Text = "Benutzer:"
            Me.lblversionInternet.Text = "--- Klicken Sie auf Prüfen um die Internet Version abzufragen ---"
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        BackgroundWorker1.CancelAsync()
    End Sub

    'Checking the internet version for update link
    Private Sub btnCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheck.Click
        btnCheck.Enabled = False
        txtFileName.Text = StandardUrlVersion
        Me.whereToSave = StandardUrlVersionSaveAs
        btnDownload.Enabled = False
        btnCancel.Enabled = True

        'Start Download
        BackgroundWorker1.RunWorkerAsync()
    End Sub

    'Wird in der Versteckten TextBox gesetzt
    Private Sub txtstatus_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtstatus.TextChanged
        Dim setState As Integer
        setState = Val(txtstatus.Text)
        ProgressBar1.Value = setState
    End Sub

#End Region

End Class
