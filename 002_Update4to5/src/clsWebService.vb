' Opens Exchange Web Services sessions through the Independentsoft.Exchange library and keeps them
' in public fields for other code to use. InitSession2010 builds or reuses ewsService and
' ewsMailbox for one mailbox, probes the Inbox to learn the server version, and maps that version
' onto RequestServerVersion. In WorkModeEWSOnly it also calls InitServiceMailbox, which builds a
' second session, myServiceService with myServiceMailbox, for the cSettings.EWSMail account.
' AuthenticateExternalUser2010 rebuilds ewsService and ewsMailbox without probing the server. When
' cSettings.MultiServer is set, the endpoint URL can be replaced by the web service URL that
' GetAutoDiscoverOutlookInfoNWCred reads from an autodiscover response.
Imports System.Xml
Imports System.Net
Imports Independentsoft.Exchange
Imports Independentsoft.Exchange.Autodiscover

Partial Public Class clsWebService
    Private xmlFormattingExchange As Formatting = Formatting.None
    Private xmlServiceVersion As String = "1.0"

    Public Event BgwInfo As BgwInfoEventHandler
    Public Event ReadDone As ReadDoneEventHandler

    Public Property User As String
    Public Property Password As String
    Public Property Domain As String
    Public Property UseWIAWebService As Boolean
    ''' <summary>
    ''' URL of the last ewsService built by InitSession2010 or AuthenticateExternalUser2010. The
    ''' default-credentials branch of InitSession2010 compares it with the newly derived URL to
    ''' decide whether to rebuild.
    ''' </summary>
    Public Property CurrentServer As String

    ''' <summary>
    ''' Main session state, shared by every method here. A service that already exists is reused by
    ''' InitSession2010, while AuthenticateExternalUser2010 replaces it and clears it to Nothing on
    ''' failure.
    ''' </summary>
    Public ewsService As Independentsoft.Exchange.Service
    Public ewsMailbox As Mailbox
    ''' <summary>
    ''' Second session for the cSettings.EWSMail account. It is built at most once by
    ''' InitServiceMailbox and never gets an impersonation identity.
    ''' </summary>
    Public myServiceService As Independentsoft.Exchange.Service
    Public myServiceMailbox As Mailbox
    ''' <summary>
    ''' Set to True only after InitSession2010 or AuthenticateExternalUser2010 completes without
    ''' error.
    ''' </summary>
    Public Property InitDone As Boolean = False

    ''' <summary>
    ''' Only stores the credentials and the authentication choice. No connection is made until one
    ''' of the init methods runs.
    ''' </summary>
    Public Sub New(ByVal sUser As String, ByVal sPassword As String, ByVal sDomain As String, ByVal bUseWIA As Boolean)
        Me.User = sUser
        Me.Password = sPassword
        Me.Domain = sDomain
        Me.UseWIAWebService = bUseWIA
    End Sub

    ''' <summary>
    ''' Returns True whenever it returns at all. Every failure, including one from autodiscover or
    ''' the Inbox probe, is rethrown wrapped in a new Exception, so callers must catch it instead of
    ''' testing for False.
    ''' </summary>
    Public Function InitSession2010(ByVal sMailbox As String) As Boolean

        Dim majorVersion As Integer
        Dim minorVersion As Integer
        Dim sessionCreated As Boolean = False
        Try
            ' Rejects Nothing or empty input before any network call is made.
            If String.IsNullOrEmpty(sMailbox) Then
                Throw New Exception("Empty E-Mail Adress! Check Active Directory settings.")
            End If

            Dim theserver As String = cSettings.ExchangeServer
            Dim sURL As String
            ' A non-empty modConvert4to5.OtherServer takes precedence over
            ' cSettings.ExchangeServer for both the direct URL and autodiscover.
            If Not String.IsNullOrEmpty(modConvert4to5.OtherServer) Then
                theserver = modConvert4to5.OtherServer
            End If

            If Me.UseWIAWebService Then
                Dim credentials As ICredentials = System.Net.CredentialCache.DefaultCredentials
                sURL = String.Empty
                ' The scheme comes from cSettings.UseSSL2010 and is followed by the server name
                ' and the fixed /ews/Exchange.asmx path.
                sURL = CStr(IIf(cSettings.UseSSL2010, "https", "http")) & "://" & theserver & "/ews/Exchange.asmx"
                If DebugMode Then TraceUtils.WriteLine("DEFCRED URL Exchange: " & sURL)

                ' With MultiServer the autodiscover result replaces the direct URL completely.
                If cSettings.MultiServer Then
                    ' Autodiscover info 
                    Dim autodiscoverURL As String = GetAutoDiscoverOutlookInfoICred(credentials, theserver, sMailbox)
                    sURL = autodiscoverURL
                End If

                ' Builds a new service when none exists or the URL differs from CurrentServer.
                ' When a service for the same URL exists, nothing is rebuilt, sessionCreated
                ' stays False, and the version mapping below is skipped.
                If ewsService Is Nothing OrElse Me.CurrentServer <> sURL Then
                    Me.CurrentServer = sURL

                    ewsService = New Independentsoft.Exchange.Service(sURL, credentials)
                    If DebugMode Then TraceUtils.WriteLine("DEFCRED 1")
                    ewsService.KeepAlive = False
                    ' The FindFolder call on the Inbox is a probe: its folders are discarded and
                    ' only ServerVersionInfo is read.
                    Dim resFolder As New IsEqualTo(FolderPropertyPath.FolderClass, FolderClass.MailFolder)
                    Dim findFolderResponse As FindFolderResponse = ewsService.FindFolder(StandardFolder.Inbox, resFolder)
                    ' If the probe returns Nothing, majorVersion stays 0, so the mapping below
                    ' falls into Case < 14 and selects Exchange2007_SP1.
                    If findFolderResponse IsNot Nothing Then
                        majorVersion = findFolderResponse.ServerVersionInfo.MajorVersion
                        minorVersion = findFolderResponse.ServerVersionInfo.MinorVersion
                    End If
                    If DebugMode Then TraceUtils.WriteLine("DEFCRED 2")
                    ' An existing ewsMailbox is kept here; the address check near the end of the
                    ' method replaces it if it belongs to a different mailbox.
                    If ewsMailbox Is Nothing Then
                        ewsMailbox = New Mailbox(sMailbox)
                        If DebugMode Then TraceUtils.WriteLine("DEFCRED 3")
                    End If
                    sessionCreated = True
                End If


            Else
                ' Explicit credentials built from User, Password and Domain, used with
                ' impersonation of the target mailbox.
                Dim credential As New System.Net.NetworkCredential(User, Me.Password, Me.Domain)
                sURL = String.Empty
                sURL = CStr(IIf(cSettings.UseSSL2010, "https", "http")) & "://" & theserver & "/ews/Exchange.asmx"

                If cSettings.MultiServer Then
                    ' Autodiscover info 
                    If Not WorkModeEWSOnly Then
                        ' Skipped in WorkModeEWSOnly, so the direct server URL is used in that
                        ' mode.
                        Dim autodiscoverURL As String = GetAutoDiscoverOutlookInfoNWCred(credential, theserver, sMailbox)
                        sURL = autodiscoverURL
                    Else
                        'Exchange 2013 doesn't support autodiscover for exchange impersonalisation - so we use the real server to process the requests
                    End If
                End If

                ' Unlike the default-credentials branch, this one rebuilds only when no service
                ' exists. A service already built for another URL or by
                ' AuthenticateExternalUser2010 is reused as is.
                If ewsService Is Nothing Then
                    Me.CurrentServer = sURL

                    If DebugMode Then TraceUtils.WriteLine("NWCRED URL Exchange: " & sURL)
                    ewsService = New Independentsoft.Exchange.Service(sURL, credential)
                    If DebugMode Then TraceUtils.WriteLine(String.Format("Setting impersonation to {0}", sMailbox))
                    ' Impersonation is set before the probe, so FindFolder reads the Inbox of
                    ' sMailbox rather than that of the credential's own account.
                    ewsService.ExchangeImpersonation = New Independentsoft.Exchange.Identity(sMailbox)

                    Dim resFolder As New IsEqualTo(FolderPropertyPath.FolderClass, FolderClass.MailFolder)
                    Dim findFolderResponse As FindFolderResponse = ewsService.FindFolder(StandardFolder.Inbox, resFolder)
                    If findFolderResponse IsNot Nothing Then
                        majorVersion = findFolderResponse.ServerVersionInfo.MajorVersion
                        minorVersion = findFolderResponse.ServerVersionInfo.MinorVersion
                    End If
                    If DebugMode Then TraceUtils.WriteLine("NWCRED 1")

                    ewsService.KeepAlive = False

                    If DebugMode Then TraceUtils.WriteLine("NWCRED 2")

                    If ewsMailbox Is Nothing Then
                        ewsMailbox = New Mailbox(sMailbox)
                        If DebugMode Then TraceUtils.WriteLine("NWCRED 3")
                    End If
                    sessionCreated = True
                End If
            End If

            ' Version mapping and the service session run only when a new ewsService was built in
            ' this call; a reused service keeps its earlier RequestServerVersion.
            If sessionCreated Then
                If WorkModeEWSOnly Then
                    ' Runs before the version mapping. CurrentServer stays the user session's URL.
                    InitServiceMailbox()  'needed to connect to service for required rights on public folder
                End If

                Try
                    ' Examples: major 14 with minor 1 gives Exchange2010_SP1; major 14 with minor
                    ' 5 falls to Case Else and gives Exchange2010_SP2; major 15 gives
                    ' Exchange2013.
                    Select Case majorVersion
                        Case < 14
                            ewsService.RequestServerVersion = RequestServerVersion.Exchange2007_SP1
                        Case 14
                            Try
                                Select Case minorVersion
                                    Case 0
                                        ewsService.RequestServerVersion = RequestServerVersion.Exchange2010
                                    Case 1
                                        ewsService.RequestServerVersion = RequestServerVersion.Exchange2010_SP1
                                    Case 2 'Probably doesn't yet work for SP2 because NET API doesn't support it yet
                                        ewsService.RequestServerVersion = RequestServerVersion.Exchange2010_SP2
                                    Case Else
                                        ewsService.RequestServerVersion = RequestServerVersion.Exchange2010_SP2
                                End Select
                            Catch ex As Exception
                                ewsService.RequestServerVersion = RequestServerVersion.Exchange2010_SP2
                            End Try
                        Case 15
                            ewsService.RequestServerVersion = RequestServerVersion.Exchange2013
                        ' Any major version above 15 leaves RequestServerVersion unchanged.
                        Case Else
                    End Select
                Catch ex As Exception
                    'might fail if we are connected
                    'we are only connected to myService
                    ewsService.RequestServerVersion = RequestServerVersion.Exchange2010_SP2
                End Try
            End If

            ' Runs even when the session was reused. The comparison ignores case, so asking for
            ' the same address in different case keeps the session, while a different address
            ' swaps the mailbox and sets impersonation to it, in either credential mode.
            If ewsMailbox.EmailAddress.ToLower <> sMailbox.ToLower Then
                ewsMailbox = New Independentsoft.Exchange.Mailbox(sMailbox)
                ewsService.ExchangeImpersonation = New Independentsoft.Exchange.Identity(sMailbox)
            End If

        Catch ex As Exception
            ' ex.ToString keeps the inner stack trace in the new message, but the original
            ' exception type is lost.
            Throw New Exception(String.Format("ERROR InitSession2010: {0}", ex.ToString))
        End Try
        If DebugMode Then TraceUtils.WriteLine("Leave Initsession - Return True")
        Me.InitDone = True
        Return True
    End Function

    ''' <summary>
    ''' Builds the service-account session once. Later calls only fill in myServiceMailbox if it is
    ''' still Nothing and never rebuild myServiceService, even when the settings change.
    ''' </summary>
    Private Sub InitServiceMailbox()
        'only call if myService is needed
        Dim theserver As String = cSettings.ExchangeServer
        Dim majorVersion As Integer
        Dim minorVersion As Integer
        If Not String.IsNullOrEmpty(modConvert4to5.OtherServer) Then theserver = modConvert4to5.OtherServer
        Dim credential As New System.Net.NetworkCredential(User, Me.Password, Me.Domain)
        Dim sURL As String = String.Empty
        ' Outside WorkModeEWSOnly the URL is built from the same server as the user session; in
        ' WorkModeEWSOnly it is built from cSettings.EWSServerUrl instead.
        If Not WorkModeEWSOnly Then  'we have a working EWS server but we will set mailbox below
            sURL = CStr(IIf(cSettings.UseSSL2010, "https", "http")) & "://" & theserver & "/ews/Exchange.asmx"
        Else   'we don't have a working EWS server - use the service
            sURL = CStr(IIf(cSettings.UseSSL2010, "https", "http")) & "://" & cSettings.EWSServerUrl & "/ews/Exchange.asmx"
        End If
        If DebugMode Then TraceUtils.WriteLine("InitServiceMailbox url1: " & sURL)
        ' Autodiscover here runs for cSettings.EWSMail rather than the user's mailbox, and only
        ' outside WorkModeEWSOnly.
        If cSettings.MultiServer Then
            ' Autodiscover info 
            If Not WorkModeEWSOnly Then
                Dim autodiscoverURL As String = GetAutoDiscoverOutlookInfoNWCred(credential, theserver, cSettings.EWSMail)
                sURL = autodiscoverURL

            End If
        End If
        If myServiceService Is Nothing Then   'serviceService is nothing if not InitSession() or InitServiceMailbox has not been called 
            'we should also set myServiceMailbox
            If DebugMode Then TraceUtils.WriteLine("InitServiceMailbox NWCRED URL Exchange: " & sURL)
            myServiceService = New Independentsoft.Exchange.Service(sURL, credential)
            Dim resFolderR As New IsEqualTo(FolderPropertyPath.FolderClass, FolderClass.MailFolder)
            ' Same Inbox probe and version mapping as in InitSession2010. Without impersonation it
            ' reads the EWSMail account's own Inbox, and a Nothing response again leads to
            ' Exchange2007_SP1.
            Dim findFolderResponseR As FindFolderResponse = myServiceService.FindFolder(StandardFolder.Inbox, resFolderR)
            If findFolderResponseR IsNot Nothing Then
                majorVersion = findFolderResponseR.ServerVersionInfo.MajorVersion
                minorVersion = findFolderResponseR.ServerVersionInfo.MinorVersion
            End If
            If DebugMode Then TraceUtils.WriteLine("InitServiceMailbox NWCRED 1")
            Try
                Select Case majorVersion
                    Case < 14
                        myServiceService.RequestServerVersion = RequestServerVersion.Exchange2007_SP1
                    Case 14
                        Try
                            Select Case minorVersion
                                Case 0
                                    myServiceService.RequestServerVersion = RequestServerVersion.Exchange2010
                                Case 1
                                    myServiceService.RequestServerVersion = RequestServerVersion.Exchange2010_SP1
                                Case 2 'Probably doesn't yet work for SP2 because NET API doesn't support it yet
                                    myServiceService.RequestServerVersion = RequestServerVersion.Exchange2010_SP2
                                Case Else
                                    myServiceService.RequestServerVersion = RequestServerVersion.Exchange2010_SP2
                            End Select
                        Catch ex As Exception
                            myServiceService.RequestServerVersion = RequestServerVersion.Exchange2010_SP2
                        End Try
                    Case 15
                        myServiceService.RequestServerVersion = RequestServerVersion.Exchange2013
                    Case Else
                End Select
            Catch ex As Exception
                'might fail if we are connected
                'we are only connected to myService
                myServiceService.RequestServerVersion = RequestServerVersion.Exchange2010_SP2
            End Try
        End If
        ' Created independently of the service, so a service that already exists still gets its
        ' mailbox on a later call.
        If myServiceMailbox Is Nothing Then
            If DebugMode Then TraceUtils.WriteLine("InitServiceMailbox servicemailbox set to: " & cSettings.EWSMail)
            myServiceMailbox = New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
        End If
    End Sub

    ''' <summary>
    ''' Always discards any existing ewsService and ewsMailbox and builds new ones. It performs no
    ''' probe, no version mapping and no impersonation, so the service keeps the library's default
    ''' RequestServerVersion.
    ''' </summary>
    Public Function AuthenticateExternalUser2010(ByVal sMailbox As String, ByVal useWIA As Boolean) As Boolean

        Try
            If String.IsNullOrEmpty(sMailbox) Then

                Throw New Exception("Empty E-Mail Adress! Check Active Directory settings.")
            End If

            Dim theserver As String = cSettings.ExchangeServer
            Dim sURL As String
            If Not String.IsNullOrEmpty(modConvert4to5.OtherServer) Then
                theserver = modConvert4to5.OtherServer
            End If

            If Me.UseWIAWebService Then
                Dim credentials As ICredentials = System.Net.CredentialCache.DefaultCredentials
                sURL = String.Empty
                sURL = CStr(IIf(cSettings.UseSSL2010, "https", "http")) & "://" & theserver & "/ews/Exchange.asmx"
                If DebugMode Then TraceUtils.WriteLine("DEFCRED URL Exchange: " & sURL)

                If cSettings.MultiServer Then
                    ' Autodiscover info 
                    Dim autodiscoverURL As String = GetAutoDiscoverOutlookInfoICred(credentials, theserver, sMailbox)
                    sURL = autodiscoverURL
                End If

                ' CurrentServer is updated, so a following InitSession2010 with default
                ' credentials and the same URL reuses this service without probing.
                Me.CurrentServer = sURL
                ewsService = New Independentsoft.Exchange.Service(sURL, credentials)
                If DebugMode Then TraceUtils.WriteLine("DEFCRED 1")
                ewsService.KeepAlive = False
                If DebugMode Then TraceUtils.WriteLine("DEFCRED 2")
                ' The mailbox is replaced unconditionally, unlike in InitSession2010.
                ewsMailbox = New Mailbox(sMailbox)
                If DebugMode Then TraceUtils.WriteLine("DEFCRED 3")

            Else
                Dim credential As New System.Net.NetworkCredential(User, Me.Password, Me.Domain)
                sURL = String.Empty
                sURL = CStr(IIf(cSettings.UseSSL2010, "https", "http")) & "://" & theserver & "/ews/Exchange.asmx"

                If cSettings.MultiServer Then
                    ' Autodiscover info 
                    If Not WorkModeEWSOnly Then
                        Dim autodiscoverURL As String = GetAutoDiscoverOutlookInfoNWCred(credential, theserver, sMailbox)
                        sURL = autodiscoverURL
                    Else
                        'Exchange 2013 doesn't support autodiscover for exchange impersonalisation - so we use the real server to process the requests
                    End If
                End If


                Me.CurrentServer = sURL

                If DebugMode Then TraceUtils.WriteLine("NWCRED URL Exchange: " & sURL)
                ewsService = New Independentsoft.Exchange.Service(sURL, credential)
                If DebugMode Then TraceUtils.WriteLine("NWCRED 1")

                ewsService.KeepAlive = False

                If DebugMode Then TraceUtils.WriteLine("NWCRED 2")

                ewsMailbox = New Mailbox(sMailbox)
                If DebugMode Then TraceUtils.WriteLine("NWCRED 3")

            End If

        Catch ex As Exception
            ' Errors are shown to the user instead of being thrown. ewsService is cleared so a
            ' later InitSession2010 builds a fresh one, and InitDone is left unchanged.
            MessageBox.Show(String.Format("ERROR InitSession2010: {0}", ex.ToString))
            ewsService = Nothing
            Return False
        End Try
        If DebugMode Then TraceUtils.WriteLine("Leave Initsession - Return True")
        Me.InitDone = True
        Return True
    End Function

    ''' <summary>
    ''' Returns the EWS URL from the autodiscover Outlook provider, or an empty string when the
    ''' response has no Account or no ExchangeProtocol. Everything else it reads is only written to
    ''' the trace.
    ''' </summary>
    Private Function GetAutoDiscoverOutlookInfoNWCred(ByVal credential As System.Net.NetworkCredential, ByVal Server As String, ByVal mailbox As String) As String
        TraceUtils.WriteLine("---Autodiscover Outlook START GetAutoDiscoverOutlookInfoNWCred ---")

        ' Autodiscover always uses https and the fixed autodiscover path, whatever
        ' cSettings.UseSSL2010 says.
        Dim url As String = String.Format("https://{0}/autodiscover/autodiscover.xml", Server)
        Dim strExchangewebserviceURL As String = String.Empty
        Dim service As New Independentsoft.Exchange.Autodiscover.AutodiscoverService(url, credential)

        Try

            ' The library call returns the provider; autodiscover and network errors are caught
            ' below.
            Dim provider As Independentsoft.Exchange.Autodiscover.OutlookProvider = service.AutodiscoverOutlookProvider(mailbox)

            If provider.User IsNot Nothing Then
                Dim autodiscoverUser As Independentsoft.Exchange.Autodiscover.User = provider.User
                TraceUtils.WriteLine("DisplayName = " & autodiscoverUser.DisplayName)
                TraceUtils.WriteLine("DeploymentId = " & autodiscoverUser.DeploymentId)
                TraceUtils.WriteLine("LegacyDN = " & autodiscoverUser.LegacyDN)
            End If

            If provider.Account IsNot Nothing Then
                Dim account As Independentsoft.Exchange.Autodiscover.Account = provider.Account

                Dim exchangeProtocol As Independentsoft.Exchange.Autodiscover.ExchangeProtocol = account.ExchangeProtocol
                Dim webProtocol As Independentsoft.Exchange.Autodiscover.WebProtocol = account.WebProtocol

                If exchangeProtocol IsNot Nothing Then
                    TraceUtils.WriteLine("Server = " & exchangeProtocol.Server)
                    TraceUtils.WriteLine("ServerDN = " & exchangeProtocol.ServerDN)
                    TraceUtils.WriteLine("ServerVersion = " & exchangeProtocol.ServerVersion)
                    TraceUtils.WriteLine("ActiveDirectory = " & exchangeProtocol.ActiveDirectory)
                    TraceUtils.WriteLine("AuthenticationPackage = " & exchangeProtocol.AuthenticationPackage)
                    TraceUtils.WriteLine("MailboxDatabaseLegacyDN = " & exchangeProtocol.MailboxDatabaseLegacyDN)
                    TraceUtils.WriteLine("AvailabilityServiceUrl = " & exchangeProtocol.AvailabilityServiceUrl)
                    ' This is the only value taken from the response; it becomes the session URL
                    ' in the callers.
                    strExchangewebserviceURL = exchangeProtocol.ExchangeWebServiceUrl
                    TraceUtils.WriteLine("ExchangeWebServiceUrl = " & exchangeProtocol.ExchangeWebServiceUrl)
                    TraceUtils.WriteLine("OfflineAddressBookUrl = " & exchangeProtocol.OfflineAddressBookUrl)
                    TraceUtils.WriteLine("OutOfOfficeUrl = " & exchangeProtocol.OutOfOfficeUrl)
                    TraceUtils.WriteLine("UnifiedMessagingServiceUrl = " & exchangeProtocol.UnifiedMessagingServiceUrl)
                End If

                If webProtocol IsNot Nothing Then
                    If webProtocol.InternalAccess IsNot Nothing Then
                        ' The OWA URL lists are only traced, for diagnostics.
                        Dim owaUrls As System.Collections.Generic.IList(Of OutlookWebAccessUrl) = webProtocol.InternalAccess.OutlookWebAccessUrls

                        For i As Integer = 0 To owaUrls.Count - 1
                            TraceUtils.WriteLine("OWA Url = " & owaUrls.Item(i).Url)

                            For a As Integer = 0 To owaUrls.Item(i).AuthenticationMethods.Count - 1
                                TraceUtils.WriteLine("OWA Authentication = " & owaUrls.Item(i).AuthenticationMethods.Item(a).ToString)
                            Next
                        Next
                    End If

                    If webProtocol.ExternalAccess IsNot Nothing Then
                        Dim owaUrls As System.Collections.Generic.IList(Of OutlookWebAccessUrl) = webProtocol.ExternalAccess.OutlookWebAccessUrls

                        For i As Integer = 0 To owaUrls.Count - 1
                            Console.WriteLine("OWA Url = " & owaUrls.Item(i).Url)

                            For a As Integer = 0 To owaUrls.Item(i).AuthenticationMethods.Count - 1
                                TraceUtils.WriteLine("OWA Authentication = " & owaUrls.Item(i).AuthenticationMethods.Item(a).ToString)
                            Next
                        Next
                    End If
                End If
            End If
            TraceUtils.WriteLine("---Autodiscover Outlook END --- Return value: " & strExchangewebserviceURL)
            ' An empty return value reaches the callers unchanged and becomes the service URL
            ' there.
            Return strExchangewebserviceURL

        Catch exc As Independentsoft.Exchange.Autodiscover.AutodiscoverException
            TraceUtils.WriteLine("Error: " & exc.Message)
            ' Only the message survives the rethrow; exceptions of other types pass through
            ' unwrapped.
            Throw New Exception(exc.Message.ToString)
        Catch exc As System.Net.WebException
            TraceUtils.WriteLine("Error: " & exc.Message)
            Throw New Exception(exc.Message.ToString)
        End Try
    End Function
End Class
