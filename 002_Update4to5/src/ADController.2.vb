' Connects to Active Directory through a chosen domain controller, finds the Exchange mailbox
' stores of one server, and reads and writes user, group and forwarding data for the rest of the
' program. The constructor runs Init, which picks a controller from a keyword or host held in
' LastSucessFullADController, binds the domain root and the configuration naming context, and
' collects store DNs into _homeMDB. The query methods search from the shared root entry returned
' by GetDirectoryObject, or from UseOtherLdap when it is set, and turn each hit into a User or
' Group through FetchTheUser, FetchGroup or FetchGroupAsUser. Most listings drop system mailboxes
' by name prefix, and let the configured extension attribute force an object out with "-" or back
' in with "+". Writes bind a fresh entry for the target DN with the stored credentials and commit
' at once.
Imports System.DirectoryServices
Public Class ADController
    Private _adController As String
    Private _domainName As String
    ''' <summary>
    ''' Credentials for every bind made by this class. Some methods pass the bare user name. Others
    ''' pass _domainName &amp; "\" &amp; _userName, so one stored value is used in both forms.
    ''' </summary>
    Private _userName As String
    Private _password As String
    Private _exchangeServer As String
    ''' <summary>
    ''' Distinguished names of the mailbox stores owned by _exchangeServer, filled at the end of
    ''' Init. It stays Nothing if Init fails before the store search runs.
    ''' </summary>
    Private _homeMDB As Specialized.StringCollection
    ''' <summary>
    ''' Root of the domain naming context on the chosen controller. GetDirectoryObject hands out
    ''' this same instance, so every caller that searches from the root shares it.
    ''' </summary>
    Private _rootADEntry As DirectoryEntry
    ''' <summary>
    ''' Entry for the configuration naming context. Init uses it to search for mailbox stores, and
    ''' GetExchangeServerVersionbyServername searches Exchange server objects under it.
    ''' </summary>
    Public configurationADEntry As DirectoryEntry
    ''' <summary>
    ''' Read from the RootDSE attribute configurationNamingContext, either in Init or as a side
    ''' effect of CheckAdController. It is the path that configurationADEntry binds to.
    ''' </summary>
    Private _domainConfigurationPath As String
    Private _domainRootPath As String
    ''' <summary>
    ''' Builds the controller connection by calling Init with up to three retries. Only a
    ''' COMException is retried; any other exception from Init reaches the caller at once.
    ''' </summary>
    Sub New(ByVal domainName As String, ByVal userName As String, ByVal password As String, ByVal exchangeServer As String, Optional ByVal adController As String = "")
        ' In EWS-only mode no directory connection is made. Every field stays Nothing, so the
        ' directory methods of this instance have no root or configuration entry to work with.
        If WorkModeEWSOnly Then
            TraceUtils.WriteLine(String.Format("WorkModeEWSOnly {0} - Exit ADController NEW", WorkModeEWSOnly))
            Exit Sub
        End If
        ' Retry budget. Trace: the first failure leaves 2, then 1, then 0, and the fourth failure
        ' makes it -1 and rethrows. That gives four attempts with a one-second pause before each
        ' retry.
        Dim i As Integer = 3
        While 1 = 1
            Try
                ' Within Init, the RootDSE read for an explicitly passed controller is the only
                ' directory call outside a Try, so a COMException that reaches this loop comes
                ' mainly from that path.
                Init(domainName, userName, password, exchangeServer, adController)
            Catch ex As System.Runtime.InteropServices.COMException
                i = i - 1
                If i < 0 Then
                    Throw
                End If
                System.Threading.Thread.Sleep(1000)
                Continue While
            End Try
            ' Reached only when Init returns without a COMException. The While 1 = 1 loop is left
            ' only here or through the rethrow.
            Exit While
        End While
    End Sub

    ''' <summary>
    ''' Escapes the five characters that have a special meaning inside an LDAP search filter value,
    ''' so names typed by users cannot change the structure of the filter. Example: "a*b(c)" becomes
    ''' "a\2ab\28c\29".
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        ' Nothing and the empty string are returned unchanged, so callers building a filter from
        ' Nothing get the same result as concatenating Nothing directly.
        If String.IsNullOrEmpty(value) Then Return value
        Dim sb As New System.Text.StringBuilder()
        ' Each character is handled once, in a single pass. The backslash of an inserted escape
        ' sequence is never seen again, so "\" becomes "\5c" and is not doubled a second time.
        For Each c As Char In value
            Select Case c
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                ' The NUL character is written as the three characters "\00", because a raw NUL
                ' cannot appear in the filter text.
                Case Chr(0)
                    sb.Append("\00")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Finds the domain controller of a DNS domain, preferring the given site or else the
    ''' computer's own site. It returns a lower-case host name, or an empty string when nothing is
    ''' found. With forceSiteDC False and a user name given, it falls back to the first controller
    ''' of the domain.
    ''' </summary>
    Function GetDomainController(ByVal dNSDomainName As String, ByVal computerSite As String, ByVal forceSiteDC As Boolean, _
        ByVal UserName As String, ByVal Password As String) As String
        ' An empty domain name short-circuits to an empty result before any network call.
        If (dNSDomainName.Length = 0) Then Return String.Empty

        Dim serv As String = String.Empty
        Dim domain As System.DirectoryServices.ActiveDirectory.Domain
        ' Without a site, the site of the local computer is asked for. On a machine outside a
        ' domain that call throws, and the site is left empty.
        If computerSite.Length = 0 Then
            'try to get the computer's current site
            Try
                computerSite = System.DirectoryServices.ActiveDirectory.ActiveDirectorySite.GetComputerSite().Name
            Catch ex As Exception
                'silent discarded
                computerSite = String.Empty
            End Try
        End If


        Try
            ' Explicit credentials are used only when a user name is given. Otherwise the domain
            ' context binds with the identity of the running process.
            If Not String.IsNullOrEmpty(UserName) Then
                domain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, dNSDomainName, UserName, Password))
            Else
                domain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, dNSDomainName))
            End If
        Catch ex As Exception
            ' A domain that cannot be contacted ends the lookup with an empty string, and the
            ' low-level fallback below is not tried.
            Return String.Empty
        End Try
        Try
            ' The site-bound search throws when no controller exists in that site, or when the
            ' site name is empty. The catch turns that into an empty name so the fallback can run.
            serv = domain.FindDomainController(computerSite).Name.ToLower()
        Catch ex As Exception
            serv = String.Empty
            'silent discarded
        End Try
        'try low level bind method
        If (serv.Length = 0) And (Not forceSiteDC) Then
            If Not String.IsNullOrEmpty(UserName) Then
                ' Without a user name no fallback is tried, even when forceSiteDC is False.
                serv = GetFirstDomainController(dNSDomainName, UserName, Password)
            End If
        End If

        'Return best server
        Return serv
    End Function

    ''' <summary>
    ''' Returns the lower-case name of the first entry in the domain's controller collection, or an
    ''' empty string when the collection is empty. The parameter named DomainDN receives the DNS
    ''' domain name passed on by GetDomainController.
    ''' </summary>
    Private Function GetFirstDomainController(ByVal DomainDN As String, _
         ByVal DomainAndUsername As String, ByVal Password As String) As String


        Dim domain As System.DirectoryServices.ActiveDirectory.Domain
        Dim strFirstDomainController As String = String.Empty
        If Not String.IsNullOrEmpty(DomainAndUsername) Then
            ' This GetDomain call is not wrapped in a Try. A domain that cannot be reached raises
            ' an exception to the caller instead of returning an empty string.
            domain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, DomainDN, DomainAndUsername, Password))
        Else
            domain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, DomainDN))
        End If
        Dim objFirstDomainCollection As System.DirectoryServices.ActiveDirectory.DomainControllerCollection = domain.DomainControllers
        ' Nothing or an empty collection skips the read, and the initial empty string is returned.
        If Not IsNothing(objFirstDomainCollection) AndAlso objFirstDomainCollection.Count > 0 Then
            Try
                ' The first element of the collection is taken as is; the code does not rank by
                ' site or by reachability.
                strFirstDomainController = objFirstDomainCollection(0).Name.ToLower()
            Catch ex As Exception
                'silent discarded
                strFirstDomainController = String.Empty
            End Try
        End If
        Return strFirstDomainController
    End Function

    ''' <summary>
    ''' Reads the site name that Netlogon stores in the local machine registry. This avoids a
    ''' network call when the value is present. Any failure, including a missing key, yields an
    ''' empty string.
    ''' </summary>
    Private Shared Function GetSiteNameFromRegistry() As String
        Dim siteName As String = String.Empty
        Dim subKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            ' The key is opened read-only (False), so the method needs only read rights on the
            ' machine hive.
            subKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\Netlogon\Parameters", False)
            If Not subKey Is Nothing Then
                ' A missing value gives the supplied default, the empty string, so ToString never
                ' sees Nothing.
                siteName = subKey.GetValue("DynamicSiteName", String.Empty).ToString()
                ' The value is cut at the first NUL character. Example: "SiteA" followed by two
                ' NULs becomes "SiteA". An index of 0 or -1 leaves the string untouched.
                Dim idx As Integer = siteName.IndexOf(Chr(0))
                'remove the trailing null chars as found in some locales
                If idx > 0 Then
                    siteName = siteName.Substring(0, idx)
                End If
            End If
        Catch ex As Exception
            'silently ignore
        End Try
        Return siteName
    End Function

    ''' <summary>
    ''' Finds a writable domain controller of the domain the computer belongs to, preferring one in
    ''' the local site, and returns its name, or an empty string. Init uses it for the "funcdcrw"
    ''' keyword. The German trace lines mark the start and end of each timed step.
    ''' </summary>
    Public Shared Function GetWriteableDomainController() As String
        ' GetCurrentDomain runs outside any Try, so on a computer outside a domain the exception
        ' reaches the caller. The empty-name check that follows never sees that case.
        Dim domainDN As String = System.DirectoryServices.ActiveDirectory.Domain.GetCurrentDomain.Name
        Dim DomainController As String = String.Empty
        Dim SiteName As String = String.Empty
        Dim domain As System.DirectoryServices.ActiveDirectory.Domain
        If domainDN.Length = 0 Then Return ""

        Try
            'try to get the computer's current site
            TraceUtils.WriteLine(String.Format("{0} Start Ermittlung aktuelle Site", DateTime.Now))
            ' The registry value is tried first. The slower directory site lookup runs only when
            ' the registry gives nothing.
            SiteName = GetSiteNameFromRegistry()
            If String.IsNullOrEmpty(SiteName) Then
                SiteName = System.DirectoryServices.ActiveDirectory.ActiveDirectorySite.GetComputerSite().Name
            End If
            TraceUtils.WriteLine(String.Format("{0} Ende Ermittlung aktuelle Site", DateTime.Now))
        Catch ex As Exception
            ' Any failure in the site lookup leaves the site empty, which skips the site-bound
            ' search below and goes straight to the domain-wide one.
            SiteName = ""
        End Try

        Try
            TraceUtils.WriteLine(String.Format("{0} Start Verbindung Domain", DateTime.Now))
            domain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, domainDN))
            TraceUtils.WriteLine(String.Format("{0} Ende Verbindung Domain", DateTime.Now))
        Catch ex As Exception
            ' A domain that cannot be contacted returns an empty string rather than throwing.
            Return ""
        End Try

        Try
            TraceUtils.WriteLine(String.Format("{0} Start Find Domain Controller", DateTime.Now))
            Dim DomControl As System.DirectoryServices.ActiveDirectory.DomainController
            If Not String.IsNullOrEmpty(SiteName) Then
                Try
                    ' WriteableRequired excludes read-only controllers, so the returned host
                    ' accepts the attribute writes made by the Set methods of this class.
                    DomControl = domain.FindDomainController(SiteName, System.DirectoryServices.ActiveDirectory.LocatorOptions.WriteableRequired)
                    If Not DomControl Is Nothing Then
                        ' Unlike GetDomainController, this name is not lower-cased.
                        DomainController = DomControl.Name
                    End If
                Catch ex As Exception
                End Try
            End If
            ' The second search drops the site, so a writable controller in another site is
            ' accepted, also when the site search throws.
            If String.IsNullOrEmpty(DomainController) Then
                DomControl = domain.FindDomainController(System.DirectoryServices.ActiveDirectory.LocatorOptions.WriteableRequired)
                If Not DomControl Is Nothing Then
                    DomainController = DomControl.Name
                End If
            End If
            TraceUtils.WriteLine(String.Format("{0} Ende Find Domain Controller", DateTime.Now))
        Catch ex As Exception
            ' A failure of the domain-wide search is swallowed, and the caller sees an empty
            ' string, the same as "no controller found".
            DomainController = String.Empty
            'silent discarded
        End Try

        Return DomainController
    End Function


    ''' <summary>
    ''' Picks the controller, records the connection parameters, binds the root and configuration
    ''' entries, and gathers the mailbox stores of the configured Exchange server. Directory
    ''' failures are caught and traced, so Init usually returns with whatever it managed to set. The
    ''' RootDSE read for an explicit controller is the exception to this.
    ''' </summary>
    Private Sub Init(ByVal domainName As String, ByVal userName As String, ByVal password As String, ByVal exchangeServer As String, Optional ByVal adController As String = "")
        _domainName = domainName
        _userName = userName
        _password = password
        _exchangeServer = exchangeServer
        ' Turns the DNS domain into a distinguished name. Example: "ad.local" splits into "ad" and
        ' "local", which become "DC=ad" and "DC=local" and are joined as "DC=ad,DC=local". A
        ' single-label name gives a single "DC=" part.
        Dim domainSplit() As String = _domainName.Split("."c)
        For dn As Integer = 0 To domainSplit.Length - 1
            domainSplit(dn) = "DC=" + domainSplit(dn)
        Next
        ' The joined DN is passed only to CheckAdController. The other paths rebuild the same
        ' string with String.Join(",", domainSplit).
        Dim psDomainDN As String = String.Join(",", domainSplit)
        ' Discovery only runs when no controller is passed in. An explicit controller skips
        ' discovery, and only its RootDSE is read for the naming contexts.
        If String.IsNullOrEmpty(adController) Then
            Try
                ' The configured controller value seeds LastSucessFullADController only while that
                ' value is still empty. Once a controller has been recorded, the configured value
                ' is not read again.
                If Not String.IsNullOrEmpty(INI_ADController) AndAlso String.IsNullOrEmpty(LastSucessFullADController) Then
                    LastSucessFullADController = INI_ADController
                End If
                ' With nothing configured or recorded, the host named by the LOGONSERVER
                ' environment variable is used, with its leading backslashes removed.
                If LastSucessFullADController = String.Empty Then
                    Dim adrList() As System.Net.IPAddress = System.Net.Dns.GetHostEntry(Environ("logonserver").Replace("\\", String.Empty)).AddressList
                    Dim iList As System.Net.IPAddress
                    For Each iList In adrList
                        TraceUtils.WriteLine("IPAdresslist: " & iList.ToString())
                        ' Only the first IPv4 address is taken. When the host resolves to IPv6
                        ' addresses only, adController stays empty and the binds below go
                        ' serverless.
                        If iList.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                            adController = iList.ToString
                            TraceUtils.WriteLine("Used IP: " & adController)
                            Exit For
                        End If
                    Next
                ElseIf LastSucessFullADController.ToLower.StartsWith("mydomain") Then
                    'Option 3 Domain Auflösung
                    TraceUtils.WriteLine("Use Function mydomain")
                    ' "mydomain" resolves the DNS domain name itself and takes the first IPv4
                    ' address the resolver returns for it.
                    For Each i As System.Net.IPAddress In Net.Dns.GetHostEntry(domainName).AddressList
                        TraceUtils.WriteLine("IPAdresslist A: " & i.ToString())
                        If i.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                            adController = i.ToString
                            TraceUtils.WriteLine("Used IP A: " & adController)
                            ' The reverse lookup only feeds the trace. If it throws, the whole
                            ' attempt drops into the fallback Catch even though an address was
                            ' found.
                            Dim hostEntryA As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(adController)
                            TraceUtils.WriteLine("Hostname A: " & hostEntryA.HostName)
                            Exit For
                        End If
                    Next
                ElseIf LastSucessFullADController.ToLower.StartsWith("funcdcrw") Then
                    'Option 6 funcdcrw
                    TraceUtils.WriteLine("Use Function funcdcrw")
                    Dim bmStart As DateTime = DateTime.Now
                    TraceUtils.WriteLine(String.Format("{0} Start Ermittlung Writeable DC", DateTime.Now))
                    ' "funcdcrw" asks GetWriteableDomainController for a writable controller. The
                    ' elapsed seconds are traced so slow site discovery shows up in the log.
                    Dim adcRWFunc As String = GetWriteableDomainController()
                    TraceUtils.WriteLine("Dauer für die Ermittlung eines Writeable DC: {0} sekunden", DateTime.Now.Subtract(bmStart).TotalSeconds)
                    TraceUtils.WriteLine(String.Format("{0} Ende Ermittlung Writeable DC", DateTime.Now))
                    ' An empty result leaves adController empty, so the later binds go serverless
                    ' instead of failing here.
                    If Not String.IsNullOrEmpty(adcRWFunc) Then
                        For Each i As System.Net.IPAddress In System.Net.Dns.GetHostEntry(adcRWFunc).AddressList
                            TraceUtils.WriteLine("IPAdresslist A: " & i.ToString())
                            If i.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                                adController = i.ToString
                                TraceUtils.WriteLine("Used IP A: " & adController)
                                Dim hostEntryA As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(adController)
                                TraceUtils.WriteLine("Hostname A: " & hostEntryA.HostName)
                                Exit For
                            End If
                        Next
                    End If
                ElseIf LastSucessFullADController.ToLower.StartsWith("founddcrw") Then
                    'Option 6 founddcrw
                    TraceUtils.WriteLine("Use Function founddcrw")
                    ' "founddcrw" locates a writable controller in the computer's site through a
                    ' current-domain context with no credentials, then resolves that controller's
                    ' name to its first IPv4 address.
                    For Each i As System.Net.IPAddress In System.Net.Dns.GetHostEntry(DirectoryServices.ActiveDirectory.DomainController.FindOne(New DirectoryServices.ActiveDirectory.DirectoryContext(DirectoryServices.ActiveDirectory.DirectoryContextType.Domain), DirectoryServices.ActiveDirectory.ActiveDirectorySite.GetComputerSite().ToString(), DirectoryServices.ActiveDirectory.LocatorOptions.WriteableRequired).Name).AddressList
                        TraceUtils.WriteLine("IPAdresslist A: " & i.ToString())
                        If i.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                            adController = i.ToString
                            TraceUtils.WriteLine("Used IP A: " & adController)
                            Dim hostEntryA As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(adController)
                            TraceUtils.WriteLine("Hostname A: " & hostEntryA.HostName)
                            Exit For
                        End If
                    Next
                ElseIf LastSucessFullADController.ToLower.StartsWith("localdomain") Then
                    'Option 3 Domain Auflösung
                    TraceUtils.WriteLine("Use Function localdomain")
                    ' "localdomain" uses GetDomainController with forceSiteDC True. Only a
                    ' controller in the computer's site is accepted, and the stored credentials
                    ' are used for the domain context.
                    For Each i As System.Net.IPAddress In Net.Dns.GetHostEntry(GetDomainController(domainName, "", True, userName, password)).AddressList
                        TraceUtils.WriteLine("IPAdresslist A: " & i.ToString())
                        If i.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                            adController = i.ToString
                            TraceUtils.WriteLine("Used IP A: " & adController)
                            Dim hostEntryA As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(adController)
                            TraceUtils.WriteLine("Hostname A: " & hostEntryA.HostName)
                            Exit For
                        End If
                    Next
                ElseIf LastSucessFullADController.ToLower.StartsWith("localserver") Then
                    'Option 3 Domain Auflösung
                    TraceUtils.WriteLine("Use Function localserver")
                    ' "localserver" resolves the LOGONSERVER host, the same as when nothing is
                    ' configured, but traces the reverse-resolved host name as well.
                    For Each i As System.Net.IPAddress In System.Net.Dns.GetHostEntry(Environ("logonserver").Replace("\\", String.Empty)).AddressList
                        TraceUtils.WriteLine("IPAdresslist A: " & i.ToString())
                        If i.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                            adController = i.ToString
                            TraceUtils.WriteLine("Used IP A: " & adController)
                            Dim hostEntryA As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(adController)
                            TraceUtils.WriteLine("Hostname A: " & hostEntryA.HostName)
                            Exit For
                        End If
                    Next
                ElseIf LastSucessFullADController.ToLower.StartsWith("myexchange") Then
                    'Option "myexchange" Find DC for Exchange
                    TraceUtils.WriteLine("Use Function localdomain")
                    ' "myexchange" runs the same lookup as "localdomain", and its trace text names
                    ' that mode too.
                    For Each i As System.Net.IPAddress In Net.Dns.GetHostEntry(GetDomainController(domainName, "", True, userName, password)).AddressList
                        TraceUtils.WriteLine("IPAdresslist A: " & i.ToString())
                        If i.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                            adController = i.ToString
                            TraceUtils.WriteLine("Used IP A: " & adController)
                            Dim hostEntryA As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(adController)
                            TraceUtils.WriteLine("Hostname A: " & hostEntryA.HostName)
                            Exit For
                        End If
                    Next
                Else
                    ' Any other value is taken as a host name or address. After a successful Init,
                    ' LastSucessFullADController holds the address that was used, so a later Init
                    ' that still sees it comes here instead of repeating the keyword mode.
                    adController = LastSucessFullADController
                    TraceUtils.WriteLine("ADC Init - lastsuccessfull adcontroller: " & adController)
                End If
                TraceUtils.WriteLine("AD-CONTROLLER: " & adController)
                ' The forward lookup doubles as a reachability check. A name that does not resolve
                ' throws and sends control to the fallback Catch before any LDAP bind.
                Dim hostEntryADC As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(adController)
                TraceUtils.WriteLine("Hostname AD-CONTROLLER: " & hostEntryADC.HostName)
                ' The wait form, when shown, displays the chosen server. DoEvents lets the label
                ' repaint while this thread is busy.
                If Not fWait Is Nothing Then
                    fWait.lbl2ndLine.Text = "AD-Server: " & adController
                    Application.DoEvents()
                End If
                'get the parameters in domainconfigurationpath & domainrootpath
                Using tmpADEntry As New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(adController), adController + "/", "") + "RootDSE", _userName, _password)
                    tmpADEntry.RefreshCache()
                    ' The first value of each naming-context attribute is taken. The configuration
                    ' path is needed later for configurationADEntry and the store search.
                    _domainConfigurationPath = tmpADEntry.Properties("configurationNamingContext")(0).ToString()
                    TraceUtils.WriteLine("domainConfigurationPath: " & _domainConfigurationPath)
                    _domainRootPath = tmpADEntry.Properties("defaultNamingContext")(0).ToString()
                    TraceUtils.WriteLine("domainRootPath: " & _domainRootPath)
                End Using
                ' RefreshCache forces the bind. A wrong host or wrong credentials therefore fail
                ' here, inside the Try, rather than on the first search.
                _rootADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(adController), adController + "/", "") + String.Join(",", domainSplit), _userName, _password, AuthenticationTypes.Secure)
                _rootADEntry.RefreshCache()
                ' The controller is recorded as successful only after both binds have worked.
                LastSucessFullADController = adController
                If Not fWait Is Nothing Then
                    fWait.lbl2ndLine.Text = "AD-Server: " & adController
                    Application.DoEvents()
                End If
            Catch ex As Exception
                Try
                    If Not fWait Is Nothing Then
                        ' The label shows the error text from ReturnLanguageString together with
                        ' the controller that failed.
                        fWait.lbl2ndLine.Text = ReturnLanguageString("ErrorInfo") & ": " & adController
                        Application.DoEvents()
                    End If

                    For Each i As System.Net.IPAddress In System.Net.Dns.GetHostEntry(domainName).AddressList
                        TraceUtils.WriteLine("ex IPAdresslist: " & i.ToString())
                        If i.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                            ' CheckAdController also overwrites both naming-context fields, so the
                            ' configuration path used later comes from the controller that passed
                            ' the check.
                            If CheckAdController(i.ToString, psDomainDN, userName, password) Then
                                adController = i.ToString
                                TraceUtils.WriteLine("ex Used IP: " & adController)
                                Exit For
                            End If
                        End If
                    Next

                    _rootADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(adController), adController + "/", "") + String.Join(",", domainSplit), _userName, _password, AuthenticationTypes.Secure)
                    _rootADEntry.RefreshCache()

                    ' The address is recorded even when no candidate passed, because only an
                    ' exception in this block skips the assignment. Any such exception is
                    ' swallowed, and Init goes on with the fields it has.
                    LastSucessFullADController = adController
                Catch ex1 As Exception
                    'silent discarded
                End Try
            End Try
        Else
            'get the parameters in domainconfigurationpath & domainrootpath
            Using tmpADEntry As New DirectoryEntry("LDAP://" + adController + "/RootDSE", _userName, _password)
                tmpADEntry.RefreshCache()
                _domainConfigurationPath = tmpADEntry.Properties("configurationNamingContext")(0).ToString()
                TraceUtils.WriteLine("domainConfigurationPath: " & _domainConfigurationPath)
                _domainRootPath = tmpADEntry.Properties("defaultNamingContext")(0).ToString()
                TraceUtils.WriteLine("domainRootPath: " & _domainRootPath)
            End Using
        End If

        If Not fWait Is Nothing Then
            fWait.lbl2ndLine.Text = "AD-Server: " & adController
            Application.DoEvents()
        End If

        ' For the discovery branches this traces the root entry bound above. In the explicit
        ' branch _rootADEntry is still Nothing at this point, so nothing is traced.
        If Not _rootADEntry Is Nothing Then
            TraceUtils.WriteLine("ADC Init - Active Directory root..." & _rootADEntry.Path)
        End If
        ' The field is set only here, after every branch, so it holds the final choice, including
        ' an empty string for serverless binding.
        _adController = adController
        TraceUtils.WriteLine("ADC Init - ADCONTROLLER..." & adController)
        Try
            TraceUtils.WriteLine("ADC Init - Opening Active Directory root...")

            ' The root entry is rebuilt here on every path. This is the step that gives the
            ' explicit-controller branch its root entry.
            _rootADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + String.Join(",", domainSplit), _userName, _password, AuthenticationTypes.Secure)
            TraceUtils.WriteLine("RootEntry: " & _rootADEntry.Path)

            _rootADEntry.RefreshCache()

            TraceUtils.WriteLine("ADC Init - Opening Active Directory Configuration root...")
            TraceUtils.WriteLine("ADC Init - _domainConfigurationPath..." & _domainConfigurationPath)

            ' Binds the configuration naming context on the same controller with Secure
            ' authentication. If the naming-context path was never read, this bind fails and the
            ' Catch below only traces it.
            configurationADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + _domainConfigurationPath, _userName, _password, AuthenticationTypes.Secure)
            configurationADEntry.RefreshCache()

            TraceUtils.WriteLine("ADC Init - Searching AD for mailbox stores...")
            Dim resultCol As System.DirectoryServices.SearchResultCollection
            TraceUtils.WriteLine("ADC Init - Children: " & UseOnlyThisExchange & "cn=Microsoft Exchange,cn=Services")
            ' Children.Find looks up a relative name under the configuration root, with
            ' UseOnlyThisExchange put in front of "cn=Microsoft Exchange,cn=Services". The
            ' searcher then walks that subtree for mailbox-store objects, using paged results.
            Dim mySearcher As New DirectorySearcher(configurationADEntry.Children.Find(UseOnlyThisExchange & "cn=Microsoft Exchange,cn=Services"), _
                                                         "(objectClass=msExchPrivateMDB)") With {.SearchScope = SearchScope.Subtree, .PageSize = 9000}

            resultCol = mySearcher.FindAll()
            TraceUtils.WriteLine(String.Format("ADC Init - Found {0} entries", resultCol.Count))

            ' The store list is rebuilt from scratch, so a second Init on the same instance does
            ' not accumulate old stores.
            _homeMDB = New Specialized.StringCollection()
            For Each searchResult As SearchResult In resultCol
                ' Stores that lack either attribute, or hold no value in it, are skipped. This
                ' guards the (0) indexing below against missing values.
                If searchResult.Properties.Contains("distinguishedName") AndAlso searchResult.Properties.Contains("msExchOwningServer") AndAlso searchResult.Properties("distinguishedName").Count > 0 AndAlso searchResult.Properties("msExchOwningServer").Count > 0 Then
                    TraceUtils.WriteLine("Store {0}", searchResult.Properties("distinguishedName")(0))
                    TraceUtils.WriteLine("Server {0}", searchResult.Properties("msExchOwningServer")(0))
                    ' The owning-server DN is compared, lower-cased, against "cn=" plus the
                    ' configured server name. Example: _exchangeServer "EX01" matches an owning
                    ' server starting with "CN=EX01,CN=Servers".
                    If CStr(searchResult.Properties("msExchOwningServer")(0)).ToLower().StartsWith("cn=" & _exchangeServer.ToLower()) Then
                        'if a single exchange is selected then only add stores of that exchange
                        If Not String.IsNullOrEmpty(OnlyAddThisExchange) Then
                            ' A store is kept only when OnlyAddThisExchange appears in its
                            ' lower-cased DN at an index above 0. A match at the very first
                            ' character is not counted.
                            If searchResult.Properties("distinguishedName")(0).ToString.ToLower.IndexOf(OnlyAddThisExchange.ToLower) > 0 Then
                                _homeMDB.Add(searchResult.Properties("distinguishedName")(0))
                            End If
                        Else
                            'else add all stores of the configured exchange
                            _homeMDB.Add(searchResult.Properties("distinguishedName")(0))
                        End If
                    End If
                End If
            Next

            TraceUtils.WriteLine("ADC Init - Homemdb-Count: " & _homeMDB.Count)
        Catch ex As Exception
            ' Any failure while binding or searching is traced, and Init still returns. _homeMDB
            ' and configurationADEntry may then be Nothing or partly set.
            TraceUtils.WriteException(ex)
        End Try
        TraceUtils.WriteLine("ADC Init - Exit")
    End Sub
    ''' <summary>
    ''' Returns mailbox users whose whenChanged is on or after the given day, sorted by surname. The
    ''' same system-mailbox exclusions and extension-attribute override as the other user listings
    ''' are applied.
    ''' </summary>
    Public Function GetAllNewUsers(ByVal newerthen As Date) As List(Of User)
        Dim result As New List(Of User)
        Dim ldapPath As DirectoryEntry
        ' UseOtherLdap, when set, replaces the shared root as the search base. It is bound with
        ' the process identity, since no credentials are passed.
        If String.IsNullOrEmpty(UseOtherLdap) Then
            ldapPath = GetDirectoryObject()
        Else
            ldapPath = New DirectoryEntry("LDAP://" & UseOtherLdap)
            TraceUtils.WriteLine("GetAllUsers - LDAP Param: {0}", UseOtherLdap)
        End If
        ' PageSize makes the search paged, so more entries come back than one server page holds.
        ' The sort by sn is done on the server.
        Dim myDirectorySearcher As New DirectorySearcher() With {.PageSize = 9000, .SearchRoot = ldapPath, .Sort = New SortOption("sn", SortDirection.Ascending)}
        ' DateSerial rebuilds the date from its year, month and day, which drops the time of day.
        ' The comparison therefore starts at midnight of that day.
        newerthen = DateSerial(newerthen.Year, newerthen.Month, newerthen.Day)
        ' The date becomes the eight digits year, month and day followed by "000000.0Z", the
        ' generalized-time form that the whenchanged comparison in the filter expects.
        Dim CompareDate As String = String.Format("{0:yyyyMMdd}000000.0Z", newerthen)
        ' homeMDB=* limits the result to users that have a mailbox store. objectCategory=person
        ' leaves out computer accounts, which also carry the user class.
        myDirectorySearcher.Filter = "(&(objectClass=user)(objectCategory=person)(homeMDB=*)(whenchanged>=" & CompareDate & "))"
        myDirectorySearcher.SearchScope = SearchScope.Subtree
        Dim searchResults As SearchResultCollection = myDirectorySearcher.FindAll()
        TraceUtils.WriteLine(String.Format("GetAllUsers - Found {0} entries", searchResults.Count))
        If searchResults.Count > 0 Then
            For Each searchResult As SearchResult In searchResults
                Dim userEntry As DirectoryEntry = searchResult.GetDirectoryEntry()
                Dim user As User = FetchTheUser(userEntry)
                ' The entry can be disposed right after the fetch, because FetchTheUser has
                ' already copied every needed attribute into the User object.
                userEntry.Dispose()
                Dim addUser As Boolean = True
                ' Accounts whose UPN or mail starts with a known system-mailbox prefix are
                ' dropped. The comparison is case-insensitive because both sides are lower-cased.
                If user.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) Then addUser = False
                If user.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) Then addUser = False
                If user.Mail.ToLower.StartsWith("SystemMailbox".ToLower) Then addUser = False
                If user.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) Then addUser = False
                If user.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) Then addUser = False
                If user.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) Then addUser = False

                ' The extension attribute chosen in cSettings is checked last. "-" drops the
                ' account, and "+" keeps it even when a prefix rule above dropped it. Example: a
                ' UPN starting with "HealthMailbox" with "+" set stays in the list.
                If String.Compare(user.xData(cSettings.xtensionAttribut), "-", True) = 0 Then addUser = False
                If String.Compare(user.xData(cSettings.xtensionAttribut), "+", True) = 0 Then addUser = True
                If addUser Then
                    result.Add(user)
                End If
            Next
        End If
        searchResults.Dispose()
        ldapPath.Close()
        Return result
    End Function

    ''' <summary>
    ''' Tests a host by binding to the domain DN on it and then reading its RootDSE. It returns True
    ''' only when both work. As a side effect it overwrites _domainConfigurationPath and
    ''' _domainRootPath.
    ''' </summary>
    Private Function CheckAdController(ByVal host As String, ByVal domainPath As String, ByVal user As String, ByVal password As String) As Boolean
        Dim ldapPath As String
        Dim ldapConfigPath As String

        ' With no host, the domain path is used serverless, and the RootDSE path is formed from
        ' the domain path instead of a host.
        If Not String.IsNullOrEmpty(host) Then
            ldapPath = String.Format("LDAP://{0}/{1}", host, domainPath)
            ldapConfigPath = String.Format("LDAP://{0}/RootDSE", host)
        Else
            ldapPath = String.Format("LDAP://{0}", domainPath)
            ldapConfigPath = String.Format("LDAP://{0}/RootDSE", domainPath)
        End If

        Try
            Using tmpADEntry As New DirectoryEntry(ldapPath, user, password)
                ' RefreshCache forces the bind with the given credentials, so an unreachable host
                ' or rejected credentials fail here and end in False.
                tmpADEntry.RefreshCache()
                Using tmpADEntryConfig As New DirectoryEntry(ldapConfigPath, user, password)
                    'get the parameters in domainconfigurationpath & domainrootpath
                    _domainConfigurationPath = tmpADEntryConfig.Properties("configurationNamingContext")(0).ToString()
                    TraceUtils.WriteLine("domainConfigurationPath: " & _domainConfigurationPath)
                    _domainRootPath = tmpADEntryConfig.Properties("defaultNamingContext")(0).ToString()
                    TraceUtils.WriteLine("domainRootPath: " & _domainRootPath)
                End Using
                Return True
            End Using
        Catch ex As Exception
            ' Every failure is reported only as False. The caller moves on to the next address
            ' without a reason being traced.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the shared root entry itself, not a new one. A caller that closes it acts on the
    ''' same instance that every other method searches from.
    ''' </summary>
    Private Function GetDirectoryObject() As DirectoryEntry
        TraceUtils.WriteLine("GetDirectoryObject - RETURN: {0}", _rootADEntry.Path)
        Return _rootADEntry
    End Function

    ''' <summary>
    ''' Returns the first value of a single-valued attribute as text, or an empty string when the
    ''' entry does not hold the attribute. Further values of a multi-valued attribute are ignored.
    ''' </summary>
    Private Function GetProperty(ByVal entry As DirectoryEntry, ByVal propertyName As String) As String
        If entry.Properties.Contains(propertyName) Then
            Return entry.Properties(propertyName)(0).ToString()
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Returns the first value converted to an integer. It returns -1 both when the attribute is
    ''' missing and when the value cannot be converted, so -1 cannot be told apart from a stored -1.
    ''' </summary>
    Private Function GetPropertyInteger(ByVal entry As DirectoryEntry, ByVal propertyName As String) As Integer
        If entry.Properties.Contains(propertyName) Then
            Try
                Return CInt(entry.Properties(propertyName)(0))
            Catch ex As Exception
                Return -1
            End Try
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Copies name, description, DN, the configured extension attribute and the address-list hiding
    ''' flag into a Group. It returns Nothing after tracing when any read fails.
    ''' </summary>
    Private Function FetchGroup(ByVal entry As DirectoryEntry) As Group
        Try
            Dim newGroup As New Group(GetProperty(entry, "name"))
            newGroup.Description = GetProperty(entry, "description")
            newGroup.DistinguishedName = GetProperty(entry, "distinguishedName")
            newGroup.xDataX = GetProperty(entry, "extensionAttribute" & cSettings.xtensionAttribut)
            TraceUtils.WriteLine("FetchGroup (xtnd): " & newGroup.Name & " --- " & newGroup.Description)
            Dim hideVal As String
            ' The hiding flag is stored as the text "TRUE" or "FALSE". CBool turns it into a
            ' Boolean, and a missing flag counts as not hidden.
            hideVal = GetProperty(entry, "msExchHideFromAddressLists")
            If Not String.IsNullOrEmpty(hideVal) Then
                newGroup.HideFromAddressLists = CBool(hideVal)
            Else
                newGroup.HideFromAddressLists = False
            End If
            Return newGroup
        Catch ex As Exception
            TraceUtils.WriteLine("ERROR LINE FetchGroup: " & ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Collects every value of a multi-valued attribute as text. A missing attribute gives an empty
    ''' list, not Nothing.
    ''' </summary>
    Private Function GetProperties(ByVal entry As DirectoryEntry, ByVal propertyName As String) As List(Of String)
        Dim results As New List(Of String)
        If entry.Properties.Contains(propertyName) Then
            For Each value As Object In entry.Properties(propertyName)
                results.Add(value.ToString())
            Next
        End If
        Return results
    End Function
    ''' <summary>
    ''' Returns the raw bytes of the first value, or Nothing when absent. A value that is not a byte
    ''' array makes the CType throw.
    ''' </summary>
    Private Function GetByteProperty(ByVal entry As DirectoryEntry, ByVal propertyName As String) As Byte()
        If entry.Properties.Contains(propertyName) Then
            Return CType(entry.Properties(propertyName)(0), Byte())
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Converts a binary SID into its "S-1-..." text form, starting at offset 0 of the array.
    ''' Nothing or a malformed array throws.
    ''' </summary>
    Private Function SIDtoString(ByVal sidBinary() As Byte) As String
        Dim sid As New System.Security.Principal.SecurityIdentifier(sidBinary, 0)
        Return sid.ToString()
    End Function
    ''' <summary>
    ''' Appends one more value to the named attribute and commits it at once. For a single-valued
    ''' attribute that already holds a value, the directory rejects the commit.
    ''' </summary>
    Public Sub SetProperty(ByVal userDistinguishedName As String, ByVal propertyName As String, ByVal propertyValue As String)
        Dim user As DirectoryEntry = GetUserDirectoryEntry(userDistinguishedName)

        ' Add does not clear existing values. Calling this twice with the same value asks the
        ' directory to store a duplicate.
        user.Properties(propertyName).Add(propertyValue)
        user.CommitChanges()
    End Sub
    ''' <summary>
    ''' Removes one specific value from a multi-valued attribute, commits, reloads the cache and
    ''' closes the entry.
    ''' </summary>
    Public Sub RemovePropertyValue(ByVal userDistinguishedName As String, ByVal propertyName As String, ByVal propertyValue As String)
        Dim user As DirectoryEntry = GetUserDirectoryEntry(userDistinguishedName)
        user.Properties(propertyName).Remove(propertyValue)
        user.CommitChanges()
        user.RefreshCache()
        user.Close()
    End Sub
    ''' <summary>
    ''' Binds by DN without a server part and with the bare user name, unlike the forwarding
    ''' methods, which add the host and the domain prefix. The caller owns the returned entry.
    ''' </summary>
    Public Function GetUserDirectoryEntry(ByVal userDistinguishedName As String) As DirectoryEntry
        Return New DirectoryEntry("LDAP://" & userDistinguishedName, _userName, _password, AuthenticationTypes.Secure)
    End Function

    ''' <summary>
    ''' Lightweight fetch that reads only sAMAccountName. GetUserListOfGroup uses it to look up its
    ''' cache before it pays for a full FetchTheUser.
    ''' </summary>
    Private Function FetchSamAccountname(ByVal entry As DirectoryEntry) As User
        Dim user As New User(GetProperty(entry, "sAMAccountName"))
        TraceUtils.WriteLine(String.Format("FetchSamAccountname: {0}", user.Login))
        Return user
    End Function
    ''' <summary>
    ''' Copies a directory entry into a User. Missing single attributes become empty strings,
    ''' multi-valued phone and URL lists are joined with spaces, and a display label is built as
    ''' surname, given name and mail.
    ''' </summary>
    Private Function FetchTheUser(ByVal entry As DirectoryEntry) As User
        Dim user As New User(GetProperty(entry, "sAMAccountName"))
        TraceUtils.WriteLine(String.Format("FetchTheUser: {0}", user.Login))

        Dim hideVal As String
        Dim thisMember As String
        Dim colMembers As List(Of String)
        Dim oX As Object, lngIndex As Integer

        ' PublicDelegates is set before the SID conversion. A missing or bad objectSid then throws
        ' only after the delegates are stored, and the empty Catch keeps the rest of the fetch
        ' going.
        Try
            user.PublicDelegates = GetProperties(entry, "publicDelegates")
            user.ObjectSid = SIDtoString(GetByteProperty(entry, "objectSid"))
        Catch ex As Exception
        End Try
        Try
            ' CDate parses the text form of whenCreated. A missing attribute gives an empty
            ' string, which fails and is only traced.
            user.whenCreated = CDate(GetProperty(entry, "whenCreated"))
        Catch ex As Exception
            TraceUtils.WriteLine(ex.ToString)
        End Try
        Try
            user.whenChanged = CDate(GetProperty(entry, "whenChanged"))
        Catch ex As Exception
            TraceUtils.WriteLine(ex.ToString)
        End Try
        ' Same parsing as in FetchGroup: "TRUE" or "FALSE" text becomes a Boolean, and an absent
        ' flag counts as not hidden.
        hideVal = GetProperty(entry, "msExchHideFromAddressLists")
        If Not String.IsNullOrEmpty(hideVal) Then
            user.HideFromAddressLists = CBool(hideVal)
        Else
            user.HideFromAddressLists = False
        End If

        user.DisplayName = GetProperty(entry, "displayName")
        user.Mail = GetProperty(entry, "mail")
        user.AltRecipient = GetProperty(entry, "altRecipient")
        TraceUtils.WriteLine(String.Format("FetchTheUser altrecipient: {0}", user.AltRecipient))
        user.givenName = GetProperty(entry, "givenname")
        user.sn = GetProperty(entry, "sn")
        user.initials = GetProperty(entry, "initials")
        user.Description = GetProperty(entry, "description")
        user.PhysicalDeliveryOfficeName = GetProperty(entry, "PhysicalDeliveryOfficeName")
        user.TelephoneNumber = GetProperty(entry, "telephoneNumber")


        colMembers = New List(Of String)
        ' Enumerating a missing memberOf attribute yields no values, so MemberOf becomes an empty
        ' array rather than Nothing.
        For Each thisMember In entry.Properties("memberOf")
            colMembers.Add(thisMember)
        Next
        user.MemberOf = colMembers.ToArray
        ' Value returns Nothing for no value, a single object for one value, and an array for
        ' several. The three branches handle each case.
        oX = entry.Properties("otherTelephone").Value
        If oX Is Nothing Then
            user.otherTelephone = ""
        ElseIf Not IsArray(oX) Then
            user.otherTelephone = oX.ToString
        Else
            ' Each value is followed by a space. Example: two values "111" and "222" give "111 222
            ' " with a trailing space. The same holds for the other phone lists below.
            For lngIndex = 0 To oX.GetUpperBound(0)
                user.otherTelephone = user.otherTelephone & oX.GetValue(lngIndex) & " "
            Next lngIndex
        End If
        user.MailNickName = GetProperty(entry, "mailNickname")
        user.wWWHomepage = GetProperty(entry, "wWWHomepage")
        oX = entry.Properties("url").Value
        If oX Is Nothing Then
            user.url = ""
        ElseIf Not IsArray(oX) Then
            user.url = oX.ToString
        Else
            For lngIndex = 0 To oX.GetUpperBound(0)
                ' Unlike the phone lists, the URL list gets no space after the last value.
                ' Example: "u1" and "u2" give "u1 u2".
                user.url = user.url & oX.GetValue(lngIndex) & IIf(lngIndex = oX.getupperbound(0), "", " ")
            Next lngIndex
        End If

        user.streetAdress = GetProperty(entry, "streetAddress")
        user.postOfficeBox = GetProperty(entry, "postOfficeBox")
        user.l = GetProperty(entry, "l")
        user.st = GetProperty(entry, "st")
        user.postalCode = GetProperty(entry, "postalCode")
        user.CO = GetProperty(entry, "CO")
        user.UserPrincipalName = GetProperty(entry, "UserPrincipalName")
        user.Login = GetProperty(entry, "sAMAccountName")
        user.logonWorkstations = GetProperty(entry, "logonWorkstations")
        user.profilePath = GetProperty(entry, "profilePath")
        user.scriptPath = GetProperty(entry, "scriptPath")
        user.homeDirectory = GetProperty(entry, "homeDirectory")
        user.homeDrive = GetProperty(entry, "homeDrive")

        user.homePhone = GetProperty(entry, "homePhone")
        oX = entry.Properties("otherHomePhone").Value
        If oX Is Nothing Then
            user.otherHomePhone = ""
        ElseIf Not IsArray(oX) Then
            user.otherHomePhone = oX.ToString
        Else
            For lngIndex = 0 To oX.GetUpperBound(0)
                user.otherHomePhone = user.otherHomePhone & oX.GetValue(lngIndex) & " "
            Next lngIndex
        End If

        user.pager = GetProperty(entry, "pager")
        oX = entry.Properties("otherPager").Value
        If oX Is Nothing Then
            user.otherPager = ""
        ElseIf Not IsArray(oX) Then
            user.otherPager = oX.ToString
        Else
            For lngIndex = 0 To oX.GetUpperBound(0)
                user.otherPager = user.otherPager & oX.GetValue(lngIndex) & " "
            Next lngIndex
        End If

        user.mobile = GetProperty(entry, "mobile")
        oX = entry.Properties("otherMobile").Value
        If oX Is Nothing Then
            user.otherMobile = ""
        ElseIf Not IsArray(oX) Then
            user.otherMobile = oX.ToString
        Else
            For lngIndex = 0 To oX.GetUpperBound(0)
                user.otherMobile = user.otherMobile & oX.GetValue(lngIndex) & " "
            Next lngIndex
        End If

        user.FacsimileTelephoneNumber = GetProperty(entry, "facsimileTelephoneNumber")
        oX = entry.Properties("otherFacsimileTelephoneNumber").Value
        If oX Is Nothing Then
            user.otherFacsimileTelephoneNumber = ""
        ElseIf Not IsArray(oX) Then
            user.otherFacsimileTelephoneNumber = oX.ToString
        Else
            For lngIndex = 0 To oX.GetUpperBound(0)
                user.otherFacsimileTelephoneNumber = user.otherFacsimileTelephoneNumber & oX.GetValue(lngIndex) & " "
            Next lngIndex
        End If

        user.ipPhone = GetProperty(entry, "ipPhone")
        oX = entry.Properties("otherIpPhone").Value
        If oX Is Nothing Then
            user.otherIpPhone = ""
        ElseIf Not IsArray(oX) Then
            user.otherIpPhone = oX.ToString
        Else
            For lngIndex = 0 To oX.GetUpperBound(0)
                user.otherIpPhone = user.otherIpPhone & oX.GetValue(lngIndex) & " "
            Next lngIndex
        End If

        user.info = GetProperty(entry, "info")
        user.title = GetProperty(entry, "title")
        user.department = GetProperty(entry, "department")
        user.company = GetProperty(entry, "company")
        user.manager = GetProperty(entry, "manager")
        user.cn = GetProperty(entry, "cn")
        user.DistinguishedName = GetProperty(entry, "distinguishedName")

        user.personalTitle = GetProperty(entry, "personalTitle")
        user.extensionName = GetProperty(entry, "extensionName")

        ' Builds the display label as "surname, given name". Example: sn "Alpha" and givenName
        ' "Beta" give "Alpha, Beta". With only a given name it becomes "Beta", without a leading
        ' comma.
        If Not String.IsNullOrEmpty(user.sn) Then
            user.OurDisplayName = user.sn.Trim()
        End If
        If Not String.IsNullOrEmpty(user.givenName) Then
            user.OurDisplayName = user.OurDisplayName + IIf(String.IsNullOrEmpty(user.sn), "", ", ") + user.givenName.Trim()
        End If
        ' With neither name part present, the directory displayName is used instead.
        If String.IsNullOrEmpty(user.OurDisplayName) Then
            user.OurDisplayName = user.DisplayName
        End If
        ' The mail address is always appended in brackets. Example: "Alpha, Beta" with mail "m"
        ' gives "Alpha, Beta [m]", and an empty mail gives "Alpha, Beta []".
        user.OurDisplayName = user.OurDisplayName & " [" & user.Mail & "]"
        ' deliverAndRedirect holds "TRUE" or "FALSE" text. Convert.ToBoolean parses it, and an
        ' absent value means forwarding without keeping a copy.
        If GetProperty(entry, "deliverAndRedirect") <> String.Empty Then
            user.DeliverAndRedirect = System.Convert.ToBoolean(GetProperty(entry, "deliverAndRedirect"))
        Else
            user.DeliverAndRedirect = False
        End If

        ' All fifteen extension attributes are copied into xData by index 1 to 15. This lets the
        ' listings test the slot chosen by cSettings.xtensionAttribut.
        user.xData(1) = GetProperty(entry, "extensionAttribute1")
        user.xData(2) = GetProperty(entry, "extensionAttribute2")
        user.xData(3) = GetProperty(entry, "extensionAttribute3")
        user.xData(4) = GetProperty(entry, "extensionAttribute4")
        user.xData(5) = GetProperty(entry, "extensionAttribute5")
        user.xData(6) = GetProperty(entry, "extensionAttribute6")
        user.xData(7) = GetProperty(entry, "extensionAttribute7")
        user.xData(8) = GetProperty(entry, "extensionAttribute8")
        user.xData(9) = GetProperty(entry, "extensionAttribute9")
        user.xData(10) = GetProperty(entry, "extensionAttribute10")
        user.xData(11) = GetProperty(entry, "extensionAttribute11")
        user.xData(12) = GetProperty(entry, "extensionAttribute12")
        user.xData(13) = GetProperty(entry, "extensionAttribute13")
        user.xData(14) = GetProperty(entry, "extensionAttribute14")
        user.xData(15) = GetProperty(entry, "extensionAttribute15")

        Return user
    End Function
    ''' <summary>
    ''' Finds an Exchange server object by name under the configuration root. It returns the second
    ''' space-separated word of its serialNumber. Example: "A B C" gives "B".
    ''' </summary>
    Public Function GetExchangeServerVersionbyServername(ByVal Servername As String) As String
        Dim result As String = String.Empty
        ' An empty or Nothing name returns an empty string, while a name with no match returns
        ' Nothing. Callers must handle both.
        If String.IsNullOrEmpty(Servername) Then
            TraceUtils.WriteLine("GetExchangeServerVersionbyServername - SERVERNAME is EMPTY")
            Return String.Empty
        End If
        ' The search runs under the shared configurationADEntry, so this method depends on Init
        ' having bound it.
        Dim ldapPath As DirectoryEntry = configurationADEntry

        Dim myDirectorySearcher As New DirectorySearcher()
        myDirectorySearcher.PageSize = 9000
        TraceUtils.WriteLine(String.Format("GetExchangeServerVersionbyServername - DE: {0}", ldapPath.Path))
        myDirectorySearcher.SearchRoot = ldapPath
        ' The server name is escaped, so characters such as "*" in it are matched literally
        ' instead of acting as wildcards.
        myDirectorySearcher.Filter = "(&(objectClass=msExchExchangeServer)(name=" + EscapeLdapFilterValue(Servername) + "))"
        myDirectorySearcher.SearchScope = SearchScope.Subtree

        Dim searchResults As SearchResultCollection = myDirectorySearcher.FindAll()
        TraceUtils.WriteLine(String.Format("GetExchangeServerVersionbyServername - Found {0} entries", searchResults.Count))
        If searchResults.Count > 0 Then
            For Each searchResult As SearchResult In searchResults
                For Each propname As String In searchResult.Properties.PropertyNames
                    Dim propertyValue As String = propname

                Next

                ' Only the first result is used. A serialNumber without a space makes the (1)
                ' index throw to the caller.
                Dim strVersion As String = searchResult.Properties("serialNumber")(0).ToString.Split(" "c)(1)
                ' Closes the shared configuration entry before returning.
                ldapPath.Close()
                Return strVersion

            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Loads a user by DN through the chosen controller with domain-qualified credentials. The text
    ''' "-GravisZeichen-" in the DN is replaced by an apostrophe before binding.
    ''' </summary>
    Public Function GetUserByDistinguishedName(ByVal distinguishedName As String) As User
        distinguishedName = distinguishedName.Replace("-GravisZeichen-", "'")
        Dim ldapPath As New DirectoryEntry("LDAP://" & IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") & distinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
        ' RefreshCache forces the bind, so a DN that does not exist throws here to the caller
        ' instead of producing an empty User.
        ldapPath.RefreshCache()
        Return FetchTheUser(ldapPath)
    End Function
    Public Function GetUserByCompleteDistinguishedName(ByVal distinguishedName As String) As User
        Dim ldapPath As New DirectoryEntry(distinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
        ldapPath.RefreshCache()
        Return FetchTheUser(ldapPath)
    End Function
    ''' <summary>
    ''' Returns the DN of a user's forwarding target. It checks the in-memory list AppAllUsers
    ''' first, then the directory by account name, and falls back to the stored ForwardDGN when the
    ''' lookup fails.
    ''' </summary>
    Public Function GetForwardUserBysAMAccountName(ByVal user As DB.UserPropertiesInfo) As String
        Dim result As String = user.ForwardDGN

        ' The in-memory list is searched only when a stored forwarding DN exists. Otherwise the
        ' directory lookup runs straight away.
        If Not String.IsNullOrEmpty(user.ForwardDGN) Then
            TraceUtils.WriteLine(String.Format("GetForwardUserBysAMAccountName - DGN: {0} ", user.ForwardDGN))
            Try
                For u As Integer = 0 To AppAllUsers.Count - 1
                    ' Only the stored account name is lower-cased. A match needs the Login in
                    ' AppAllUsers to be held in lower case already.
                    If user.ForwardsAMAccountName.ToLower = AppAllUsers(u).Login Then
                        Return AppAllUsers(u).DistinguishedName
                    End If
                Next
            Catch ex As Exception
                TraceUtils.WriteLine(String.Format("GetForwardUserBysAMAccountName - ex1: {0} ", ex.ToString))
            End Try
        End If
        Dim fowardUser As User = GetUserBysAMAccountName(user.ForwardsAMAccountName)
        Try
            ' GetUserBysAMAccountName returns Nothing when no account matches. Reading
            ' DistinguishedName then throws, and the Catch restores the stored ForwardDGN.
            result = fowardUser.DistinguishedName
        Catch ex As Exception
            TraceUtils.WriteLine(String.Format("ERROR - GetForwardUserBysAMAccountName CAN NOT GET USER - ex: {0} ", ex.ToString))
            result = user.ForwardDGN
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Finds one user by account name and returns the first match, or Nothing. A value containing
    ''' "@" is treated as a mail address and handed to GetUserByMail.
    ''' </summary>
    Public Function GetUserBysAMAccountName(ByVal sAMAccountName As String) As User
        If sAMAccountName.IndexOf("@") > -1 Then
            Return GetUserByMail(sAMAccountName)
        End If

        Dim ldapPath As DirectoryEntry
        ' Unlike the other listings, a UseOtherLdap value that starts with "cn=" is ignored here,
        ' and the search runs from the shared root.
        If String.IsNullOrEmpty(UseOtherLdap) Or UseOtherLdap.ToLower.StartsWith("cn=") Then
            ldapPath = GetDirectoryObject()
        Else
            ldapPath = New DirectoryEntry("LDAP://" & UseOtherLdap)
            TraceUtils.WriteLine("GetUserBysAMAccountName - LDAP Param: {0}", UseOtherLdap)
        End If

        Dim myDirectorySearcher As New DirectorySearcher()
        myDirectorySearcher.PageSize = 9000
        myDirectorySearcher.SearchRoot = ldapPath
        ' The account name is escaped before it goes into the filter, so "*" matches only a
        ' literal asterisk.
        myDirectorySearcher.Filter = "(samAccountName=" & EscapeLdapFilterValue(sAMAccountName) & ")"
        myDirectorySearcher.SearchScope = SearchScope.Subtree
        Dim searchResults As SearchResultCollection = myDirectorySearcher.FindAll()
        TraceUtils.WriteLine(String.Format("GetUserBysAMAccountName - Found {0} entries", searchResults.Count))
        If searchResults.Count > 0 Then
            For Each searchResult As SearchResult In searchResults

                TraceUtils.WriteLine("GetUserBysAMAccountName - 1")
                Dim entry As DirectoryEntry = searchResult.GetDirectoryEntry()

                TraceUtils.WriteLine("GetUserBysAMAccountName - 2")
                Dim roadWarrior As User = FetchTheUser(entry)

                TraceUtils.WriteLine("GetUserBysAMAccountName - 3")

                ' The search base is closed before returning. When it came from
                ' GetDirectoryObject, that is the shared root entry.
                ldapPath.Close()
                Try
                    TraceUtils.WriteLine("GetUserBysAMAccountName - 4 " & roadWarrior.Login)
                Catch ex As Exception
                    TraceUtils.WriteLine("EX GetUserBysAMAccountName - 4")
                End Try

                Return roadWarrior

            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Finds one user by exact mail value, the same way GetUserBysAMAccountName finds one by
    ''' account name. It returns the first match or Nothing. Its trace lines reuse the account-name
    ''' method's labels.
    ''' </summary>
    Public Function GetUserByMail(ByVal Mailadress As String) As User
        Dim ldapPath As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Or UseOtherLdap.ToLower.StartsWith("cn=") Then
            ldapPath = GetDirectoryObject()
        Else
            ldapPath = New DirectoryEntry("LDAP://" & UseOtherLdap)
            TraceUtils.WriteLine("GetUserBysAMAccountName - LDAP Param: {0}", UseOtherLdap)
        End If

        Dim myDirectorySearcher As New DirectorySearcher()
        myDirectorySearcher.PageSize = 9000
        myDirectorySearcher.SearchRoot = ldapPath
        ' Only the primary mail attribute is searched. Other proxy addresses of the mailbox are
        ' not matched.
        myDirectorySearcher.Filter = "(mail=" & EscapeLdapFilterValue(Mailadress) & ")"
        myDirectorySearcher.SearchScope = SearchScope.Subtree
        Dim searchResults As SearchResultCollection = myDirectorySearcher.FindAll()
        TraceUtils.WriteLine(String.Format("GetUserBysAMAccountName - Found {0} entries", searchResults.Count))
        If searchResults.Count > 0 Then
            For Each searchResult As SearchResult In searchResults

                TraceUtils.WriteLine("GetUserBysAMAccountName - 1")
                Dim entry As DirectoryEntry = searchResult.GetDirectoryEntry()

                TraceUtils.WriteLine("GetUserBysAMAccountName - 2")
                Dim roadWarrior As User = FetchTheUser(entry)

                TraceUtils.WriteLine("GetUserBysAMAccountName - 3")

                ldapPath.Close()
                Try
                    TraceUtils.WriteLine("GetUserBysAMAccountName - 4 " & roadWarrior.Login)
                Catch ex As Exception
                    TraceUtils.WriteLine("EX GetUserBysAMAccountName - 4")
                End Try

                Return roadWarrior

            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the last "/"-separated part of the user's msExchHomeServerName with "cn=" removed.
    ''' Example: "/o=Org/cn=Servers/cn=EX01" gives "EX01". It returns Nothing when no account
    ''' matches.
    ''' </summary>
    Public Function GetUserHomeMDBBysAMAccountName(ByVal sAMAccountName As String) As String
        Dim ldapPath As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            ldapPath = GetDirectoryObject()
        Else
            ldapPath = New DirectoryEntry("LDAP://" & UseOtherLdap)
            TraceUtils.WriteLine("GetUserHomeMDBBysAMAccountName - LDAP Param: {0}", UseOtherLdap)
        End If

        Dim myDirectorySearcher As New DirectorySearcher()
        myDirectorySearcher.PageSize = 9000
        myDirectorySearcher.SearchRoot = ldapPath
        myDirectorySearcher.Filter = "(samAccountName=" & EscapeLdapFilterValue(sAMAccountName) & ")"
        myDirectorySearcher.SearchScope = SearchScope.Subtree
        Dim searchResults As SearchResultCollection = myDirectorySearcher.FindAll()
        TraceUtils.WriteLine(String.Format("GetUserHomeMDBBysAMAccountName - Found {0} entries", searchResults.Count))
        If searchResults.Count > 0 Then
            For Each searchResult As SearchResult In searchResults
                Dim usrEntry As DirectoryEntry = searchResult.GetDirectoryEntry()
                ' A missing attribute gives an empty string. Split then yields one empty element,
                ' so the result is an empty string rather than Nothing.
                Dim hme As String = GetProperty(usrEntry, "msExchHomeServerName")
                TraceUtils.WriteLine(String.Format("UsersHomeMDB complete {0} ", hme))
                Try
                    Dim home() As String = Split(hme, "/")
                    hme = home(home.GetUpperBound(0)).ToString
                    ' Replace is case-sensitive. Only the lower-case "cn=" prefix is removed, so
                    ' "CN=EX01" would stay as is.
                    hme = hme.Replace("cn=", "")
                Catch
                    TraceUtils.WriteLine("ERROR: " + sAMAccountName + " UsersHomeMDB not found")
                End Try
                ldapPath.Close()
                Return hme
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Same lookup as GetUserHomeMDBBysAMAccountName, but it always searches from the shared root
    ''' and ignores UseOtherLdap.
    ''' </summary>
    Public Function GetUserHomeMDBBysAMAccountNameInRoot(ByVal sAMAccountName As String) As String
        Dim ldapPath As DirectoryEntry
        ldapPath = GetDirectoryObject()
        Dim myDirectorySearcher As New DirectorySearcher()
        myDirectorySearcher.PageSize = 9000
        myDirectorySearcher.SearchRoot = ldapPath
        myDirectorySearcher.Filter = "(samAccountName=" & EscapeLdapFilterValue(sAMAccountName) & ")"
        myDirectorySearcher.SearchScope = SearchScope.Subtree
        Dim searchResults As SearchResultCollection = myDirectorySearcher.FindAll()
        TraceUtils.WriteLine(String.Format("GetUserHomeMDBBysAMAccountName - Found {0} entries", searchResults.Count))
        If searchResults.Count > 0 Then
            For Each searchResult As SearchResult In searchResults
                Dim usrEntry As DirectoryEntry = searchResult.GetDirectoryEntry()
                Dim hme As String = GetProperty(usrEntry, "msExchHomeServerName")
                TraceUtils.WriteLine(String.Format("UsersHomeMDB complete {0} ", hme))
                Try
                    Dim home() As String = Split(hme, "/")
                    hme = home(home.GetUpperBound(0)).ToString
                    hme = hme.Replace("cn=", "")
                Catch
                    TraceUtils.WriteLine("ERROR: " + sAMAccountName + " UsersHomeMDB not found")
                End Try
                ldapPath.Close()
                Return hme
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Lists mailbox users that are direct members of the given group. Each user is taken from the
    ''' supplied cache keyed by login when present, and is only fully fetched from the directory
    ''' when absent. The usual system-mailbox and extension-attribute rules are applied.
    ''' </summary>
    Public Function GetUserListOfGroup(ByVal group As Group, ByVal _allUsers As SortedList(Of String, User)) As List(Of User)
        Dim result As New List(Of User)

        TraceUtils.WriteLine("GetUserListOfGroup - Searching mail-enabled users for group {0}", group.Name)

        Dim ldapPath As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            ldapPath = GetDirectoryObject()
        Else
            ldapPath = New DirectoryEntry("LDAP://" & UseOtherLdap)
            TraceUtils.WriteLine("GetUserListOfGroup - LDAP Param: {0}", UseOtherLdap)
        End If

        Dim myDirectorySearcher As New DirectorySearcher
        myDirectorySearcher.PageSize = 9000
        myDirectorySearcher.SearchRoot = ldapPath
        Dim filter As String = "(|"
        Dim strLine As String

        For Each strLine In If(_homeMDB, New Specialized.StringCollection())
            filter = filter + "(homeMDB=" + strLine + ")"
        Next
        filter = filter & ")"
        filter = "(homemdb=*)"

        ' The group DN is escaped before it goes into memberOf=, so DN characters such as
        ' parentheses do not break the filter. Only direct membership is matched; members of
        ' nested groups are not returned.
        myDirectorySearcher.Filter = "(&(objectClass=user)(objectCategory=person)(memberOf=" & EscapeLdapFilterValue(group.DistinguishedName) & ")" + filter + ")"
        TraceUtils.WriteLine("Search filter: {0}", myDirectorySearcher.Filter)
        myDirectorySearcher.SearchScope = SearchScope.Subtree
        Dim searchResults As SearchResultCollection = myDirectorySearcher.FindAll()
        TraceUtils.WriteLine(String.Format("Found {0} entries", searchResults.Count))
        For Each searchResult As SearchResult In searchResults
            Dim entry As DirectoryEntry = searchResult.GetDirectoryEntry()
            ' The account name is read first, so a user already in the cache costs no full
            ' attribute fetch.
            Dim u As User = FetchSamAccountname(entry)

            Dim user As User = Nothing
            ' The cache key must equal the login exactly as read from sAMAccountName. SortedList
            ' keys are compared with the default comparer of the list.
            If (_allUsers.ContainsKey(u.Login)) Then
                user = _allUsers(u.Login)
            Else
                user = FetchTheUser(entry)
            End If
            Dim addUser As Boolean = True
            ' Same exclusions as GetAllNewUsers: system-mailbox prefixes drop the user, then the
            ' extension attribute overrides with "-" or "+".
            If user.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) Then addUser = False
            If user.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) Then addUser = False
            If user.Mail.ToLower.StartsWith("SystemMailbox".ToLower) Then addUser = False
            If user.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) Then addUser = False
            If user.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) Then addUser = False
            If user.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) Then addUser = False

            If String.Compare(user.xData(cSettings.xtensionAttribut), "-", True) = 0 Then addUser = False
            If String.Compare(user.xData(cSettings.xtensionAttribut), "+", True) = 0 Then addUser = True

            If addUser Then
                result.Add(user)
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Replaces the forwarding target of a user. Existing altRecipient and deliverAndRedirect
    ''' values are cleared first, then the new target is written and committed. An empty forwardUser
    ''' therefore just removes forwarding.
    ''' </summary>
    Public Sub SetForwardingAddressForUser(ByVal user As User, ByVal forwardUser As String, Optional ByVal deliverAndRedirect As Boolean = False)
        Dim ldapPath As New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + user.DistinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
        ldapPath.RefreshCache()

        ' Both attributes are cleared before the new values are added, so the result never mixes
        ' an old target with a new delivery flag.
        If ldapPath.Properties.Contains("altRecipient") Then
            ldapPath.Properties("altRecipient").Clear()
        End If
        If ldapPath.Properties.Contains("deliverAndRedirect") Then
            ldapPath.Properties("deliverAndRedirect").Clear()
        End If
        ' VB compares Nothing as equal to String.Empty, so a Nothing target also counts as "no
        ' forwarding".
        If String.Empty <> forwardUser Then
            ldapPath.Properties("altRecipient").Add(forwardUser)
            ' deliverAndRedirect is written only together with a target, and only as "TRUE".
            ' Turning it off is done by the clear above.
            If deliverAndRedirect Then
                ldapPath.Properties("deliverAndRedirect").Add("TRUE")
            End If
        End If
        ldapPath.CommitChanges()
        ldapPath.Close()
    End Sub
    ''' <summary>
    ''' Removes forwarding from the user's DN by clearing altRecipient and deliverAndRedirect and
    ''' committing. Attributes that are not set are left alone.
    ''' </summary>
    Public Sub ResetForwardingAddressForUser(ByVal user As User)
        Dim ldapPath As New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + user.DistinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
        ldapPath.RefreshCache()

        If ldapPath.Properties.Contains("altRecipient") Then
            ldapPath.Properties("altRecipient").Clear()
        End If
        If ldapPath.Properties.Contains("deliverAndRedirect") Then
            ldapPath.Properties("deliverAndRedirect").Clear()
        End If
        ldapPath.CommitChanges()
        ldapPath.Close()
    End Sub
    ''' <summary>
    ''' Finds the first group whose cn equals the escaped name and converts it with FetchGroup. It
    ''' returns Nothing when no group matches, or when FetchGroup fails.
    ''' </summary>
    Public Function GetGroupByName(ByVal groupName As String) As Group
        Dim ldapPath As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            ldapPath = GetDirectoryObject()
        Else
            ldapPath = New DirectoryEntry("LDAP://" + UseOtherLdap)
            TraceUtils.WriteLine("GetGroupByName - LDAP Param: {0}", UseOtherLdap)
        End If

        Dim myDirectorySearcher As New DirectorySearcher()
        myDirectorySearcher.PageSize = 9000
        myDirectorySearcher.SearchRoot = ldapPath
        TraceUtils.WriteLine("MB - GetGroupByName:" & groupName)
        myDirectorySearcher.Filter = "(&(objectClass=group) (cn=" & EscapeLdapFilterValue(groupName) & "))"
        myDirectorySearcher.SearchScope = SearchScope.Subtree
        Dim result As SearchResult = myDirectorySearcher.FindOne()
        If Not result Is Nothing Then
            Dim entry As DirectoryEntry = result.GetDirectoryEntry()
            Return FetchGroup(entry)
        End If
        TraceUtils.WriteLine("ERROR GetGroupByName RETURN Nothing:" & groupName)
        Return Nothing
    End Function
    ''' <summary>
    ''' Lists mailbox users for the configured server. The filter comes from MyDefinedGroups when
    ''' set, otherwise it is a mailbox-user filter. Per-entry failures are traced and skipped, and a
    ''' failure of the whole search returns the users gathered so far.
    ''' </summary>
    Public Function GetAllExchangeServerUsers() As List(Of User)
        Dim result As New List(Of User)
        Try
            TraceUtils.WriteLine("GetAllExchangeServerUsers - Searching mail-enabled users for Exchange Server {0}", _exchangeServer)

            Dim ldapPath As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                ldapPath = GetDirectoryObject()
            Else
                ldapPath = New DirectoryEntry("LDAP://" & UseOtherLdap)
                TraceUtils.WriteLine("GetAllExchangeServerUsers - Searching mail-enabled users LDAP Param: {0}", UseOtherLdap)
            End If

            Dim myDirectorySearcher As New DirectorySearcher
            myDirectorySearcher.PageSize = 9000
            myDirectorySearcher.SearchRoot = ldapPath

            If Not String.IsNullOrEmpty(MyDefinedGroups) Then
                ' MyDefinedGroups is read as a ";"-separated list of pairs, and only the second
                ' item of each pair goes into the OR filter. Example: "A;(x);B;(y)" gives
                ' "(|(x)(y))". With an odd item count, the last item is never used.
                Dim groups() As String = MyDefinedGroups.Split(";"c)
                Dim i As Integer = 0

                myDirectorySearcher.Filter = "(|"
                For i = 0 To groups.GetUpperBound(0) - 1 Step 2
                    myDirectorySearcher.Filter &= groups(i + 1)
                Next
                myDirectorySearcher.Filter &= ")"
            Else
                Dim strLine As String
                Dim filter As String = String.Empty

                filter = "(|"
                For Each strLine In _homeMDB
                    filter = filter + "(homeMDB=" + strLine + ")"
                Next
                filter = filter & ")"
                filter = "(homemdb=*)"
                Dim membOfLine As String = String.Empty

                ' The filter in use selects person objects of the user class that have any
                ' homeMDB, which means all mailbox users, not only those on _exchangeServer.
                myDirectorySearcher.Filter = "(&(objectClass=user)(objectCategory=person)" + membOfLine + filter + ")"

            End If

            TraceUtils.WriteLine("GetAllExchangeServerUsers - Search filter: {0}", myDirectorySearcher.Filter)
            myDirectorySearcher.SearchScope = SearchScope.Subtree
            Dim searchResults As SearchResultCollection = myDirectorySearcher.FindAll()
            TraceUtils.WriteLine(String.Format("GetAllExchangeServerUsers - Found {0} entries", searchResults.Count))
            ' The counter starts at 0, so DoEvents runs on results 1, 21, 41 and so on. This keeps
            ' the UI responsive during long scans.
            Dim doEventsCounter As Integer = 0
            If searchResults.Count > 0 Then
                For Each searchResult As SearchResult In searchResults
                    If doEventsCounter <= 0 Then
                        Application.DoEvents()
                        doEventsCounter = 20
                    End If
                    doEventsCounter -= 1
                    ' Each result has its own Try, so one entry that cannot be fetched is traced
                    ' and the scan goes on with the next one.
                    Try

                        Dim entry As DirectoryEntry = searchResult.GetDirectoryEntry()
                        Dim user As User = FetchTheUser(entry)
                        Dim addUser As Boolean = True
                        ' This listing also drops accounts whose displayName starts with
                        ' "SystemMailbox". That test is case-sensitive, unlike the lower-cased
                        ' tests after it.
                        If user.DisplayName.StartsWith("SystemMailbox") Then addUser = False
                        If user.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) Then addUser = False
                        If user.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) Then addUser = False
                        If user.Mail.ToLower.StartsWith("SystemMailbox".ToLower) Then addUser = False
                        If user.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) Then addUser = False
                        If user.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) Then addUser = False
                        If user.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) Then addUser = False

                        If String.Compare(user.xData(cSettings.xtensionAttribut), "-", True) = 0 Then addUser = False
                        If String.Compare(user.xData(cSettings.xtensionAttribut), "+", True) = 0 Then addUser = True

                        If addUser Then
                            result.Add(user)
                        End If
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR LINE GetAllExchangeServerUsers: " & ex.ToString)
                    End Try
                Next
            End If
            ldapPath.Close()
            TraceUtils.WriteLine("")
        Catch exp As Exception
            TraceUtils.WriteLine("ERROR: " & exp.ToString)
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Builds a group list for display. The first element is a pseudo-group holding every mailbox
    ''' user from GetAllExchangeServerUsers, followed by each directory group that has at least one
    ''' of those users as a direct member.
    ''' </summary>
    Public Function GetAllGroupsNew() As ArrayList
        Dim allGroups As New List(Of Group)
        ' The pseudo-group's name comes from the language table, so it follows the UI language,
        ' not the directory.
        Dim allUsers As New Group(ReturnLanguageString("xallUsersGroup"))
        allGroups.Add(allUsers)

        allUsers.Users.AddRange(GetAllExchangeServerUsers())

        Dim ldapPath As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            ldapPath = GetDirectoryObject()
        Else
            ldapPath = New DirectoryEntry("LDAP://" + UseOtherLdap)
            TraceUtils.WriteLine("GetAllGroupsNew - LDAP Param: {0}", UseOtherLdap)
        End If

        ' Every object of the group class under the base is read, including security groups
        ' without mail.
        Dim myDirectorySearcher As New DirectorySearcher() With {.PageSize = 9000, .SearchRoot = ldapPath, .Filter = "(objectClass=group)", .SearchScope = SearchScope.Subtree}
        Dim searchResults As SearchResultCollection = myDirectorySearcher.FindAll()

        If searchResults.Count > 0 Then
            For Each searchResult As SearchResult In searchResults
                Dim entry As DirectoryEntry = searchResult.GetDirectoryEntry()
                Dim sagroup As Group = FetchGroup(entry)
                ' Membership is found by checking each user's MemberOf list against the group DN,
                ' ignoring case. Only users already in the pseudo-group can appear, and nested
                ' members are not expanded.
                For Each u As User In allUsers.Users
                    For Each m As String In u.MemberOf
                        If String.Compare(sagroup.DistinguishedName, m, True) = 0 Then
                            Dim addMember As Boolean = True
                            ' A group hidden from address lists gets no members unless its
                            ' extension attribute is "+". It then stays empty and is left out
                            ' below.
                            If sagroup.HideFromAddressLists Then addMember = False
                            If sagroup.xDataX = "+" Then addMember = True
                            If addMember = False Then Exit For
                            sagroup.Users.Add(u)

                            ' After the first matching memberOf entry the inner loop stops, so a
                            ' user is added to a group at most once.
                            Exit For
                        End If
                    Next
                Next
                ' Groups with no qualifying members are dropped, and so are groups whose extension
                ' attribute is "-", whatever their members.
                If sagroup.Users.Count > 0 Then
                    If Not sagroup.xDataX = "-" Then
                        allGroups.Add(sagroup)
                    End If
                End If
                entry.Close()
            Next
        End If

        ldapPath.Close()
        ' The list is copied into an untyped ArrayList for callers that expect one. Element 0 is
        ' always the pseudo-group.
        Return New ArrayList(allGroups.ToArray)
    End Function
    ''' <summary>
    ''' Returns the ADsPath of every organizational unit under the search base, as text. Each entry
    ''' is closed once its path has been read.
    ''' </summary>
    Public Function GetAllOUs() As ArrayList
        Dim list As New List(Of String)
        Dim ldapPath As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            ldapPath = GetDirectoryObject()
        Else
            ldapPath = New DirectoryEntry("LDAP://" + UseOtherLdap)
            TraceUtils.WriteLine("GetAllGroupsNew - LDAP Param: {0}", UseOtherLdap)
        End If

        Dim myDirectorySearcher As New DirectorySearcher() With {.PageSize = 9000, .SearchRoot = ldapPath, .Filter = "(objectClass=organizationalUnit)", .SearchScope = SearchScope.Subtree}
        Dim searchResults As SearchResultCollection = myDirectorySearcher.FindAll()

        If searchResults.Count > 0 Then
            For Each searchResult As SearchResult In searchResults
                Dim entry As DirectoryEntry = searchResult.GetDirectoryEntry()
                list.Add(entry.Path)
                entry.Close()
            Next
        End If

        ldapPath.Close()
        Return New ArrayList(list.ToArray)
    End Function
    ''' <summary>
    ''' Returns mailbox users sorted by surname, with the usual exclusions. Users without a mail
    ''' address are also dropped. A failed search returns the users collected so far.
    ''' </summary>
    Public Function GetAllUsers() As List(Of User)
        Dim result As New List(Of User)
        Try
            Dim ldapPath As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                ldapPath = GetDirectoryObject()
            Else
                ldapPath = New DirectoryEntry("LDAP://" & UseOtherLdap)
                TraceUtils.WriteLine("GetAllUsers - LDAP Param: {0}", UseOtherLdap)
            End If

            Dim myDirectorySearcher As New DirectorySearcher() With {.PageSize = 9000, .SearchRoot = ldapPath, .Sort = New SortOption("sn", SortDirection.Ascending)}
            myDirectorySearcher.Filter = "(&(objectClass=user)(objectCategory=person)(homeMDB=*))"
            myDirectorySearcher.SearchScope = SearchScope.Subtree
            Dim searchResults As SearchResultCollection = myDirectorySearcher.FindAll()
            TraceUtils.WriteLine(String.Format("GetAllUsers - Found {0} entries", searchResults.Count))
            If searchResults.Count > 0 Then
                For Each searchResult As SearchResult In searchResults
                    Dim user As User = FetchTheUser(searchResult.GetDirectoryEntry())
                    Dim contad As Integer = 3
                    While contad > 0
                        contad -= 1
                        If user.Mail.IndexOf("@") > -1 Then
                            Exit While
                        End If
                    End While
                    Dim addUser As Boolean = True
                    If user.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) Then addUser = False
                    If user.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) Then addUser = False
                    If user.Mail.ToLower.StartsWith("SystemMailbox".ToLower) Then addUser = False
                    If user.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) Then addUser = False
                    If user.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) Then addUser = False
                    If user.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) Then addUser = False

                    If String.Compare(user.xData(cSettings.xtensionAttribut), "-", True) = 0 Then addUser = False
                    If String.Compare(user.xData(cSettings.xtensionAttribut), "+", True) = 0 Then addUser = True
                    ' An empty mail address drops the user even when the extension attribute says
                    ' "+", because this test comes after the override.
                    If String.IsNullOrEmpty(user.Mail) Then addUser = False
                    If addUser Then
                        result.Add(user)
                    End If
                Next
            End If
            ldapPath.Close()
            Return result
        Catch exp As Exception
            TraceUtils.WriteLine("ERROR GetAllUsers: " & exp.ToString)
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Returns the lower-cased common names of the groups the account is a direct member of.
    ''' Example: "CN=Sales Team,OU=G,DC=ad,DC=local" gives "sales team". Any failure, including no
    ''' matching account, gives an empty list.
    ''' </summary>
    Public Function GetUserMemberOf(searchUserName As String) As List(Of String)
        Dim tmpMemberOf As List(Of String) = New List(Of String)
        Dim searcher As DirectorySearcher = Nothing
        Try
            Dim ldapPath As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                ldapPath = GetDirectoryObject()
            Else
                ldapPath = New DirectoryEntry("LDAP://" & UseOtherLdap)
                TraceUtils.WriteLine("GetAllUsers_And_Groups - LDAP Param: {0}", UseOtherLdap)
            End If

            searcher = New DirectorySearcher()
            searcher.PageSize = 9000
            searcher.SearchRoot = ldapPath
            ' Matches on sAMAccountName with the value escaped. Only the first match is used.
            searcher.Filter = "(&(objectClass=User) (sAMAccountName=" & EscapeLdapFilterValue(searchUserName) & "))"
            ' Only MemberOf is requested, so the search returns just that attribute instead of the
            ' full object.
            searcher.PropertiesToLoad.Add("MemberOf")
            Dim res As SearchResult = searcher.FindOne()
            For i As Integer = 0 To res.Properties("MemberOf").Count - 1
                Dim tmpStr As String = res.Properties("MemberOf")(i).ToString()
                tmpStr = tmpStr.ToLower()
                ' Skips the three characters "cn=" and takes everything up to the first comma,
                ' which is the group's common name.
                tmpMemberOf.Add(tmpStr.Substring(3, tmpStr.IndexOf(",") - 3))
            Next
        Catch ex As Exception
        Finally
            ' The searcher is disposed in Finally, so it is released on both the success and the
            ' failure path.
            If Not searcher Is Nothing Then searcher.Dispose()
        End Try
        Return tmpMemberOf
    End Function
    ''' <summary>
    ''' Returns the name of every group under the search base, without its RDN prefix. On failure
    ''' the error is shown in a message box, and the names read so far are returned.
    ''' </summary>
    Public Function GetAllGroupsAsList() As List(Of String)
        Dim tmpAllGroups As List(Of String) = New List(Of String)
        Dim searcher As DirectorySearcher = Nothing

        Try

            Dim ldapPath As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                ldapPath = GetDirectoryObject()
            Else
                ldapPath = New DirectoryEntry("LDAP://" & UseOtherLdap)
                TraceUtils.WriteLine("GetAllGroups - LDAP Param: {0}", UseOtherLdap)
            End If

            searcher = New DirectorySearcher()
            searcher.PageSize = 9000
            searcher.SearchRoot = ldapPath
            searcher.Filter = "(&(objectClass=Group))"
            searcher.SearchScope = SearchScope.Subtree
            searcher.PropertiesToLoad.Add("Name")
            Dim resCol As SearchResultCollection = searcher.FindAll()
            For Each res As SearchResult In resCol
                ' The entry Name is the relative name, such as "CN=Team". Substring(3) drops the
                ' "CN=" and leaves "Team".
                Dim tmpGr As String = res.GetDirectoryEntry.Name.ToString()
                tmpAllGroups.Add(tmpGr.Substring(3))
            Next
        Catch ex As Exception
            TraceUtils.WriteLine("MBox GetAllGroupsAsList")
            MessageBox.Show(ex.ToString)
        Finally
            If Not searcher Is Nothing Then searcher.Dispose()
        End Try
        Return tmpAllGroups
    End Function
    ''' <summary>
    ''' Returns the account names of the direct members of every object whose CN equals the given
    ''' name. Members without sAMAccountName are skipped. A failure is written to Trace, and the
    ''' names gathered so far are returned.
    ''' </summary>
    Public Function GetGroupMembers(ByVal strGroup As String) As List(Of String)
        Dim tmpGroupMember As List(Of String) = New List(Of String)
        Dim de As DirectoryEntry
        Dim deSearch As DirectorySearcher
        Dim resultCol As SearchResultCollection
        Dim result As SearchResult
        Dim sMember As String
        Dim rpc As ResultPropertyCollection

        Try
            If String.IsNullOrEmpty(UseOtherLdap) Then
                de = GetDirectoryObject()
            Else
                de = New DirectoryEntry("LDAP://" & UseOtherLdap)
                TraceUtils.WriteLine("GetGroupMembers - LDAP Param: {0}", UseOtherLdap)
            End If


            ' The CN filter has no object-class test, so any object with that common name is
            ' searched for members, not only groups.
            deSearch = New DirectorySearcher(de, "(CN=" & EscapeLdapFilterValue(strGroup) & ")")
            deSearch.PageSize = 9000
            resultCol = deSearch.FindAll()
            For Each result In resultCol
                rpc = result.Properties
                For Each sMember In rpc("member")
                    'Here, we get ldap path of the user
                    Dim deMember As New DirectoryEntry("LDAP://" + sMember)
                    ' Each member DN is bound serverless with the identity of the process, not the
                    ' stored credentials. Reading Value loads that member's attributes.
                    Dim oMember As Object = deMember.Properties("sAMAccountName").Value

                    If Not oMember Is Nothing Then
                        'We add the account name to the list
                        tmpGroupMember.Add(oMember.ToString)
                    End If
                Next
            Next

        Catch ex As Exception
            Trace.Write(ex.Message)
        End Try
        Return tmpGroupMember
    End Function
    ''' <summary>
    ''' Returns mailbox users sorted by surname, followed by mail-enabled groups converted to User
    ''' objects, with the usual exclusions applied to both. A failure returns the list built so far.
    ''' </summary>
    Public Function GetAllUsers_And_Groups() As List(Of User)
        Dim result As New List(Of User)
        Try
            Dim ldapPath As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                ldapPath = GetDirectoryObject()
            Else
                ldapPath = New DirectoryEntry("LDAP://" & UseOtherLdap)
                TraceUtils.WriteLine("GetAllUsers_And_Groups - LDAP Param: {0}", UseOtherLdap)
            End If


            Dim myDirectorySearcher As New DirectorySearcher
            myDirectorySearcher.PageSize = 9000
            myDirectorySearcher.SearchRoot = ldapPath
            myDirectorySearcher.Sort.PropertyName = "sn"
            myDirectorySearcher.Sort.Direction = SortDirection.Ascending
            ' Same mailbox-user filter as GetAllUsers, but users without a mail address are kept
            ' here.
            myDirectorySearcher.Filter = "(&(objectClass=user)(objectCategory=person)(homeMDB=*))"
            myDirectorySearcher.SearchScope = SearchScope.Subtree
            Dim searchResults As SearchResultCollection = myDirectorySearcher.FindAll()
            TraceUtils.WriteLine(String.Format("GetAllUsers_And_Groups - Found {0} entries", searchResults.Count))
            If searchResults.Count > 0 Then
                For Each searchResult As SearchResult In searchResults
                    Dim user As User = FetchTheUser(searchResult.GetDirectoryEntry())
                    Dim addUser As Boolean = True
                    If user.DisplayName.StartsWith("SystemMailbox") Then addUser = False
                    If user.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) Then addUser = False
                    If user.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) Then addUser = False
                    If user.Mail.ToLower.StartsWith("SystemMailbox".ToLower) Then addUser = False
                    If user.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) Then addUser = False
                    If user.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) Then addUser = False
                    If user.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) Then addUser = False
                    If String.Compare(user.xData(cSettings.xtensionAttribut), "-", True) = 0 Then addUser = False
                    If String.Compare(user.xData(cSettings.xtensionAttribut), "+", True) = 0 Then addUser = True
                    If addUser Then
                        result.Add(user)
                    End If
                Next
            End If
            ldapPath.Close()

            myDirectorySearcher.SearchRoot = ldapPath
            ' The second pass reads all groups. A group is kept only if it has a mail address and
            ' is not hidden, unless its extension attribute says "+".
            myDirectorySearcher.Filter = "(objectClass=group)"
            myDirectorySearcher.SearchScope = SearchScope.Subtree
            searchResults = myDirectorySearcher.FindAll()
            If searchResults.Count > 0 Then
                For Each searchResult As SearchResult In searchResults
                    Dim adsGroupe As DirectoryEntry = searchResult.GetDirectoryEntry()
                    Dim fadsg As Group = FetchGroup(adsGroupe)

                    ' The group is mapped into a User, so groups and users can share one result
                    ' list.
                    Dim user As User = FetchGroupAsUser(searchResult.GetDirectoryEntry())
                    Dim addGroup As Boolean = True
                    Try

                        ' An exception in this block leaves addGroup at its last value. The empty
                        ' Catch means such a group is still added.
                        If user.HideFromAddressLists Then addGroup = False
                        If user.Mail = String.Empty Then addGroup = False
                        If user.DisplayName.StartsWith("SystemMailbox") Then addGroup = False
                        If user.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) Then addGroup = False
                        If user.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) Then addGroup = False
                        If user.Mail.ToLower.StartsWith("SystemMailbox".ToLower) Then addGroup = False
                        If user.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) Then addGroup = False
                        If user.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) Then addGroup = False
                        If user.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) Then addGroup = False
                        If String.Compare(user.xData(cSettings.xtensionAttribut), "-", True) = 0 Then addGroup = False
                        If String.Compare(user.xData(cSettings.xtensionAttribut), "+", True) = 0 Then addGroup = True
                    Catch ex As Exception

                    End Try
                    If addGroup Then
                        result.Add(user)
                    End If
                    adsGroupe.Close()
                Next
            End If
            ldapPath.Close()
            Return result
        Catch exp As Exception
            TraceUtils.WriteLine("ERROR GetAllUsers_And_Groups: " & exp.ToString)
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Returns users, contacts, groups, public folders and dynamic distribution lists that carry a
    ''' mailNickname, starting from the given ADsPath or from the shared root when it is empty. A
    ''' second pass appends mail-enabled groups.
    ''' </summary>
    Public Function GetAllUsers_And_Groups_From_GlobalAdressList(ByVal myGAL As String) As ArrayList
        Dim result As New ArrayList

        Dim ldapPath As DirectoryEntry
        If String.IsNullOrEmpty(myGAL) Then
            ldapPath = GetDirectoryObject()
        Else
            ldapPath = New DirectoryEntry("LDAP://" & myGAL)
            TraceUtils.WriteLine("GetAllUsers_And_Groups_From_GlobalAdressList - LDAP Param: {0}", myGAL)
        End If

        Dim myDirectorySearcher As New DirectorySearcher
        myDirectorySearcher.PageSize = 9000
        myDirectorySearcher.SearchRoot = ldapPath
        myDirectorySearcher.Sort.PropertyName = "sn"
        myDirectorySearcher.Sort.Direction = SortDirection.Ascending
        ' Every branch of the OR requires mailnickname, which is what the directory sets on
        ' mail-enabled objects. The two person branches together cover users with and without a
        ' mailbox.
        myDirectorySearcher.Filter = "(& (mailnickname=*) (| (&(objectCategory=person)(objectClass=user)(!(homeMDB=*))(!(msExchHomeServerName=*)))(&(objectCategory=person)(objectClass=user)(|(homeMDB=*)(msExchHomeServerName=*)))(&(objectCategory=person)(objectClass=contact))(objectCategory=group)(objectCategory=publicFolder)(objectCategory=msExchDynamicDistributionList) ))"
        myDirectorySearcher.SearchScope = SearchScope.Subtree
        Dim searchResults As SearchResultCollection = myDirectorySearcher.FindAll()
        TraceUtils.WriteLine(String.Format("GetAllUsers_And_Groups_From_GlobalAdressList - Found {0} entries", searchResults.Count))
        If searchResults.Count > 0 Then
            For Each searchResult As SearchResult In searchResults
                Dim user As User = FetchTheUser(searchResult.GetDirectoryEntry())
                ' Each hit is loaded a second time by DN through the chosen controller. A DN that
                ' cannot be bound throws out of the method.
                Dim checkuser As User = GetUserByDistinguishedName(user.DistinguishedName)
                Dim oHideFromAddressLists As Boolean = checkuser.HideFromAddressLists
                Dim addUser As Boolean = True
                If user.DisplayName.StartsWith("SystemMailbox") Then addUser = False
                If user.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) Then addUser = False
                If user.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) Then addUser = False
                If user.Mail.ToLower.StartsWith("SystemMailbox".ToLower) Then addUser = False
                If user.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) Then addUser = False
                If user.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) Then addUser = False
                If user.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) Then addUser = False
                If String.Compare(user.xData(cSettings.xtensionAttribut), "-", True) = 0 Then addUser = False
                If String.Compare(user.xData(cSettings.xtensionAttribut), "+", True) = 0 Then addUser = True

                If addUser Then
                    result.Add(user)
                End If
            Next
        End If
        ldapPath.Close()

        myDirectorySearcher.SearchRoot = ldapPath
        myDirectorySearcher.Filter = "(objectClass=group)"
        myDirectorySearcher.SearchScope = SearchScope.Subtree
        searchResults = myDirectorySearcher.FindAll()
        If searchResults.Count > 0 Then
            For Each searchResult As SearchResult In searchResults
                Dim adsGroupe As DirectoryEntry = searchResult.GetDirectoryEntry()
                Dim fadsg As Group = FetchGroup(adsGroupe)
                Dim user As User = FetchGroupAsUser(searchResult.GetDirectoryEntry())
                Dim addGroup As Boolean = True
                Try
                    If user.Mail = String.Empty Then addGroup = False
                    If user.DisplayName.StartsWith("SystemMailbox") Then addGroup = False
                    If user.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) Then addGroup = False
                    If user.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) Then addGroup = False
                    If user.Mail.ToLower.StartsWith("SystemMailbox".ToLower) Then addGroup = False
                    If user.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) Then addGroup = False
                    If user.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) Then addGroup = False
                    If user.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) Then addGroup = False
                    If String.Compare(user.xData(cSettings.xtensionAttribut), "-", True) = 0 Then addGroup = False
                    If String.Compare(user.xData(cSettings.xtensionAttribut), "+", True) = 0 Then addGroup = True
                Catch ex As Exception

                End Try
                If addGroup Then
                    result.Add(user)
                End If
                adsGroupe.Close()

                adsGroupe.Close()
            Next
        End If
        ldapPath.Close()
        Return result
    End Function
    ''' <summary>
    ''' Maps a group entry onto a User. The account name is stored as both login and sn, the name
    ''' becomes the display label, and the configured extension attribute goes into its xData slot.
    ''' It returns Nothing after tracing if a read fails.
    ''' </summary>
    Private Function FetchGroupAsUser(ByVal entry As DirectoryEntry) As User
        Try
            Dim user As New User(GetProperty(entry, "sAMAccountName"))
            user.Description = GetProperty(entry, "description")
            ' OurDisplayName takes the plain group name. Unlike users, groups get no bracketed
            ' mail suffix.
            user.OurDisplayName = GetProperty(entry, "name")
            user.sn = GetProperty(entry, "sAMAccountName")
            user.DistinguishedName = GetProperty(entry, "distinguishedName")
            user.Mail = GetProperty(entry, "mail")
            ' Only the slot selected by cSettings is filled, which is all the listing filters
            ' read.
            user.xData(cSettings.xtensionAttribut) = GetProperty(entry, "extensionAttribute" & cSettings.xtensionAttribut)
            If user.Mail.ToLower().StartsWith("post") Then
            End If

            Dim hideVal As String
            hideVal = GetProperty(entry, "msExchHideFromAddressLists")
            If Not String.IsNullOrEmpty(hideVal) Then
                user.HideFromAddressLists = CBool(hideVal)
            Else
                user.HideFromAddressLists = False
            End If
            TraceUtils.WriteLine("FetchGroupAsUser: " & user.Login)
            Return user
        Catch ex As Exception
            TraceUtils.WriteLine("ERROR LINE FetchGroup: " & ex.ToString)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns a one-element list holding the pseudo-group of all mailbox users. Members of the
    ''' given group DN are added to it, each looked up by account name.
    ''' </summary>
    Public Function GetAllCNGroupsNew(ByVal ldap As String) As ArrayList
        Dim allGroups As New List(Of Group)
        Dim allUsers As New Group(ReturnLanguageString("xallUsersGroup"))
        allGroups.Add(allUsers)

        allUsers.Users.AddRange(GetAllExchangeServerUsers())

        ' Members are read through the instance held in myADcontroller, not through Me.
        Dim myMemberList As List(Of String) = myADcontroller.GetCNGroupMembers(ldap)
        For i As Integer = 0 To myMemberList.Count - 1
            ' GetUserBysAMAccountName returns Nothing for an account it cannot find, and that
            ' Nothing is added to the group as is.
            allUsers.Users.Add(GetUserBysAMAccountName(myMemberList(i)))
        Next


        Return New ArrayList(allGroups.ToArray)
    End Function

    ''' <summary>
    ''' Returns the account names of the members of the group named by the first RDN of a DN.
    ''' Members are bound serverless with the process identity. A failure is written to Trace, and
    ''' the names gathered so far are returned.
    ''' </summary>
    Public Function GetCNGroupMembers(ByVal strGroup As String) As List(Of String)
        Dim tmpGroupMember As List(Of String) = New List(Of String)
        Dim de As DirectoryEntry
        Dim deSearch As DirectorySearcher
        Dim resultCol As SearchResultCollection
        Dim result As SearchResult
        Dim sMember As String
        Dim rpc As ResultPropertyCollection

        Try

            de = GetDirectoryObject()
            ' Keeps the DN up to its first comma. Example: "CN=Team,OU=G,DC=ad,DC=local" gives
            ' "CN=Team". Without a comma, Substring throws, and an empty list is returned.
            strGroup = strGroup.Substring(0, strGroup.ToLower.IndexOf(","))

            ' The RDN is wrapped in parentheses and used as the filter, "(CN=Team)". It is not
            ' escaped.
            deSearch = New DirectorySearcher(de, "(" & strGroup & ")")
            deSearch.PageSize = 9000
            resultCol = deSearch.FindAll()
            For Each result In resultCol
                rpc = result.Properties
                For Each sMember In rpc("member")
                    'Here, we get ldap path of the user
                    Dim deMember As New DirectoryEntry("LDAP://" + sMember)
                    Dim oMember As Object = deMember.Properties("sAMAccountName").Value

                    If Not oMember Is Nothing Then
                        'We add the account name to the list
                        tmpGroupMember.Add(oMember.ToString)
                    End If
                Next
            Next

        Catch ex As Exception
            Trace.Write(ex.Message)
        End Try
        Return tmpGroupMember
    End Function


    ''' <summary>
    ''' Returns one User per member account of the group DN, in member order, for filling a tree
    ''' view. Accounts that cannot be found appear as Nothing.
    ''' </summary>
    Public Function GetAllCNUsersToTreeViewNew(ByVal ldap As String) As ArrayList
        Dim allUsers As New ArrayList
        Dim myMemberList As List(Of String) = myADcontroller.GetCNGroupMembers(ldap)
        For i As Integer = 0 To myMemberList.Count - 1
            allUsers.Add(GetUserBysAMAccountName(myMemberList(i)))
        Next
        Return allUsers
    End Function

    ''' <summary>
    ''' Same as the User overload, but takes the DN directly. The existing target and delivery flag
    ''' are cleared, then the new ones are written, and an empty forwardUser only clears.
    ''' </summary>
    Public Sub SetForwardingAddressForUser(ByVal DistinguishedName As String, ByVal forwardUser As String, Optional ByVal deliverAndRedirect As Boolean = False)
        Dim ldapPath As New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + DistinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
        ldapPath.RefreshCache()
        If ldapPath.Properties.Contains("altRecipient") Then
            ldapPath.Properties("altRecipient").Clear()
        End If
        If ldapPath.Properties.Contains("deliverAndRedirect") Then
            ldapPath.Properties("deliverAndRedirect").Clear()
        End If
        If String.Empty <> forwardUser Then
            ldapPath.Properties("altRecipient").Add(forwardUser)
            If deliverAndRedirect Then
                ldapPath.Properties("deliverAndRedirect").Add("TRUE")
            End If
        End If
        ldapPath.CommitChanges()
        ldapPath.Close()
    End Sub
    ''' <summary>
    ''' Clears forwarding for a DN. An empty or Nothing DN returns before any bind, so the domain
    ''' root itself is never touched.
    ''' </summary>
    Public Sub ResetForwardingAddressForUser(ByVal DistinguishedName As String)
        If String.IsNullOrEmpty(DistinguishedName) Then Exit Sub


        Dim ldapPath As New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + DistinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
        ldapPath.RefreshCache()
        If ldapPath.Properties.Contains("altRecipient") Then
            ldapPath.Properties("altRecipient").Clear()
        End If
        If ldapPath.Properties.Contains("deliverAndRedirect") Then
            ldapPath.Properties("deliverAndRedirect").Clear()
        End If
        ldapPath.CommitChanges()
        ldapPath.Close()
    End Sub
    ''' <summary>
    ''' Reads the altRecipient DN of the given user and loads that target with
    ''' GetUserByDistinguishedName, so the target's apostrophe token is replaced and it is read
    ''' through the chosen controller.
    ''' </summary>
    Public Function GetForwardingAddressForUser(ByVal DistinguishedName As String) As User
        Dim ldapPath As New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + DistinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
        ldapPath.RefreshCache()
        ' GetProperty returns only the first altRecipient value, or an empty string when
        ' forwarding is not set.
        Dim fRecipient As String = GetProperty(ldapPath, "altRecipient")
        Return GetUserByDistinguishedName(fRecipient)
    End Function
End Class
