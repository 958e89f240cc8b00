' Starts the application. It finds the settings files next to the executable, picks the UI
' culture, connects to the database unless in EWS-only mode, runs the database update and reads
' settings. It then turns command-line switches into shared variables such as PathForOpen, DBPath
' and cSettings. After authentication and a user check it shows a splash form and sets up debug
' logging. It then either runs a hidden out-of-office reset and exits, or starts a message loop on
' an ApplicationContext whose first Idle event creates the main form and closes the splash.
Imports System
Imports System.Threading
Imports System.Threading.Thread
Imports System.Windows.Forms
Imports System.IO

Friend Class EntryPoint
    ''' <summary>
    ''' Created late in Main and read by Application_Idle, which checks its MainForm to tell whether
    ''' the main form already exists.
    ''' </summary>
    Public Shared _context As ApplicationContext
    ''' <summary>
    ''' Typed as a plain Form so Application_Idle can close it and set it to Nothing; Main casts it
    ''' to frm_Information to fill its indexed fields.
    ''' </summary>
    Public Shared _splash As System.Windows.Forms.Form

    ''' <summary>
    ''' Windows Forms and dialogs such as MessageBox need a single-threaded apartment, hence the
    ''' attribute on the entry point.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()

        ' Any startup failure not caught further in ends up here as a message box, after which
        ' Main returns and the process ends.
        Try
            ' Visual styles must be enabled before any control is created, which is why this comes
            ' first.
            Application.EnableVisualStyles()
            Application.DoEvents()

            PathForOpen = Application.StartupPath
            ' Paths are built by plain concatenation, so a trailing backslash is ensured; for
            ' example C:\App becomes C:\App\ and IniFile becomes C:\App\ci-oof.xml.
            If Not PathForOpen.EndsWith("\") Then PathForOpen &= "\"
            ' Only a start value: DBPath is later replaced by INI_DatabasePath and set back to the
            ' startup folder if that is empty.
            DBPath = PathForOpen
            IniFile = PathForOpen & "ci-oof.xml"
            Dim iniFileBackup As String = PathForOpen & "ci-oof-backup.xml"
            MainSettingsFile = PathForOpen & "ci-main.xml"
            Dim i, j As Integer
            Dim strArr(), strArg As String

            ' When no INI file exists yet, XMLWriter5 creates one so the reads below always find a
            ' file.
            If Not System.IO.File.Exists(IniFile) Then
                XMLWriter5(IniFile)
            End If

            ' XMLReader fills INI_INIVersion. If a version is present the file is read again with
            ' XMLReader5. Otherwise a backup copy is made, but only when no backup exists, so an
            ' earlier backup is never overwritten.
            XMLReader(IniFile)

            If Not String.IsNullOrEmpty(INI_INIVersion) Then
                XMLReader5(IniFile)
            Else
                ' Copy failures are swallowed, so a failed backup does not stop startup.
                Try
                    If Not File.Exists(iniFileBackup) Then
                        File.Copy(IniFile, iniFileBackup)
                    End If
                Catch ex As Exception
                End Try
            End If

            DBPath = INI_DatabasePath

            Dim UserLanguage As String
            ' A per-user language stored through GetSetting under the assembly name, section
            ' Optionen, key StartLanguage, overrides the INI language; the call returns an empty
            ' string when the key is absent.
            UserLanguage = GetSetting(My.Application.Info.AssemblyName, "Optionen", "StartLanguage", "")
            If String.IsNullOrEmpty(UserLanguage) Then
                If String.IsNullOrEmpty(INI_StartUpLanguage) Then                   ' Im Falle einer Ersteinrichtung wird hier die Sprache festgelegt
                    INI_StartUpLanguage = "de-DE"
                End If
                ' Only the prefix en selects English; any other value, such as fr-FR, falls
                ' through to German. ChangeUICulture drives resource lookup and ChangeCulture
                ' drives date and number formatting.
                If INI_StartUpLanguage.StartsWith("en", StringComparison.InvariantCultureIgnoreCase) Then
                    My.Application.ChangeUICulture("en")
                    My.Application.ChangeCulture("en-US")
                Else
                    My.Application.ChangeUICulture("de")
                    My.Application.ChangeCulture("de-DE")
                End If
            Else
                ' If applying the stored user language throws, the INI language is applied instead
                ' with the same en/de rule.
                Try
                    If UserLanguage.StartsWith("en", StringComparison.InvariantCultureIgnoreCase) Then
                        My.Application.ChangeUICulture("en")
                        My.Application.ChangeCulture("en-US")
                    Else
                        My.Application.ChangeUICulture("de")
                        My.Application.ChangeCulture("de-DE")
                    End If
                Catch ex As Exception
                    If String.IsNullOrEmpty(INI_StartUpLanguage) Then                   ' Im Falle einer Ersteinrichtung wird hier die Sprache festgelegt
                        INI_StartUpLanguage = "de-DE"
                    End If
                    If INI_StartUpLanguage.StartsWith("en", StringComparison.InvariantCultureIgnoreCase) Then
                        My.Application.ChangeUICulture("en")
                        My.Application.ChangeCulture("en-US")
                    Else
                        My.Application.ChangeUICulture("de")
                        My.Application.ChangeCulture("de-DE")
                    End If
                End Try
            End If

            ' An empty database path from the INI falls back to the startup folder, and a trailing
            ' backslash is ensured before file names are appended.
            If DBPath = "" Then DBPath = PathForOpen
            If Not DBPath.EndsWith("\") Then DBPath &= "\"
            ' In EWS-only mode no database connection is attempted.
            If Not WorkModeEWSOnly Then
                Try
                    ' With no SQL connection string in the INI, a local Jet file ci-oof.mdb in
                    ' DBPath is required. If it is missing, the user sees the full path and
                    ' startup stops.
                    If INI_SQLConnection = String.Empty Then
                        If System.IO.File.Exists(DBPath & "ci-oof.mdb") Then
                            conStr = "Data Source=" & DBPath & "ci-oof.mdb;" & _
                              "User ID=Admin; OLE DB Services = -4; Jet OLEDB:Database Password=<DB_PASSWORD>;" & _
                              "Provider=Microsoft.Jet.OLEDB.4.0;"
                        Else
                            TraceUtils.WriteLine("MBox Main 1")
                            MessageBox.Show(ReturnLanguageString("DataBaseNotFound") & System.Environment.NewLine & System.Environment.NewLine & ReturnLanguageString("Path") & " " & DBPath & "ci-oof.mdb", ReturnLanguageString("ErrorInfo"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If
                    Else
                        ' A configured connection string is used as it stands, with no file check.
                        conStr = INI_SQLConnection
                    End If
                    ' ConnectDb and the provider share the same connection string;
                    ' DatabaseConnected becomes True only if both succeed.
                    OofDb.ConnectDb(conStr)
                    connProvider = New AccessDBConnectionProvider(conStr)
                    DatabaseConnected = True
                Catch ex As Exception
                    ' A connection failure is logged and switches to EWS-only mode instead of
                    ' aborting startup.
                    TraceUtils.WriteLine("MBox Main 2")
                    TraceUtils.WriteLine(ex.ToString)
                    WorkModeEWSOnly = True
                End Try

            End If


            ' By default the tree file sits beside the database; an /ldap: value starting with ou
            ' replaces it with a prefixed name.
            XMLTreeFile = DBPath & "ciooftree.xml"

            ' Update durchführen falls notwendig
            Try
                ' The update and the settings read run even in EWS-only mode; any exception here
                ' shows its full text and ends startup.
                OofDb.MakeDataBaseUpdate()

                OofDb.ReadSettings()

            Catch ex As Exception
                TraceUtils.WriteLine("MBox Main 3")
                Windows.Forms.MessageBox.Show(ex.ToString)
                Exit Sub
            End Try

            Demoversion = False

            ' This Windows user name is what CheckNormalUser later looks up in the user table.
            strLoggedInUser = System.Environment.UserName.ToString

            ' Element 0 of GetCommandLineArgs is the executable path, so parsing starts at index
            ' 1.
            strArr = System.Environment.GetCommandLineArgs()
            For i = 1 To strArr.GetUpperBound(0)
                strArg = strArr(i)
                ' Each switch is found case-insensitively anywhere in the argument, and only the
                ' first matching branch applies. The value is the rest of the original argument
                ' with its case kept: for /server:exch01, InStr gives 1 and the 1-based Mid(arg,
                ' 9) yields exch01.
                If InStr(strArg.ToLower, "/server:") > 0 Then
                    j = InStr(strArg.ToLower, "/server:")
                    OtherServer = Mid(strArg, j + 8)
                    If DebugMode Then
                        TraceUtils.WriteLine("OtherServer= " & OtherServer)
                    End If
                ElseIf InStr(strArg.ToLower, "/ldap:") > 0 Then
                    j = InStr(strArg.ToLower, "/ldap:")
                    UseOtherLdap = Mid(strArg, j + 6)
                    ' For example /ldap:OU=Sales makes the tree file DBPath &
                    ' "OU=Sales_ciooftree.xml"; other LDAP values leave the default name.
                    If UseOtherLdap.ToLower.StartsWith("ou") Then
                        XMLTreeFile = DBPath & UseOtherLdap & "_ciooftree.xml"
                    End If

                ElseIf InStr(strArg.ToLower, "/lgal:") > 0 Then
                    j = InStr(strArg.ToLower, "/lgal:")
                    UseOtherLdapforGAL = Mid(strArg, j + 6)

                ElseIf InStr(strArg.ToLower, "/edap:") > 0 Then
                    j = InStr(strArg.ToLower, "/edap:")
                    UseOnlyThisExchange = Mid(strArg, j + 6)

                ElseIf InStr(strArg.ToLower, "/redu:") > 0 Then
                    j = InStr(strArg.ToLower, "/redu:")
                    OtherRedemptionUser = Mid(strArg, j + 6)

                ElseIf InStr(strArg.ToLower, "/esrv:") > 0 Then
                    j = InStr(strArg.ToLower, "/esrv:")
                    OnlyAddThisExchange = Mid(strArg, j + 6)

                ElseIf InStr(strArg.ToLower, "/lido:") > 0 Then
                    j = InStr(strArg.ToLower, "/lido:")
                    OtherLoginDomain = Mid(strArg, j + 6)

                ElseIf InStr(strArg.ToLower, "/proxy:") > 0 Then
                    j = InStr(strArg.ToLower, "/proxy:")
                    proxyHost = Mid(strArg, j + 7)

                ElseIf InStr(strArg.ToLower, "/port:") > 0 Then
                    j = InStr(strArg.ToLower, "/port:")
                    ' Convert.ToInt32 throws on a non-numeric port, and only the outer Try catches
                    ' that, so startup ends.
                    proxyPort = Convert.ToInt32(Mid(strArg, j + 6))

                ElseIf strArg.ToLower = "/pudc" Then
                    ProxyUseDefaultCredentials = True

                ElseIf InStr(strArg.ToLower, "/defg:") > 0 Then
                    j = InStr(strArg.ToLower, "/defg:")
                    MyDefinedGroups = Mid(strArg, j + 6)

                ElseIf InStr(strArg.ToLower, "/view:") > 0 Then
                    j = InStr(strArg.ToLower, "/view:")
                    strViewForUser = Mid(strArg, j + 6)

                ElseIf InStr(strArg.ToLower, "/admin:") > 0 Then
                    j = InStr(strArg.ToLower, "/admin:")
                    ' Admin login is set only when the value exactly equals cSettings.AdminPass; a
                    ' match also clears the login requirement.
                    If Mid(strArg, j + 7) = cSettings.AdminPass Then
                        AdminLogin = True
                        LogInRequired = False
                    End If

                ElseIf InStr(strArg.ToLower, "/setstate:") > 0 Then
                    j = InStr(strArg.ToLower, "/setstate:")
                    Try
                        ' Convert.ToBoolean accepts True or False in any letter case; anything
                        ' else is logged and ends startup.
                        SetManualOoFState = Convert.ToBoolean(Mid(strArg, j + 10))
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR - MBox Main 8 " & ex.ToString)
                        Exit Sub
                    End Try
                ElseIf InStr(strArg.ToLower, "/sdate:") > 0 Then
                    j = InStr(strArg.ToLower, "/sdate:")
                    Dim tmpDate As String = Mid(strArg, j + 7)
                    Try
                        ' The date is read by fixed positions: day from characters 0-1, month from
                        ' 3-4 and year from 6-9, whatever the separators. A shorter or non-numeric
                        ' value throws, is shown and ends startup.
                        SetManualStartDate = DateSerial(CInt(tmpDate.Substring(6, 4)), CInt(tmpDate.Substring(3, 2)), CInt(tmpDate.Substring(0, 2)))
                    Catch ex As Exception
                        TraceUtils.WriteLine("MBox Main 9")
                        MessageBox.Show(ex.ToString)
                        Exit Sub
                    End Try
                ElseIf InStr(strArg.ToLower, "/edate:") > 0 Then
                    j = InStr(strArg.ToLower, "/edate:")
                    Dim tmpDate As String = Mid(strArg, j + 7)
                    Try
                        ' Same fixed-position parsing as /sdate:, with the same handling of bad
                        ' input.
                        SetManualEndDate = DateSerial(CInt(tmpDate.Substring(6, 4)), CInt(tmpDate.Substring(3, 2)), CInt(tmpDate.Substring(0, 2)))
                    Catch ex As Exception
                        TraceUtils.WriteLine("MBox Main 10")
                        MessageBox.Show(ex.ToString)
                        Exit Sub
                    End Try
                ElseIf InStr(strArg.ToLower, "/template:") > 0 Then
                    j = InStr(strArg.ToLower, "/template:")
                    SetManualTemplate = Mid(strArg, j + 10)
                    ' The template file is looked up in the startup folder; a missing one is
                    ' logged and cleared, so normal template selection applies.
                    If Not (IO.File.Exists(PathForOpen & SetManualTemplate)) Then
                        TraceUtils.WriteLine("ERROR MBox Main 11: Template-File not exist! - Use Template calculation.")
                        SetManualTemplate = String.Empty
                    End If

                ElseIf InStr(strArg.ToLower, "/templgrp:") > 0 Then
                    j = InStr(strArg.ToLower, "/templgrp:")
                    GrpManualTemplate = Mid(strArg, j + 10)

                ElseIf strArg.ToLower = "/debug" Then
                    DebugMode = True
                ElseIf InStr(strArg.ToLower, "/log:") > 0 Then
                    j = InStr(strArg.ToLower, "/log:")
                    LogFilePath = Mid(strArg, j + 5)
                ElseIf InStr(strArg.ToLower, "/pfs:") > 0 Then
                    j = InStr(strArg.ToLower, "/pfs:")
                    PublicFolderServer = Mid(strArg, j + 5)
                ElseIf strArg.ToLower = "/dmf" Then
                    DisableMessageField = True
                ElseIf strArg.ToLower = "/domes" Then
                    ' /domes and /noems both set cSettings.MultiServer; if both are given, the one
                    ' that comes later wins.
                    cSettings.MultiServer = True
                ElseIf strArg.ToLower = "/noems" Then
                    cSettings.MultiServer = False
                End If
            Next i

            ' Name der zusätzlichen Datei - verweis auf gespeichert Status
            SaveOOFStateFile = "OOFState_" & Format(Now(), "ddMMyyyy") & ".cus"

            ' Authentifizierung

            Dim bnsUserAuth As Boolean = Not AdminLogin


            ' Authentication starts on unless an admin login matched. LogInRequired turns it back
            ' on, and manual-run or check-state mode turns it off; the later checks take
            ' precedence.
            If LogInRequired Then bnsUserAuth = True
            If myAppRunManual Then bnsUserAuth = False
            If CheckCurrentState Then bnsUserAuth = False

            Try
                ' CheckSettings runs only when cSettings exists; without it startup ends. Errors
                ' from the check itself are ignored here.
                If Not (cSettings Is Nothing) Then
                    Settings.CheckSettings()
                Else
                    Exit Sub
                End If
            Catch ex As Exception
            End Try

            ' After the modal login closes, Main decides only by blnAuthenticated, which this
            ' method itself sets only on the non-dialog path.
            If bnsUserAuth Then
                Dim userLogin As New frmLogin()
                userLogin.Init()
                userLogin.ShowDialog()
                userLogin.Close()
            Else
                blnAuthenticated = True
                bUsrAdmin = False ' Diese Variable wird nur noch für Kompatibilitätszwecke benötigt
            End If

            If Not blnAuthenticated Then Exit Sub

            ' End Authentifizierung

            ' Abfrage ob der angemeldete Benutzer berechtigt ist die Absendererstellung durchzuführen.

            If Not (AdminLogin OrElse bUsrAdmin) Then ' Administrator ist auf jedenfall zugriffsberechtigt
                ' A non-admin user must have a row in the user table. CheckNormalUser also loads
                ' that user's language and view options into shared variables.
                If Not CheckNormalUser(strLoggedInUser) Then
                    Dim strMsg As String
                    strMsg = "Sie wurden nicht als Benutzer zugewiesen." & System.Environment.NewLine & System.Environment.NewLine & "Wenden Sie sich an: " & cSettings.Name & System.Environment.NewLine & "E-Mail: " & cSettings.EMail & ", " & System.Environment.NewLine & System.Environment.NewLine & "oder melden Sie sich als ""Admin"" an." & System.Environment.NewLine & System.Environment.NewLine & "Die Software wird beendet."
                    TraceUtils.WriteLine("MBox Main 12")
                    MessageBox.Show(strMsg, "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
            End If


            ' The splash shows while the start goes on; the first Idle event closes it.
            _splash = New frm_Information
            ' frm_Information exposes an indexed property; slots 0 to 2 receive the version, the
            ' user name and a loading text.
            CType(_splash, frm_Information)(0) = "Version: " & Application.ProductVersion
            CType(_splash, frm_Information)(1) = strLoggedInUser
            CType(_splash, frm_Information)(2) = ReturnLanguageString("Load") & "..."
            _splash.Show()
            ' DoEvents lets the splash paint before the slower steps below run on the same thread.
            Application.DoEvents()

            ' A /view: user has its language and view options loaded, replacing those
            ' CheckNormalUser set for the logged-in user.
            If strViewForUser <> "" Then CheckUserView(strViewForUser)

            Dim strNow As String = String.Format("{0:d}", Now()).ToString

            DebugMode = True

            ' Debug output goes to a daily file named like ddMMyyyy_debug.log in LogFilePath, or
            ' in DBPath when no /log: was given. LogFilePath is concatenated directly, so it needs
            ' its own trailing separator.
            If DebugMode Then
                If String.IsNullOrEmpty(LogFilePath) Then
                    LogFilePath = DBPath
                End If
                Dim strLogFile As String = LogFilePath & Format(Now(), "ddMMyyyy") & "_debug.log"
                System.Diagnostics.Debug.Listeners.Add(New System.Diagnostics.TextWriterTraceListener(strLogFile))
            End If

            TraceUtils.WriteLine()
            TraceUtils.WriteLine("*** Application started *** Version: " & Application.ProductVersion.ToString)
            TraceUtils.WriteLine()

            ' Hidden reset mode adds a second log with a timestamp to the second. It then builds
            ' the AD controller from the stored settings, resets the out-of-office state of
            ' UserDialog_User and exits without showing the main form.
            If myAppHiddenUserReset Then
                TraceUtils.WriteLine("MBox Main 13")
                If DebugMode Then
                    Dim strLogFile As String = LogFilePath & Format(Now(), "ddMMyyyyHHmmss")
                    System.Diagnostics.Debug.Listeners.Add(New System.Diagnostics.TextWriterTraceListener(strLogFile & "_debug.log"))
                End If

                myADcontroller = New ADController( _
                                                cSettings.Domain, _
                                                cSettings.User, _
                                                cSettings.Password, _
                                                cSettings.ExchangeServer, _
                                                "")
                ResetUserOOF(UserDialog_User)
                Exit Sub
            Else
                ' AutoFlush writes each trace line to the listeners at once instead of buffering
                ' it.
                System.Diagnostics.Debug.AutoFlush = True
            End If

            ' The context starts with no main form; Application_Idle assigns one once the message
            ' loop is running.
            _context = New ApplicationContext()

            Try
                If Not (cSettings Is Nothing) Then
                    Settings.CheckSettings()
                Else
                    Exit Sub
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            ' The UI language kept in the registry defaults to en or de, following the INI start
            ' language.
            If INI_StartUpLanguage.StartsWith("en", StringComparison.InvariantCultureIgnoreCase) Then
                cSettings.UserLanguage = GetSetting(My.Application.Info.AssemblyName, "Optionen", "UserLanguage", "en")
            Else
                cSettings.UserLanguage = GetSetting(My.Application.Info.AssemblyName, "Optionen", "UserLanguage", "de")
            End If
            ' Idle first fires once the loop started by Application.Run is waiting for messages,
            ' which is when the main form gets created.
            AddHandler System.Windows.Forms.Application.Idle, AddressOf Application_Idle
            Windows.Forms.Application.DoEvents()
            Try
                ' Run blocks until the context ends, which by default happens when the main form
                ' assigned in Application_Idle closes.
                Application.Run(_context)
            Catch ex As Exception
                TraceUtils.WriteException(ex)
                TraceUtils.WriteLine("MBox Main 17")
                MessageBox.Show(ex.ToString(), ReturnLanguageString("ErrorInfo"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try


        Catch ex As Exception
            TraceUtils.WriteLine("MBox Main 18")
            MessageBox.Show(ex.ToString(), ReturnLanguageString("ErrorInfo"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Builds a UserResource for the account name and resets its out-of-office state; Main calls
    ''' this only on the hidden reset path.
    ''' </summary>
    Private Shared Sub ResetUserOOF(ByVal samAccountname As String)
        Dim RemoteUser As       _
            New UserResource(samAccountname)
        RemoteUser.ResetOOF()

    End Sub
    ''' <summary>
    ''' Returns False when no row matches the name. On a match it copies the row's language and view
    ''' flags into shared variables and returns True. Using disposes the reader on both paths.
    ''' </summary>
    Private Shared Function CheckNormalUser(ByVal user As String) As Boolean
        Using users As UsersDataReader = OofDb.SelectUserByName(user)

            If (users.Read()) Then
                strLoggedInUserLanguage = users.Language
                bnViewShowFwdPnl = users.ShowForwardPanel
                bnViewShowDateBtn = users.ShowDateButton
                bnViewShowHideGrpMnu = users.ShowHideGrpMnu
                StrShowOnlyThisGrp = users.ShowOnlyThisGrp
            Else
                Return False
            End If
        End Using

        Return True
    End Function
    ''' <summary>
    ''' Does the same lookup and copying as CheckNormalUser, for the user named by /view:; Main
    ''' ignores the return value.
    ''' </summary>
    Private Shared Function CheckUserView(ByVal user As String) As Boolean
        Using users As UsersDataReader = OofDb.SelectUserByName(user)

            If (users.Read()) Then
                strLoggedInUserLanguage = users.Language
                bnViewShowFwdPnl = users.ShowForwardPanel
                bnViewShowDateBtn = users.ShowDateButton
                bnViewShowHideGrpMnu = users.ShowHideGrpMnu
                StrShowOnlyThisGrp = users.ShowOnlyThisGrp
            Else
                Return False
            End If
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Idle fires repeatedly; the MainForm check together with removing the handler makes this body
    ''' run once. ThreadException is hooked here so later UI-thread exceptions are reported instead
    ''' of ending the loop.
    ''' </summary>
    Private Shared Sub Application_Idle(ByVal sender As Object, ByVal e As EventArgs)

        If _context.MainForm Is Nothing Then
            RemoveHandler System.Windows.Forms.Application.Idle, AddressOf Application_Idle
            AddHandler System.Windows.Forms.Application.ThreadException, AddressOf Application_ThreadException
            _context.MainForm = New frmMain()
            CType(_context.MainForm, frmMain).Show()
            _context.MainForm.Focus()


            If Not _splash Is Nothing Then
                ' A short pause comes before the splash closes. Setting it to Nothing afterwards
                ' keeps it from being closed twice.
                Sleep(100)
                _splash.Close()
                _splash = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Logs the exception and shows its message; returning normally lets the message loop keep
    ''' running.
    ''' </summary>
    Private Shared Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        TraceUtils.WriteException(e.Exception)
        MsgBox(e.Exception.Message, MsgBoxStyle.Critical, ReturnLanguageString("ErrorInfo"))
    End Sub

End Class
