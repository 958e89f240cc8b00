' Opens Exchange Web Services sessions with the Independentsoft.Exchange library and keeps them on
' the instance for later calls. InitSession2010 builds the EWS URL from settings, or takes it from
' an autodiscover lookup. It authenticates either with the process's default Windows credentials
' or with the stored user, password and domain. It probes the server with a FindFolder call to
' choose a RequestServerVersion, and binds ewsMailbox to the requested address. In EWS-only mode
' it also prepares a second service and mailbox through InitServiceMailbox, and
' AuthenticateExternalUser2010 rebuilds the main service without the probe; callers check InitDone
' before using ewsService and ewsMailbox.
Imports System.Windows.Forms
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Collections.Generic
Imports microsoft.VisualBasic
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.XmlNodeType
Imports Janus.Windows.GridEX
Imports Janus.Windows.GridEX.EditControls
Imports Janus.Windows.EditControls
Imports Janus.Windows.Common
Imports Janus.Windows.UI
Imports Janus.Windows
Imports Janus.Windows.UI.CommandBars
Imports Janus.Windows.UI.Tab
Imports Independentsoft.Exchange

Partial Public Class clsWebService

    ''' <summary>
    ''' Classname for keeping the active connection open to Exchange throughout the run.
    ''' </summary>

    Private xmlFormattingExchange As System.Xml.Formatting = System.Xml.Formatting.None

    ''' <summary>
    ''' Only stores the credentials and the authentication mode; no connection is made until
    ''' InitSession2010 or AuthenticateExternalUser2010 runs. When bUseWIA is True, User, Password
    ''' and Domain are never read by the session setup, which uses the default Windows credentials
    ''' instead.
    ''' </summary>
    Public Sub New(ByVal sUser As String, ByVal sPassword As String, ByVal sDomain As String, ByVal bUseWIA As Boolean)
        User = sUser
        Password = sPassword
        Domain = sDomain
        UseWIAWebService = bUseWIA
    End Sub

    ''' <summary>
    ''' User, Password and Domain are plain pass-throughs to backing fields. They are read each time
    ''' a NetworkCredential is built, so changing them affects only services created afterwards, not
    ''' one already held in ewsService or myServiceService.
    ''' </summary>
    Public Property User() As String
        Set(ByVal value As String)
            _user = value
        End Set
        Get
            Return _user
        End Get
    End Property

    Public Property Password() As String
        Set(ByVal value As String)
            _password = value
        End Set
        Get
            Return _password
        End Get
    End Property

    Public Property Domain() As String
        Set(ByVal value As String)
            _domain = value
        End Set
        Get
            Return _domain
        End Get
    End Property

    ''' <summary>
    ''' Chooses the authentication branch in both session methods: True uses
    ''' CredentialCache.DefaultCredentials with no impersonation at setup, False uses a
    ''' NetworkCredential plus ExchangeImpersonation of the mailbox.
    ''' </summary>
    Public Property UseWIAWebService() As Boolean
        Set(ByVal value As Boolean)
            _UseWIAWebService = value
        End Set
        Get
            Return _UseWIAWebService
        End Get
    End Property

    ''' <summary>
    ''' Holds the EWS URL of the last service object built. In the default-credentials branch it is
    ''' compared with the freshly computed URL to decide whether the existing ewsService can be
    ''' kept.
    ''' </summary>
    Public Property CurrentServer() As String
        Set(ByVal value As String)
            _CurrentServer = value
        End Set
        Get
            Return _CurrentServer
        End Get
    End Property

    Private _InitDone As Boolean = False
    ''' <summary>
    ''' Becomes True only after a session method finishes without error; a failed InitSession2010
    ''' throws before reaching the assignment, so the flag keeps its earlier value.
    ''' </summary>
    Public Property InitDone() As Boolean
        Set(ByVal value As Boolean)
            _InitDone = value
        End Set
        Get
            Return _InitDone
        End Get
    End Property

    ''' <summary>
    ''' Creates or reuses ewsService for sMailbox and returns True on success; every failure
    ''' surfaces as an exception, never as False. A repeat call reuses the existing service and only
    ''' retargets the mailbox, so the server probe and version mapping run once per new service
    ''' object.
    ''' </summary>
    Public Function InitSession2010(ByVal sMailbox As String) As Boolean
        Dim vMajorVersion, vMinorVersion As Integer
        Try
            ' An empty or Nothing address is rejected up front, because it would otherwise reach
            ' autodiscover, Mailbox and Identity.
            If String.IsNullOrEmpty(sMailbox) Then
                Throw New Exception("Empty E-Mail Adress! Check Active Directory settings.")
            End If

            ' OtherServer, when set, overrides the configured ExchangeServer for both the plain
            ' URL and the autodiscover host.
            Dim sServer As String = cSettings.ExchangeServer
            If Not String.IsNullOrEmpty(OtherServer) Then
                sServer = OtherServer
            End If

            ' The default-credentials branch runs as the logged-on Windows account and sets no
            ' ExchangeImpersonation here; impersonation is only added later if CheckMailbox sees a
            ' different address.
            If Me.UseWIAWebService Then
                Dim credential As System.Net.ICredentials = Net.CredentialCache.DefaultCredentials
                Dim sGetExchangeUrl As String = String.Empty
                sGetExchangeUrl = CStr(IIf(cSettings.UseSSL2010, "https", "http")) & "://" & sServer & "/" & "ews/Exchange.asmx"
                If DebugMode Then TraceUtils.WriteLine("DEFCRED URL Exchange: " & sGetExchangeUrl)
                ' In multi-server setups the URL built above is discarded and replaced by the EWS
                ' URL that autodiscover reports for this mailbox, so the debug trace above may
                ' show a URL that is not used.
                If cSettings.MultiServer Then
                    sGetExchangeUrl = GetAutoDiscoverOutlookInfoICred(credential, sServer, sMailbox)
                End If

                ' Reuses the existing session when a service object already exists and the URL
                ' matches the one last stored in CurrentServer. The jump skips the version probe,
                ' the service-mailbox setup and the version mapping, so the RequestServerVersion
                ' chosen on the first call stays in effect.
                If Not Me.ewsService Is Nothing AndAlso Me.CurrentServer = sGetExchangeUrl Then ' Server did not change
                    GoTo CheckMailbox
                End If

                ' The URL is recorded before the service is built, so if the probe below throws,
                ' CurrentServer already names the new URL.
                Me.CurrentServer = sGetExchangeUrl

                Me.ewsService = New Service(sGetExchangeUrl, credential)
                If DebugMode Then TraceUtils.WriteLine("DEFCRED 1")
                Me.ewsService.KeepAlive = False
                ' The FindFolder on the mailbox root, restricted to mail folders, serves as a
                ' connectivity check and a source of ServerVersionInfo. Its folder results are not
                ' used.
                Dim folderClassRestriction As IsEqualTo = New IsEqualTo(FolderPropertyPath.FolderClass, FolderClass.MailFolder)
                Dim findFolderResponse As FindFolderResponse = Me.ewsService.FindFolder(StandardFolder.MailboxRoot, folderClassRestriction)
                ' If the response is Nothing, both version numbers stay 0, and the mapping below
                ' then picks Exchange2007_SP1.
                If Not findFolderResponse Is Nothing Then
                    vMajorVersion = findFolderResponse.ServerVersionInfo.MajorVersion
                    vMinorVersion = findFolderResponse.ServerVersionInfo.MinorVersion
                End If
                If DebugMode Then TraceUtils.WriteLine("DEFCRED 2")
                ' An existing ewsMailbox is kept here even if it belongs to another address;
                ' CheckMailbox replaces it when the address differs.
                If Me.ewsMailbox Is Nothing Then
                    Me.ewsMailbox = New Mailbox(sMailbox)
                End If
                If DebugMode Then TraceUtils.WriteLine("DEFCRED 3")
            Else
                ' The explicit-credentials branch authenticates as the stored account and acts on
                ' sMailbox through ExchangeImpersonation.
                Dim cred As New System.Net.NetworkCredential(Me.User, Me.Password, Me.Domain)
                Dim sGetExchangeUrl As String = String.Empty
                sGetExchangeUrl = CStr(IIf(cSettings.UseSSL2010, "https", "http")) & "://" & sServer & "/" & "ews/Exchange.asmx"

                ' Autodiscover is skipped in EWS-only mode, so the URL stays built from sServer.
                If cSettings.MultiServer AndAlso Not WorkModeEWSOnly Then
                    sGetExchangeUrl = GetAutoDiscoverOutlookInfoNWCred(cred, sServer, sMailbox)
                End If

                ' Unlike the default-credentials branch, any existing service is reused without
                ' comparing URLs. CurrentServer is not updated on this jump, so a changed server
                ' or autodiscover result has no effect until ewsService is cleared.
                If Not Me.ewsService Is Nothing Then
                    GoTo CheckMailbox
                End If

                Me.CurrentServer = sGetExchangeUrl
                If DebugMode Then TraceUtils.WriteLine("NWCRED URL Exchange: " & sGetExchangeUrl)

                Me.ewsService = New Service(sGetExchangeUrl, DirectCast(cred, System.Net.ICredentials))
                If DebugMode Then TraceUtils.WriteLine(String.Format("Setting impersonation to {0}", sMailbox))
                ' Impersonation is set before the probe, so the FindFolder runs against the
                ' impersonated mailbox and fails if the account may not impersonate it.
                Me.ewsService.ExchangeImpersonation = New Identity(sMailbox)
                Dim folderClassRestriction As IsEqualTo = New IsEqualTo(FolderPropertyPath.FolderClass, FolderClass.MailFolder)
                Dim findFolderResponse As FindFolderResponse = Me.ewsService.FindFolder(StandardFolder.MailboxRoot, folderClassRestriction)
                If Not findFolderResponse Is Nothing Then
                    vMajorVersion = findFolderResponse.ServerVersionInfo.MajorVersion
                    vMinorVersion = findFolderResponse.ServerVersionInfo.MinorVersion
                End If

                If DebugMode Then TraceUtils.WriteLine("NWCRED 1")
                ' In this branch KeepAlive is switched off after the probe, so the probe request
                ' itself uses the service's initial KeepAlive setting.
                Me.ewsService.KeepAlive = False
                If DebugMode Then TraceUtils.WriteLine("NWCRED 2")

                If Me.ewsMailbox Is Nothing Then
                    Me.ewsMailbox = New Mailbox(sMailbox)
                End If
                If DebugMode Then TraceUtils.WriteLine("NWCRED 3")
            End If

            ' In EWS-only mode the separate service mailbox is prepared after the main service
            ' exists but before version mapping. Because the GoTo jumps past this point, it only
            ' runs when a new ewsService was just created.
            If WorkModeEWSOnly Then
                InitServiceMailbox()
            End If

            Try
                ' Maps the probed version to a request version. For example, major 14 with minor 1
                ' gives Exchange2010_SP1, and major 14 with minor 3 falls to Case Else and gives
                ' Exchange2010_SP2. Major 8 gives Exchange2007_SP1, and major 15 gives
                ' Exchange2013.
                Select Case vMajorVersion
                    Case Is < 14
                        Me.ewsService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2007_SP1
                    Case 14
                        Try
                            Select Case vMinorVersion
                                Case 0
                                    Me.ewsService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2010
                                Case 1
                                    Me.ewsService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2010_SP1
                                Case 2
                                    Me.ewsService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2010_SP2
                                Case Else
                                    Me.ewsService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2010_SP2
                            End Select
                        Catch ex As Exception
                            Me.ewsService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2010_SP2
                        End Try
                    Case 15
                        Me.ewsService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2013
                    ' A major version above 15 leaves RequestServerVersion at whatever the new
                    ' Service object started with.
                    Case Else
                End Select
            Catch ex As Exception
                ' Any exception during the mapping falls back to Exchange2010_SP2 rather than
                ' aborting the session.
                Me.ewsService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2010_SP2
            End Try

' Reached both after a fresh setup and from the reuse jumps, so it runs on every successful path.
' It requires ewsMailbox to be non-Nothing; a reused service whose mailbox was never set throws
' here.
CheckMailbox:
            ' Addresses are compared case-insensitively via ToLower, so "A@x" and "a@x" count as
            ' the same mailbox. A different address swaps both the mailbox and the impersonated
            ' identity, letting one service serve several mailboxes in turn.
            If Me.ewsMailbox.EmailAddress.ToLower() <> sMailbox.ToLower() Then
                Me.ewsMailbox = New Mailbox(sMailbox)
                Me.ewsService.ExchangeImpersonation = New Identity(sMailbox)
            End If

        Catch ex As Exception
            ' Every failure, including autodiscover and FindFolder errors, is rethrown as a plain
            ' Exception. Its message embeds the full text of the original, but the original
            ' exception is not kept as InnerException.
            Throw New Exception(String.Format("ERROR InitSession2010: {0}", ex.ToString))
        End Try
        If DebugMode Then TraceUtils.WriteLine("Leave Initsession - Return True")
        ' Marks the session usable only after the whole setup succeeded; nothing on this path
        ' resets it to False.
        InitDone = True

        Return True
    End Function

    ''' <summary>
    ''' Sets up myServiceService and myServiceMailbox, a second connection that always uses the
    ''' stored NetworkCredential, without impersonation, and targets the EWSMail address. Both
    ''' objects are created only once and then kept across calls.
    ''' </summary>
    Private Sub InitServiceMailbox()

        Dim sServer As String = cSettings.ExchangeServer
        If Not String.IsNullOrEmpty(OtherServer) Then
            sServer = OtherServer
        End If

        Dim cred As New System.Net.NetworkCredential(Me.User, Me.Password, Me.Domain)

        Dim sGetExchangeUrl As String = String.Empty
        ' In EWS-only mode the host comes from EWSServerUrl, with the same scheme rule as the main
        ' URL; otherwise the OtherServer or ExchangeServer host is used.
        If Not WorkModeEWSOnly Then
            sGetExchangeUrl = CStr(IIf(cSettings.UseSSL2010, "https", "http")) & "://" & sServer & "/" & "ews/Exchange.asmx"
        Else
            sGetExchangeUrl = CStr(IIf(cSettings.UseSSL2010, "https", "http")) & "://" & cSettings.EWSServerUrl & "/" & "ews/Exchange.asmx"
        End If
        If DebugMode Then TraceUtils.WriteLine("InitServiceMailbox url1: " & sGetExchangeUrl)

        ' Autodiscover here is queried for the service mailbox address EWSMail, not for the user
        ' mailbox.
        If cSettings.MultiServer AndAlso Not WorkModeEWSOnly Then
            sGetExchangeUrl = GetAutoDiscoverOutlookInfoNWCred(cred, sServer, cSettings.EWSMail)
        End If

        ' The service, its probe and its version mapping are built only when no service object
        ' exists yet, so later URL or setting changes do not replace it.
        If Me.myServiceService Is Nothing Then

            If DebugMode Then TraceUtils.WriteLine("InitServiceMailbox NWCRED URL Exchange: " & sGetExchangeUrl)

            ' No ExchangeImpersonation is set, so requests on this service act as the credential's
            ' own account.
            Me.myServiceService = New Service(sGetExchangeUrl, DirectCast(cred, System.Net.ICredentials))

            Dim folderClassRestriction As IsEqualTo = New IsEqualTo(FolderPropertyPath.FolderClass, FolderClass.MailFolder)
            Dim findFolderResponse As FindFolderResponse = Me.myServiceService.FindFolder(StandardFolder.MailboxRoot, folderClassRestriction)
            Dim vMajorVersion, vMinorVersion As Integer
            If Not findFolderResponse Is Nothing Then
                vMajorVersion = findFolderResponse.ServerVersionInfo.MajorVersion
                vMinorVersion = findFolderResponse.ServerVersionInfo.MinorVersion
            End If

            If DebugMode Then TraceUtils.WriteLine("InitServiceMailbox NWCRED 1")
            Try
                ' Same mapping as in InitSession2010: a missing probe response leaves major 0 and
                ' gives Exchange2007_SP1, and a major above 15 keeps the service's initial value.
                Select Case vMajorVersion
                    Case Is < 14
                        Me.myServiceService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2007_SP1
                    Case 14
                        Try
                            Select Case vMinorVersion
                                Case 0
                                    Me.myServiceService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2010
                                Case 1
                                    Me.myServiceService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2010_SP1
                                Case 2
                                    Me.myServiceService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2010_SP2
                                Case Else
                                    Me.myServiceService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2010_SP2
                            End Select
                        Catch ex As Exception
                            Me.myServiceService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2010_SP2
                        End Try
                    Case 15
                        Me.myServiceService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2013
                    Case Else
                End Select
            Catch ex As Exception
                Me.myServiceService.RequestServerVersion = Independentsoft.Exchange.RequestServerVersion.Exchange2010_SP2
            End Try
        End If

        ' The mailbox is created independently of the service, so an existing myServiceMailbox is
        ' kept even when the service was just created.
        If Me.myServiceMailbox Is Nothing Then
            If DebugMode Then TraceUtils.WriteLine("InitServiceMailbox servicemailbox set to: " & cSettings.EWSMail)
            Me.myServiceMailbox = New Mailbox(cSettings.EWSMail)
        End If
    End Sub

    ''' <summary>
    ''' Unlike InitSession2010, this always builds a fresh ewsService and ewsMailbox, sets no
    ''' impersonation and runs no version probe, so RequestServerVersion keeps the service's initial
    ''' value. Errors are reported in a message box and returned as False instead of thrown, and the
    ''' branch is chosen by the UseWIAWebService property.
    ''' </summary>
    Public Function AuthenticateExternalUser2010(ByVal sMailbox As String, ByVal useWIA As Boolean) As Boolean
        Try
            If String.IsNullOrEmpty(sMailbox) Then
                Throw New Exception("Empty E-Mail Adress! Check Active Directory settings.")
            End If

            Dim sServer As String = cSettings.ExchangeServer
            If Not String.IsNullOrEmpty(OtherServer) Then
                sServer = OtherServer
            End If
            If Me.UseWIAWebService Then

                Dim credential As System.Net.ICredentials = System.Net.CredentialCache.DefaultCredentials
                Dim sGetExchangeUrl As String = String.Empty
                sGetExchangeUrl = CStr(IIf(cSettings.UseSSL2010, "https", "http")) & "://" & sServer & "/" & "ews/Exchange.asmx"
                If DebugMode Then TraceUtils.WriteLine("DEFCRED URL Exchange: " & sGetExchangeUrl)
                If cSettings.MultiServer Then
                    sGetExchangeUrl = GetAutoDiscoverOutlookInfoICred(credential, sServer, sMailbox)
                End If

                ' CurrentServer is updated each time, so a later InitSession2010 with the
                ' default-credentials branch can reuse this service if the URL matches.
                Me.CurrentServer = sGetExchangeUrl

                Me.ewsService = New Service(sGetExchangeUrl, credential)
                If DebugMode Then TraceUtils.WriteLine("DEFCRED 1")
                Me.ewsService.KeepAlive = False
                If DebugMode Then TraceUtils.WriteLine("DEFCRED 2")

                ' The mailbox is replaced unconditionally, unlike InitSession2010, which keeps an
                ' existing one until CheckMailbox compares addresses.
                Me.ewsMailbox = New Mailbox(sMailbox)
                If DebugMode Then TraceUtils.WriteLine("DEFCRED 3")
            Else

                Dim cred As New System.Net.NetworkCredential(Me.User, Me.Password, Me.Domain)
                Dim sGetExchangeUrl As String = String.Empty
                sGetExchangeUrl = CStr(IIf(cSettings.UseSSL2010, "https", "http")) & "://" & sServer & "/" & "ews/Exchange.asmx"

                ' As in InitSession2010, autodiscover is skipped in EWS-only mode for the
                ' explicit-credentials branch.
                If cSettings.MultiServer AndAlso Not WorkModeEWSOnly Then
                    sGetExchangeUrl = GetAutoDiscoverOutlookInfoNWCred(cred, sServer, sMailbox)
                End If

                Me.CurrentServer = sGetExchangeUrl
                If DebugMode Then TraceUtils.WriteLine("NWCRED URL Exchange: " & sGetExchangeUrl)

                Me.ewsService = New Service(sGetExchangeUrl, DirectCast(cred, System.Net.ICredentials))

                If DebugMode Then TraceUtils.WriteLine("NWCRED 1")
                Me.ewsService.KeepAlive = False
                If DebugMode Then TraceUtils.WriteLine("NWCRED 2")

                Me.ewsMailbox = New Mailbox(sMailbox)
                If DebugMode Then TraceUtils.WriteLine("NWCRED 3")

            End If
        Catch ex As Exception
            ' The message box blocks until dismissed, so this method must run where a UI message
            ' loop is available.
            MessageBox.Show(String.Format("ERROR InitSession2010: {0}", ex.ToString))
            ' Clearing the service makes the next InitSession2010 build and probe a new one
            ' instead of jumping to CheckMailbox. ewsMailbox and InitDone keep their previous
            ' values.
            Me.ewsService = Nothing
            Return False
        End Try
        If DebugMode Then TraceUtils.WriteLine("Leave Initsession - Return True")
        InitDone = True

        Return True
    End Function

    ''' <summary>
    ''' Asks the autodiscover endpoint for the Outlook provider settings of one mailbox with
    ''' explicit credentials. It returns the ExchangeWebServiceUrl reported there and logs most
    ''' other fields. The result is the empty string when the response has no Account or no
    ''' ExchangeProtocol.
    ''' </summary>
    Private Function GetAutoDiscoverOutlookInfoNWCred(ByVal credential As System.Net.NetworkCredential, ByVal Server As String, ByVal mailbox As String) As String
        TraceUtils.WriteLine("---Autodiscover Outlook START GetAutoDiscoverOutlookInfoNWCred ---")
        ' The autodiscover URL always uses https, regardless of UseSSL2010: the scheme, then the
        ' server, then "/autodiscover/autodiscover.xml".
        Dim sAutoDiscoverURL As String = String.Format("https://{0}/autodiscover/autodiscover.xml", Server)
        Dim sResult As String = String.Empty
        Dim autodiscoverService As New Independentsoft.Exchange.Autodiscover.AutodiscoverService(sAutoDiscoverURL, DirectCast(credential, System.Net.ICredentials))

        Try
            ' The only network call in this method; the rest only reads the returned provider
            ' object.
            Dim provider As Independentsoft.Exchange.Autodiscover.OutlookProvider = autodiscoverService.AutodiscoverOutlookProvider(mailbox)

            ' User details are written to the trace only and do not affect the result.
            If Not provider.User Is Nothing Then
                With provider.User
                    TraceUtils.WriteLine("DisplayName = " & .DisplayName)
                    TraceUtils.WriteLine("DeploymentId = " & .DeploymentId)
                    TraceUtils.WriteLine("LegacyDN = " & .LegacyDN)
                End With
            End If

            If Not provider.Account Is Nothing Then
                With provider.Account
                    Dim exchangeProtocol As Independentsoft.Exchange.Autodiscover.ExchangeProtocol = .ExchangeProtocol
                    Dim webProtocol As Independentsoft.Exchange.Autodiscover.WebProtocol = .WebProtocol

                    If Not exchangeProtocol Is Nothing Then
                        TraceUtils.WriteLine("Server = " & exchangeProtocol.Server)
                        TraceUtils.WriteLine("ServerDN = " & exchangeProtocol.ServerDN)
                        TraceUtils.WriteLine("ServerVersion = " & exchangeProtocol.ServerVersion)
                        TraceUtils.WriteLine("ActiveDirectory = " & exchangeProtocol.ActiveDirectory)
                        TraceUtils.WriteLine("AuthenticationPackage = " & CStr(exchangeProtocol.AuthenticationPackage))
                        TraceUtils.WriteLine("MailboxDatabaseLegacyDN = " & exchangeProtocol.MailboxDatabaseLegacyDN)
                        TraceUtils.WriteLine("AvailabilityServiceUrl = " & exchangeProtocol.AvailabilityServiceUrl)
                        ' This is the only value taken from the response; every other field below
                        ' is only logged.
                        sResult = exchangeProtocol.ExchangeWebServiceUrl
                        TraceUtils.WriteLine("ExchangeWebServiceUrl = " & exchangeProtocol.ExchangeWebServiceUrl)
                        TraceUtils.WriteLine("OfflineAddressBookUrl = " & exchangeProtocol.OfflineAddressBookUrl)
                        TraceUtils.WriteLine("OutOfOfficeUrl = " & exchangeProtocol.OutOfOfficeUrl)
                        TraceUtils.WriteLine("UnifiedMessagingServiceUrl = " & exchangeProtocol.UnifiedMessagingServiceUrl)
                    End If

                    ' Web access URLs are only traced. Internal and external lists are walked the
                    ' same way, each URL followed by its authentication methods.
                    If Not webProtocol Is Nothing Then
                        'Some simplification utilized here
                        If Not webProtocol.InternalAccess Is Nothing Then
                            Dim urls As System.Collections.Generic.IList(Of Independentsoft.Exchange.Autodiscover.OutlookWebAccessUrl) = webProtocol.InternalAccess.OutlookWebAccessUrls

                            For i As Integer = 0 To urls.Count - 1
                                TraceUtils.WriteLine("OWA Url = " & urls.Item(i).Url)

                                For j As Integer = 0 To urls.Item(i).AuthenticationMethods.Count - 1
                                    TraceUtils.WriteLine("OWA Authentication = " & urls.Item(i).AuthenticationMethods(j).ToString())
                                Next
                            Next
                        End If

                        If Not webProtocol.ExternalAccess Is Nothing Then
                            Dim urls As System.Collections.Generic.IList(Of Independentsoft.Exchange.Autodiscover.OutlookWebAccessUrl) = webProtocol.ExternalAccess.OutlookWebAccessUrls

                            For i As Integer = 0 To urls.Count - 1
                                ' External OWA URLs are written to the console output rather than
                                ' to TraceUtils, while their authentication methods still go to
                                ' the trace.
                                Console.WriteLine("OWA Url = " & urls.Item(i).Url)

                                For j As Integer = 0 To urls.Item(i).AuthenticationMethods.Count - 1
                                    TraceUtils.WriteLine("OWA Authentication = " & urls.Item(i).AuthenticationMethods(j).ToString())
                                Next
                            Next
                        End If
                    End If
                End With
            End If
            TraceUtils.WriteLine("---Autodiscover Outlook END --- Return value: " & sResult)
            Return sResult
        Catch ex As Independentsoft.Exchange.Autodiscover.AutodiscoverException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as GetAutoDiscoverOutlookInfoNWCred, but it takes any ICredentials, so the
    ''' default Windows credentials can be passed. It follows the same https-only URL rule, the same
    ''' empty-string result when no ExchangeProtocol is reported, and the same error conversion.
    ''' </summary>
    Private Function GetAutoDiscoverOutlookInfoICred(ByVal credential As System.Net.ICredentials, ByVal Server As String, ByVal mailbox As String) As String
        TraceUtils.WriteLine("---Autodiscover Outlook START GetAutoDiscoverOutlookInfoICred ---")
        Dim sAutoDiscoverURL As String = String.Format("https://{0}/autodiscover/autodiscover.xml", Server)
        Dim sResult As String = String.Empty
        ' The credential object is passed straight to the autodiscover service, so the lookup
        ' authenticates exactly as the later EWS service will.
        Dim autodiscoverService As New Independentsoft.Exchange.Autodiscover.AutodiscoverService(sAutoDiscoverURL, credential)

        Try
            Dim provider As Independentsoft.Exchange.Autodiscover.OutlookProvider = autodiscoverService.AutodiscoverOutlookProvider(mailbox)

            If Not provider.User Is Nothing Then
                With provider.User
                    TraceUtils.WriteLine("DisplayName = " & .DisplayName)
                    TraceUtils.WriteLine("DeploymentId = " & .DeploymentId)
                    TraceUtils.WriteLine("LegacyDN = " & .LegacyDN)
                End With
            End If

            If Not provider.Account Is Nothing Then
                With provider.Account
                    Dim exchangeProtocol As Independentsoft.Exchange.Autodiscover.ExchangeProtocol = .ExchangeProtocol
                    Dim webProtocol As Independentsoft.Exchange.Autodiscover.WebProtocol = .WebProtocol

                    If Not exchangeProtocol Is Nothing Then
                        TraceUtils.WriteLine("Server = " & exchangeProtocol.Server)
                        TraceUtils.WriteLine("ServerDN = " & exchangeProtocol.ServerDN)
                        TraceUtils.WriteLine("ServerVersion = " & exchangeProtocol.ServerVersion)
                        TraceUtils.WriteLine("ActiveDirectory = " & exchangeProtocol.ActiveDirectory)
                        TraceUtils.WriteLine("AuthenticationPackage = " & CStr(exchangeProtocol.AuthenticationPackage))
                        TraceUtils.WriteLine("MailboxDatabaseLegacyDN = " & exchangeProtocol.MailboxDatabaseLegacyDN)
                        TraceUtils.WriteLine("AvailabilityServiceUrl = " & exchangeProtocol.AvailabilityServiceUrl)
                        ' The EWS URL reported for the mailbox becomes the service URL that
                        ' InitSession2010 and AuthenticateExternalUser2010 use in multi-server
                        ' mode.
                        sResult = exchangeProtocol.ExchangeWebServiceUrl
                        TraceUtils.WriteLine("ExchangeWebServiceUrl = " & exchangeProtocol.ExchangeWebServiceUrl)
                        TraceUtils.WriteLine("OfflineAddressBookUrl = " & exchangeProtocol.OfflineAddressBookUrl)
                        TraceUtils.WriteLine("OutOfOfficeUrl = " & exchangeProtocol.OutOfOfficeUrl)
                        TraceUtils.WriteLine("UnifiedMessagingServiceUrl = " & exchangeProtocol.UnifiedMessagingServiceUrl)
                    End If

                    If Not webProtocol Is Nothing Then
                        'Some simplification utilized here
                        If Not webProtocol.InternalAccess Is Nothing Then
                            Dim urls As System.Collections.Generic.IList(Of Independentsoft.Exchange.Autodiscover.OutlookWebAccessUrl) = webProtocol.InternalAccess.OutlookWebAccessUrls

                            For i As Integer = 0 To urls.Count - 1
                                TraceUtils.WriteLine("OWA Url = " & urls.Item(i).Url)

                                For j As Integer = 0 To urls.Item(i).AuthenticationMethods.Count - 1
                                    TraceUtils.WriteLine("OWA Authentication = " & urls.Item(i).AuthenticationMethods(j).ToString())
                                Next
                            Next
                        End If

                        If Not webProtocol.ExternalAccess Is Nothing Then
                            Dim urls As System.Collections.Generic.IList(Of Independentsoft.Exchange.Autodiscover.OutlookWebAccessUrl) = webProtocol.ExternalAccess.OutlookWebAccessUrls

                            For i As Integer = 0 To urls.Count - 1
                                Console.WriteLine("OWA Url = " & urls.Item(i).Url)

                                For j As Integer = 0 To urls.Item(i).AuthenticationMethods.Count - 1
                                    TraceUtils.WriteLine("OWA Authentication = " & urls.Item(i).AuthenticationMethods(j).ToString())
                                Next
                            Next
                        End If
                    End If
                End With
            End If
            TraceUtils.WriteLine("---Autodiscover Outlook END --- Return value: " & sResult)
            Return sResult
        Catch ex As Independentsoft.Exchange.Autodiscover.AutodiscoverException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)
        End Try

    End Function

End Class
