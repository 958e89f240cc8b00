Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.Principal
Imports System.Data.SqlClient
Imports System.Collections.Specialized
Imports Update4to5.DB
Imports System.Runtime.InteropServices
Imports Independentsoft.Webdav

Public Class ADController
    Dim _adController As String
    Dim _domainName As String
    ''' <summary>
    ''' Account name used as given for the root, RootDSE, configuration and GetUserDirectoryEntry
    ''' binds. The user-lookup and forwarding binds instead send _domainName, a backslash and this
    ''' name.
    ''' </summary>
    Dim _userName As String
    Dim _password As String
    Dim _exchangeServer As String
    ''' <summary>
    ''' DNs of mailbox-store objects (objectClass msExchPrivateMDB) whose msExchOwningServer starts
    ''' with "cn=" plus _exchangeServer. It stays Nothing when Init fails before filling it, so
    ''' readers wrap it in If(_homeMDB, New StringCollection()).
    ''' </summary>
    Dim _homeMDB As StringCollection
    ''' <summary>
    ''' Bound to the domain DN built from _domainName at _adController. GetDirectoryObject hands out
    ''' this same object as the search root, so every search that does not use UseOtherLdap shares
    ''' it.
    ''' </summary>
    Dim _rootADEntry As DirectoryEntry
    ''' <summary>
    ''' Entry for the configuration naming context read from RootDSE. Init searches it for mailbox
    ''' stores, and GetExchangeServerVersionbyServername uses it as its search root.
    ''' </summary>
    Public configurationADEntry As DirectoryEntry
    ''' <summary>
    ''' Set from RootDSE by Init, or as a side effect of CheckAdController in the DNS fallback. The
    ''' configuration bind near the end of Init is built from this path.
    ''' </summary>
    Dim _domainConfigurationPath As String
    Dim _domainRootPath As String


    Public Sub New(ByVal domainName As String, ByVal userName As String, ByVal password As String, ByVal exchangeServer As String, Optional ByVal adController As String = "")
        ' When WorkModeEWSOnly is True, no directory work is done and every field stays Nothing.
        ' Any later method that goes through GetDirectoryObject then fails when it reads the
        ' missing root entry.
        If WorkModeEWSOnly = True Then
            TraceUtils.WriteLine(String.Format("WorkModeEWSOnly {0} - Exit ADController NEW", WorkModeEWSOnly))
            Return
        End If

        ' Retry budget for Init. Only a COMException is retried, after a one-second pause. The
        ' first three failures bring i to 2, 1 and 0 and are retried, so Init runs at most four
        ' times; the fourth COMException (i = -1) is rethrown. Other exception types leave at
        ' once.
        Dim i As Integer = 3
        Do While True
            Try
                Init(domainName, userName, password, exchangeServer, adController)
                Return
            Catch ex As System.Runtime.InteropServices.COMException
                i -= 1
                If i < 0 Then Throw
                Threading.Thread.Sleep(1000)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Returns the lowercased name of a controller for the DNS domain in computerSite, or in this
    ''' computer's site when computerSite is empty. An empty string means the domain name was empty,
    ''' the domain could not be reached, or no controller was found.
    ''' </summary>
    Public Function GetDomainController(ByVal dNSDomainName As String, ByVal computerSite As String, ByVal forceSiteDC As Boolean, ByVal UserName As String, ByVal Password As String) As String
        Dim objDomain As System.DirectoryServices.ActiveDirectory.Domain
        Dim dcName As String = String.Empty
        If dNSDomainName.Length = 0 Then Return String.Empty
        ' If the caller gives no site, this computer's site is looked up. When that lookup throws,
        ' the site stays empty and the controller search below runs with an empty site name.
        If computerSite.Length = 0 Then
            ' FIND DC USING CURRENT SITE ####
            Try
                Dim adSite As System.DirectoryServices.ActiveDirectory.ActiveDirectorySite
                adSite = System.DirectoryServices.ActiveDirectory.ActiveDirectorySite.GetComputerSite
                computerSite = adSite.Name
            Catch ex As Exception
                computerSite = String.Empty
            End Try
        End If
        Try
            ' With a user name, the domain context carries UserName and Password; otherwise it
            ' uses the account the process runs as. Failing to reach the domain returns an empty
            ' string instead of throwing.
            If Not String.IsNullOrEmpty(UserName) Then
                objDomain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, dNSDomainName, UserName, Password))
            Else
                objDomain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, dNSDomainName))
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
        Try
            ' FindDomainController throws when the site has no reachable controller. The catch
            ' turns that into an empty name so the fallback below can decide.
            dcName = objDomain.FindDomainController(computerSite).Name.ToLower
        Catch ex As Exception
            dcName = String.Empty
        End Try
        ' The fallback to the domain's first controller runs only when forceSiteDC is False and a
        ' user name was given. Init passes True, so there the result is the site controller or
        ' empty. GetFirstDomainController does not guard its own GetDomain call, so errors from it
        ' reach this method's caller.
        If dcName.Length = 0 AndAlso Not forceSiteDC Then
            If Not String.IsNullOrEmpty(UserName) Then dcName = GetFirstDomainController(dNSDomainName, UserName, Password)
        End If
        ' RETURN DC WITHIN CURRENT SITE SCOPE ####
        Return dcName
    End Function
    ''' <summary>
    ''' Returns the lowercased name of the first entry in the domain's DomainControllers collection,
    ''' or empty when the collection is empty. DomainDN receives the DNS domain name from
    ''' GetDomainController, not a DN.
    ''' </summary>
    Private Function GetFirstDomainController(ByVal DomainDN As String, ByVal DomainAndUsername As String, ByVal Password As String) As String
        Dim dcName As String = String.Empty
        Dim arrDC As System.DirectoryServices.ActiveDirectory.DomainControllerCollection
        Dim objDomain As System.DirectoryServices.ActiveDirectory.Domain
        If Not String.IsNullOrEmpty(DomainAndUsername) Then
            objDomain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, DomainDN, DomainAndUsername, Password))
        Else
            objDomain = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, DomainDN))
        End If
        arrDC = objDomain.DomainControllers
        If Not (arrDC Is Nothing) AndAlso arrDC.Count > 0 Then
            Try
                dcName = arrDC(0).Name.ToLower
            Catch ex As Exception
                dcName = String.Empty
            End Try
        End If
        Return dcName
    End Function

    ''' <summary>
    ''' Reads the site name that the Netlogon service keeps in the registry; this avoids a directory
    ''' query. Any registry error is swallowed and gives an empty name.
    ''' </summary>
    Private Shared Function GetSiteNameFromRegistry() As String
        Dim siteName As String = String.Empty
        Dim netlogonParams As Microsoft.Win32.RegistryKey = Nothing
        ' Read values that were written by Netlogon service
        Try
            netlogonParams = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\Netlogon\Parameters", False)
            If netlogonParams IsNot Nothing Then
                siteName = netlogonParams.GetValue("DynamicSiteName", String.Empty).ToString
                ' The stored text can carry a trailing NUL, and everything from the first NUL on
                ' is cut: "Site1" followed by a NUL gives "Site1". A NUL at index 0 leaves the
                ' text as read, because the test is n > 0.
                Dim n As Integer = siteName.IndexOf(Chr(0))
                If n > 0 Then
                    siteName = siteName.Substring(0, n)
                End If
            End If
        Catch
        End Try
        Return siteName
    End Function


    ''' <summary>
    ''' Shared, so it needs no instance; Init's funcdcrw mode calls it. It returns a writeable
    ''' controller of the current domain, preferring one in this computer's site, or an empty
    ''' string. Domain.GetCurrentDomain sits outside any Try, so when no current domain can be found
    ''' the exception reaches the caller.
    ''' </summary>
    Public Shared Function GetWriteableDomainController() As String
        Dim DNSDomainName As String = Domain.GetCurrentDomain.Name
        Dim objDomain As Domain
        Dim dcName As String = String.Empty
        Dim siteName As String
        siteName = String.Empty
        If DNSDomainName.Length = 0 Then Return ""
        ' FIND USING CURRENT SITE ####
        Try
            TraceUtils.WriteLine(String.Format("{0} Start Ermittlung aktuelle Site", Date.Now))
            ' The registry value is tried first. Only an empty result falls back to
            ' ActiveDirectorySite.GetComputerSite, and any failure leaves the site empty, so only
            ' the domain-wide search below runs.
            siteName = GetSiteNameFromRegistry()  'This a LOT quicker 
            If String.IsNullOrEmpty(siteName) Then
                Dim adSite As System.DirectoryServices.ActiveDirectory.ActiveDirectorySite
                adSite = System.DirectoryServices.ActiveDirectory.ActiveDirectorySite.GetComputerSite
                siteName = adSite.Name
            End If
            TraceUtils.WriteLine(String.Format("{0} Ende Ermittlung aktuelle Site", Date.Now))
        Catch ex As Exception
            siteName = ""
        End Try
        Try
            TraceUtils.WriteLine(String.Format("{0} Start Verbindung Domain", Date.Now))
            ' Connects as the process account. The credentials kept by Init are not used in this
            ' shared method.
            objDomain = Domain.GetDomain(New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, DNSDomainName))
            TraceUtils.WriteLine(String.Format("{0} Ende Verbindung Domain", Date.Now))
        Catch ex As Exception
            Return ""
        End Try
        ' RETURN DC WITHIN CURRENT SITE SCOPE ####
        Try
            TraceUtils.WriteLine(String.Format("{0} Start Find Domain Controller", Date.Now))
            Dim domctrl As DomainController
            ' The site search runs only when the site is known. The search below runs only when it
            ' gives no name, also when the site has no writeable controller and the search throws.
            If Not String.IsNullOrEmpty(siteName) Then
                Try
                    domctrl = objDomain.FindDomainController(siteName, LocatorOptions.WriteableRequired)
                    If Not domctrl Is Nothing Then
                        dcName = domctrl.Name
                    End If
                Catch ex As Exception
                End Try
            End If

            ' The domain-wide search for any writeable controller. If it throws, the outer catch
            ' turns the result into an empty name.
            If String.IsNullOrEmpty(dcName) Then
                domctrl = objDomain.FindDomainController(LocatorOptions.WriteableRequired)
                If Not domctrl Is Nothing Then
                    dcName = domctrl.Name
                End If
            End If

            TraceUtils.WriteLine(String.Format("{0} Ende Find Domain Controller", Date.Now))
        Catch ex As Exception
            dcName = String.Empty
        End Try
        Return dcName
    End Function

    ''' <summary>
    ''' Stores the credentials, picks the controller, reads the naming contexts, binds the root and
    ''' configuration entries and fills _homeMDB. It is the only place that sets _adController.
    ''' Errors inside the discovery block and inside the store scan are caught. The steps between
    ''' those two blocks have no guard, so their exceptions reach the constructor's retry loop.
    ''' </summary>
    Private Sub Init(ByVal domainName As String, ByVal userName As String, ByVal password As String, ByVal exchangeServer As String, Optional ByVal adServer As String = "")

        _domainName = domainName
        _userName = userName
        _password = password
        _exchangeServer = exchangeServer

        ' Determine domain DN (ex.: DC=demo,DC=com) from the provided domain name (ex.: demo.com)
        Dim tokens As String() = _domainName.Split(New Char() {"."c})
        ' tokens is kept for the later root binds, which rebuild the DN with String.Join.
        ' domainBase holds the same DN and is used only by the CheckAdController fallback.
        For i As Integer = 0 To tokens.Length - 1
            tokens(i) = "DC=" & tokens(i)
        Next i
        Dim domainBase As String = String.Join(",", tokens)

        ' Discovery runs only when the caller passed no server. With an explicit adServer, control
        ' goes straight to the final root bind, and RootDSE is not read in this call.
        If String.IsNullOrEmpty(adServer) = True Then

            Try
                ' First try the ADController in INI if set
                If Not String.IsNullOrEmpty(INI_ADController) Then
                    If String.IsNullOrEmpty(LastSucessFullADController) Then
                        LastSucessFullADController = INI_ADController
                    End If
                End If

                ' The setting is matched by its lowercased prefix, so "FuncDCRW" and "funcdcrw2"
                ' both take the funcdcrw branch. Each name-based branch resolves a host and keeps
                ' its first IPv4 address; when the host has only IPv6 addresses, adServer stays
                ' empty.
                If LastSucessFullADController = String.Empty Then

                    ' Find which domain controller we are going to use
                    ' Try first with the logonserver
                    Dim logonServer As String = Environ("logonserver").Replace("\\", String.Empty)
                    For Each strIP As System.Net.IPAddress In System.Net.Dns.GetHostEntry(logonServer).AddressList
                        TraceUtils.WriteLine("IPAdresslist: " + strIP.ToString)
                        If strIP.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            adServer = strIP.ToString
                            TraceUtils.WriteLine("Used IP: " + adServer)
                            Exit For
                        End If
                    Next
                ElseIf LastSucessFullADController.ToLower.StartsWith("mydomain") Then
                    TraceUtils.WriteLine("Use Function mydomain")
                    For Each strIP As System.Net.IPAddress In System.Net.Dns.GetHostEntry(domainName).AddressList
                        TraceUtils.WriteLine("IPAdresslist A: " + strIP.ToString)
                        If strIP.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            adServer = strIP.ToString
                            TraceUtils.WriteLine("Used IP A: " + adServer)
                            Dim he As Net.IPHostEntry = System.Net.Dns.GetHostEntry(adServer)
                            TraceUtils.WriteLine("Hostname A: " + he.HostName)
                            Exit For
                        End If
                    Next
                ElseIf LastSucessFullADController.ToLower.StartsWith("funcdcrw") Then
                    TraceUtils.WriteLine("Use Function funcdcrw")
                    Dim dt1 As Date = Date.Now
                    TraceUtils.WriteLine(String.Format("{0} Start Ermittlung Writeable DC", Date.Now))
                    Dim LastSuccesfulDCRW As String = GetWriteableDomainController()
                    TraceUtils.WriteLine("Dauer für die Ermittlung eines Writeable DC: {0} sekunden", Date.Now.Subtract(dt1).TotalSeconds)
                    TraceUtils.WriteLine(String.Format("{0} Ende Ermittlung Writeable DC", Date.Now))
                    If Not String.IsNullOrEmpty(LastSuccesfulDCRW) Then
                        For Each strIP As System.Net.IPAddress In System.Net.Dns.GetHostEntry(LastSuccesfulDCRW).AddressList
                            TraceUtils.WriteLine("IPAdresslist A: " + strIP.ToString)
                            If strIP.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                adServer = strIP.ToString
                                TraceUtils.WriteLine("Used IP A: " + adServer)
                                Dim he As Net.IPHostEntry = System.Net.Dns.GetHostEntry(adServer)
                                TraceUtils.WriteLine("Hostname A: " + he.HostName)
                                Exit For
                            End If
                        Next
                    End If
                ElseIf LastSucessFullADController.ToLower.StartsWith("founddcrw") Then
                    TraceUtils.WriteLine("Use Function founddcrw")
                    Dim LastSuccesfulDCRW As String
                    LastSuccesfulDCRW = System.DirectoryServices.ActiveDirectory.DomainController.FindOne(New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.Domain), System.DirectoryServices.ActiveDirectory.ActiveDirectorySite.GetComputerSite.ToString, DirectoryServices.ActiveDirectory.LocatorOptions.WriteableRequired).Name
                    For Each strIP As System.Net.IPAddress In System.Net.Dns.GetHostEntry(LastSuccesfulDCRW).AddressList
                        TraceUtils.WriteLine("IPAdresslist A: " + strIP.ToString)
                        If strIP.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            adServer = strIP.ToString
                            TraceUtils.WriteLine("Used IP A: " + adServer)
                            Dim he As Net.IPHostEntry = System.Net.Dns.GetHostEntry(adServer)
                            TraceUtils.WriteLine("Hostname A: " + he.HostName)
                            Exit For
                        End If
                    Next
                ElseIf LastSucessFullADController.ToLower.StartsWith("localdomain") Then
                    TraceUtils.WriteLine("Use Function localdomain")
                    Dim LastSuccesfulDC As String
                    LastSuccesfulDC = GetDomainController(domainName, "", True, userName, password)
                    For Each strIP As System.Net.IPAddress In System.Net.Dns.GetHostEntry(LastSuccesfulDC).AddressList
                        TraceUtils.WriteLine("IPAdresslist A: " + strIP.ToString)
                        If strIP.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            adServer = strIP.ToString
                            TraceUtils.WriteLine("Used IP A: " + adServer)
                            Dim he As Net.IPHostEntry = System.Net.Dns.GetHostEntry(adServer)
                            TraceUtils.WriteLine("Hostname A: " + he.HostName)
                            Exit For
                        End If
                    Next
                ElseIf LastSucessFullADController.ToLower.StartsWith("localserver") Then
                    TraceUtils.WriteLine("Use Function localserver")
                    Dim logonServer As String = Environ("logonserver").Replace("\\", String.Empty)
                    For Each strIP As System.Net.IPAddress In System.Net.Dns.GetHostEntry(logonServer).AddressList
                        TraceUtils.WriteLine("IPAdresslist A: " + strIP.ToString)
                        If strIP.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            adServer = strIP.ToString
                            TraceUtils.WriteLine("Used IP A: " + adServer)
                            Dim he As Net.IPHostEntry = System.Net.Dns.GetHostEntry(adServer)
                            TraceUtils.WriteLine("Hostname A: " + he.HostName)
                            Exit For
                        End If
                    Next
                ElseIf LastSucessFullADController.ToLower.StartsWith("myexchange") Then
                    TraceUtils.WriteLine("Use Function localdomain")
                    Dim LastSuccesfulDC As String
                    LastSuccesfulDC = GetDomainController(domainName, "", True, userName, password)
                    For Each strIP As System.Net.IPAddress In System.Net.Dns.GetHostEntry(LastSuccesfulDC).AddressList
                        TraceUtils.WriteLine("IPAdresslist A: " + strIP.ToString)
                        If strIP.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            adServer = strIP.ToString
                            TraceUtils.WriteLine("Used IP A: " + adServer)
                            Dim he As Net.IPHostEntry = System.Net.Dns.GetHostEntry(adServer)
                            TraceUtils.WriteLine("Hostname A: " + he.HostName)
                            Exit For
                        End If
                    Next
                Else
                    adServer = LastSucessFullADController
                    TraceUtils.WriteLine("ADC Init - lastsuccessfull adcontroller: " + adServer)
                End If

                TraceUtils.WriteLine("AD-CONTROLLER: " + adServer)
                ' Forward lookup of the chosen server. A name that cannot be resolved throws here
                ' and sends control to the DNS fallback.
                Dim myHostEntry As Net.IPHostEntry = System.Net.Dns.GetHostEntry(adServer)
                TraceUtils.WriteLine("Hostname AD-CONTROLLER: " + myHostEntry.HostName)


                ' fWait, when present, gets the server name, and DoEvents lets the waiting form
                ' repaint while the blocking directory calls run.
                If Not fWait Is Nothing Then
                    fWait.lbl2ndLine.Text = "AD-Server: " + adServer
                    Windows.Forms.Application.DoEvents()
                End If
                Dim rootDSE As DirectoryEntry = Nothing
                rootDSE = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(adServer), adServer + "/", "") + "RootDSE", _userName, _password)
                Try
                    rootDSE.RefreshCache()
                    _domainConfigurationPath = rootDSE.Properties("configurationNamingContext")(0).ToString
                    TraceUtils.WriteLine("domainConfigurationPath: " + _domainConfigurationPath)
                    _domainRootPath = rootDSE.Properties("defaultNamingContext")(0).ToString
                    TraceUtils.WriteLine("domainRootPath: " + _domainRootPath)
                Finally
                    If rootDSE IsNot Nothing Then rootDSE.Dispose()
                End Try

                ' Binding and refreshing the root with Secure authentication shows that the
                ' controller accepts the credentials. Only after that succeeds is adServer stored
                ' in LastSucessFullADController for later Inits.
                _rootADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(adServer), adServer + "/", "") + String.Join(",", tokens), _userName, _password, AuthenticationTypes.Secure)
                _rootADEntry.RefreshCache()
                LastSucessFullADController = adServer
                If Not fWait Is Nothing Then
                    fWait.lbl2ndLine.Text = "AD-Server: " + adServer
                    Windows.Forms.Application.DoEvents()
                End If
            Catch ex As Exception
                Try
                    If Not fWait Is Nothing Then
                        fWait.lbl2ndLine.Text = ReturnLanguageString("ErrorInfo") + ": " + adServer
                        Windows.Forms.Application.DoEvents()
                    End If
                    For Each strIP As System.Net.IPAddress In System.Net.Dns.GetHostEntry(domainName).AddressList
                        TraceUtils.WriteLine("ex IPAdresslist: " + strIP.ToString)
                        If strIP.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            ' If the connection works then use this dc and exit from the loop
                            If CheckAdController(strIP.ToString(), domainBase, userName, password) = True Then
                                adServer = strIP.ToString
                                TraceUtils.WriteLine("ex Used IP: " + adServer)
                                Exit For
                            End If
                        End If
                    Next
                    _rootADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(adServer), adServer + "/", "") + String.Join(",", tokens), _userName, _password, AuthenticationTypes.Secure)
                    _rootADEntry.RefreshCache()
                    LastSucessFullADController = adServer
                Catch ex1 As Exception
                End Try
            End Try
        End If
        If Not fWait Is Nothing Then
            fWait.lbl2ndLine.Text = "AD-Server: " + adServer
            Windows.Forms.Application.DoEvents()
        End If
        TraceUtils.WriteLine("ADC Init - Active Directory root..." & _rootADEntry.Path)
        ' From here on, _adController fixes the server for this instance's DN-based binds,
        ' including GetUserDirectoryEntry and the forwarding methods.
        _adController = adServer
        TraceUtils.WriteLine("ADC Init - ADCONTROLLER..." & adServer)
        Try
            TraceUtils.WriteLine("ADC Init - Opening Active Directory root...")
            ' The root entry is built again with the final server and refreshed. An error from
            ' here to the end of Init is traced, not thrown, and can leave configurationADEntry or
            ' _homeMDB unset.
            _rootADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + String.Join(",", tokens), _userName, _password, AuthenticationTypes.Secure)
            TraceUtils.WriteLine("RootEntry: " + _rootADEntry.Path)
            _rootADEntry.RefreshCache()
            TraceUtils.WriteLine("ADC Init - Opening Active Directory Configuration root...")
            TraceUtils.WriteLine("ADC Init - _domainConfigurationPath..." & _domainConfigurationPath)
            ' The configuration entry is bound at the same server, using the path taken from
            ' RootDSE or set by CheckAdController.
            configurationADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + _domainConfigurationPath, _userName, _password, AuthenticationTypes.Secure)
            configurationADEntry.RefreshCache()

            TraceUtils.WriteLine("ADC Init - Searching AD for mailbox stores...")

            TraceUtils.WriteLine("ADC Init - Children: " + UseOnlyThisExchange + "cn=Microsoft Exchange,cn=Services")
            ' Children.Find takes a name relative to the configuration container, and
            ' UseOnlyThisExchange is prepended as is to the fixed relative name. Find throws when
            ' no such child exists, which ends the store scan through the Catch below.
            Dim searcher As DirectorySearcher = New DirectorySearcher(configurationADEntry.Children.Find(UseOnlyThisExchange + "cn=Microsoft Exchange,cn=Services"), "(objectClass=msExchPrivateMDB)")
            searcher.SearchScope = DirectoryServices.SearchScope.Subtree
            ' A non-zero PageSize turns on paged results, so large result sets arrive in pages
            ' rather than being cut at the server's size limit. Every searcher in this class uses
            ' the same value.
            searcher.PageSize = 9000
            Dim results As SearchResultCollection = searcher.FindAll()
            TraceUtils.WriteLine(String.Format("ADC Init - Found {0} entries", results.Count))

            _homeMDB = New StringCollection()
            ' Go through every store...
            Dim result As SearchResult
            For Each result In results
                ' Results that lack either attribute, or hold it with no values, are skipped. This
                ' guarantees that the (0) indexing below has a value to read.
                If Not result.Properties.Contains("distinguishedName") Then Continue For
                If Not result.Properties.Contains("msExchOwningServer") Then Continue For
                If result.Properties("distinguishedName").Count <= 0 Then Continue For
                If result.Properties("msExchOwningServer").Count <= 0 Then Continue For
                TraceUtils.WriteLine("Store {0}", result.Properties("distinguishedName")(0))
                TraceUtils.WriteLine("Server {0}", result.Properties("msExchOwningServer")(0))
                Dim exs As String = CStr(result.Properties("msExchOwningServer")(0))
                ' A case-insensitive prefix test on the owning server's DN. For example,
                ' _exchangeServer "MB01" matches an owner DN that starts with "CN=MB01,".
                If exs.ToLower.StartsWith("cn=" + _exchangeServer.ToLower) Then
                    ' When OnlyAddThisExchange is set, a store is kept only if that text occurs in
                    ' its DN after the first character. IndexOf returns 0 for a match at the very
                    ' start, and that does not count.
                    If Not String.IsNullOrEmpty(OnlyAddThisExchange) Then
                        Dim strDN As String = result.Properties("distinguishedName")(0).ToString
                        If strDN.ToLower.IndexOf(OnlyAddThisExchange.ToLower) > 0 Then
                            _homeMDB.Add(CStr(result.Properties("distinguishedName")(0)))
                        End If
                    Else
                        _homeMDB.Add(CStr(result.Properties("distinguishedName")(0)))
                    End If
                End If
            Next
            TraceUtils.WriteLine("ADC Init - Homemdb-Count: " & _homeMDB.Count)
        Catch EX As Exception
            TraceUtils.WriteException(EX)

        End Try
        TraceUtils.WriteLine("ADC Init - Exit")
    End Sub


    ''' <summary>
    ''' Returns users that have a homeMDB value and whose whenChanged is on or after the start of
    ''' the given day, after the shared exclusion test. The search base is the root, or UseOtherLdap
    ''' when that is set.
    ''' </summary>
    Public Function GetAllNewUsers(ByVal newerthen As DateTime) As List(Of User)
        Dim results As New List(Of User)
        Dim entry As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            entry = GetDirectoryObject()
        Else
            entry = New DirectoryEntry("LDAP://" + UseOtherLdap)
            TraceUtils.WriteLine("GetAllUsers - LDAP Param: {0}", UseOtherLdap)
        End If

        Dim searcher As DirectorySearcher = New DirectorySearcher
        searcher.PageSize = 9000
        searcher.SearchRoot = entry

        Try
            ' The sort request is wrapped so that a NotImplementedException is ignored and the
            ' search simply runs unsorted.
            searcher.Sort.PropertyName = "sn"
            searcher.Sort.Direction = SortDirection.Ascending
        Catch ex As NotImplementedException
        End Try
        'export users with homeMDB
        newerthen = DateSerial(newerthen.Year, newerthen.Month, newerthen.Day)
        Dim FileSearchTime As String = String.Format("{0:yyyyMMdd}000000.0Z", newerthen)
        searcher.Filter = "(&(objectClass=user)(objectCategory=person)(homeMDB=*)(whenchanged>=" + FileSearchTime + "))"

        searcher.SearchScope = DirectoryServices.SearchScope.Subtree
        Dim mysearchRes As SearchResultCollection = searcher.FindAll()
        TraceUtils.WriteLine(String.Format("GetAllUsers - Found {0} entries", mysearchRes.Count))
        If mysearchRes.Count > 0 Then
            Dim result As SearchResult
            For Each result In mysearchRes
                ' The exclusion test shared by the list methods: m_check starts True. It is
                ' cleared, case-insensitively, by a UPN starting with SystemMailbox,
                ' HealthMailbox, DiscoverySearchMailbox, FederatedEmail or "Migration.", by a mail
                ' starting with SystemMailbox, or by "-" in the configured extension slot. "+"
                ' there is checked last and sets it again, so "+" keeps even a HealthMailbox
                ' account.
                Dim theUser As User = FetchTheUser(result.GetDirectoryEntry)
                Dim m_check As Boolean = True
                If theUser.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
                If theUser.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) = True Then m_check = False
                If theUser.Mail.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
                If theUser.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) = True Then m_check = False
                If theUser.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) = True Then m_check = False
                If theUser.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) = True Then m_check = False
                If String.Compare(theUser.xData(cSettings.xtensionAttribut), "-", True) = 0 Then m_check = False
                If String.Compare(theUser.xData(cSettings.xtensionAttribut), "+", True) = 0 Then m_check = True
                If m_check Then results.Add(theUser)
            Next
        End If
        entry.Close()
        Return results
    End Function

#Region "TEST"

    ''' <summary>
    ''' Tests one server by binding the domain DN there, then reads RootDSE. It returns True only
    ''' when both steps succeed; any exception gives False.
    ''' </summary>
    Private Function CheckAdController(ByVal host As String, ByVal domainPath As String, ByVal userLogin As String, ByVal password As String) As Boolean
        Dim strLDAP As String
        Dim strRootDSE As String
        ' With a host, both paths name it. Without one, the domain path also serves as the server
        ' part of the RootDSE path.
        If Not String.IsNullOrEmpty(host) Then
            strLDAP = String.Format("LDAP://{0}/{1}", host, domainPath)
            strRootDSE = String.Format("LDAP://{0}/RootDSE", host)
        Else
            strLDAP = String.Format("LDAP://{0}", domainPath)
            strRootDSE = String.Format("LDAP://{0}/RootDSE", domainPath)
        End If

        Try
            Using entry As DirectoryEntry = New DirectoryEntry(strLDAP, userLogin, password)
                ' This will cause a System.Runtime.InteropServices.
                ' COMException ("The specified domain either does not exist
                '     or cound not be contacted") if DC is down
                '     System.Runtime.InteropServices.COMException allready InnerException!
                ' Throws a COMException "Access is denied" if the User/Password
                '     combination is wrong (if the proper User/Password
                '     combination is provided, the code works)
                entry.RefreshCache()
                ' RootDSE binds on its first property access. The naming contexts are written to
                ' the fields before True is returned, so a failure after the first assignment
                ' leaves _domainConfigurationPath changed even though the method returns False.
                Using rootDSE As DirectoryEntry = New DirectoryEntry(strRootDSE, userLogin, password)
                    _domainConfigurationPath = rootDSE.Properties("configurationNamingContext")(0).ToString
                    TraceUtils.WriteLine("domainConfigurationPath: " + _domainConfigurationPath)
                    _domainRootPath = rootDSE.Properties("defaultNamingContext")(0).ToString
                    TraceUtils.WriteLine("domainRootPath: " + _domainRootPath)
                End Using
                Return True
            End Using
        Catch ex As Exception
            ' ex.InnerException is the COMException type
            '   ("The specified domain either does not exist or cound not be contacted")
        End Try
        Return False
    End Function

#End Region

#Region "PRIVATE"
    ''' <summary>
    ''' Returns the shared root entry itself, not a new binding. When Init never set it, reading
    ''' Path for the trace throws a NullReferenceException.
    ''' </summary>
    Private Function GetDirectoryObject() As DirectoryEntry
        TraceUtils.WriteLine("GetDirectoryObject - RETURN: {0}", _rootADEntry.Path)
        Return _rootADEntry
    End Function

    ''' <summary>
    ''' Reads the first value only, through ToString, so a multi-valued attribute with "a" and "b"
    ''' returns "a". A missing attribute gives String.Empty, never Nothing, which the callers'
    ''' StartsWith and IsNullOrEmpty tests rely on.
    ''' </summary>
    Private Function GetProperty(ByVal entry As DirectoryEntry, ByVal propertyName As String) As String
        If entry.Properties.Contains(propertyName) = True Then
            Return entry.Properties(propertyName)(0).ToString()
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Returns -1 both for a missing attribute and for a value CInt cannot convert, so a stored -1
    ''' cannot be told apart from those cases.
    ''' </summary>
    Private Function GetPropertyInteger(ByVal entry As DirectoryEntry, ByVal propertyName As String) As Integer
        If entry.Properties.Contains(propertyName) = True Then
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
    ''' Maps a group entry to a Group carrying name, description, DN, the configured extension
    ''' attribute and the hidden flag. Any failure is traced, and Nothing is returned instead of a
    ''' partial group.
    ''' </summary>
    Private Function FetchGroup(ByVal entry As DirectoryEntry) As Group

        Try
            Dim theGruppe As New Group(GetProperty(entry, "name"))
            theGruppe.Description = GetProperty(entry, "description")
            theGruppe.DistinguishedName = GetProperty(entry, "distinguishedName")
            ' The attribute name is "extensionAttribute" joined with cSettings.xtensionAttribut,
            ' so a setting of 7 reads extensionAttribute7. GetAllGroupsNew compares the result
            ' with "+" and "-".
            theGruppe.xDataX = GetProperty(entry, "extensionAttribute" + cSettings.xtensionAttribut)
            Dim m_msExchHideFromAddressLists As String = GetProperty(entry, "msExchHideFromAddressLists")
            ' msExchHideFromAddressLists arrives as text, and CBool turns it into a Boolean; an
            ' absent value means not hidden. Text that CBool cannot parse throws and makes
            ' FetchGroup return Nothing.
            If Not String.IsNullOrEmpty(m_msExchHideFromAddressLists) Then
                theGruppe.HideFromAddressLists = CBool(m_msExchHideFromAddressLists)
            Else
                theGruppe.HideFromAddressLists = False
            End If
            TraceUtils.WriteLine("FetchGroup (xtnd): " + theGruppe.Name + " --- " + theGruppe.Description)
            Return theGruppe
        Catch ex As Exception
            TraceUtils.WriteLine("ERROR LINE FetchGroup: " + ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Collects every value as a string. A missing attribute gives an empty list, not Nothing.
    ''' </summary>
    Private Function GetProperties(ByVal entry As DirectoryEntry, ByVal propertyName As String) As List(Of String)
        Dim propertyValues As New List(Of String)

        If entry.Properties.Contains(propertyName) Then
            For Each propertyValue In entry.Properties(propertyName)
                propertyValues.Add(propertyValue.ToString())
            Next propertyValue
        End If

        Return propertyValues
    End Function

    ''' <summary>
    ''' Returns the first value cast to a byte array, or Nothing when the attribute is missing.
    ''' DirectCast throws if the stored value is not a byte array.
    ''' </summary>
    Private Function GetByteProperty(ByVal entry As DirectoryEntry, ByVal propertyName As String) As Byte()
        If entry.Properties.Contains(propertyName) Then
            Return DirectCast(entry.Properties(propertyName)(0), Byte())
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds the SID from the start of the buffer and returns its "S-" string form. A Nothing
    ''' buffer throws, and FetchTheUser catches that.
    ''' </summary>
    Private Function SIDtoString(ByVal sidBinary As Byte()) As String
        Dim sid As New SecurityIdentifier(sidBinary, 0)     ' Right now, we're ignoring the offset
        Return sid.ToString()
    End Function

    ''' <summary>
    ''' Escapes the characters that carry meaning in an LDAP filter value as a backslash and two hex
    ''' digits: "R&amp;D (Ops)*" becomes "R&amp;D \28Ops\29\2a". Nothing or an empty value is
    ''' returned unchanged; every other character, non-ASCII ones included, is copied as is.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In value
            Select Case ch
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ControlChars.NullChar
                    sb.Append("\00")
                Case Else
                    sb.Append(ch)
            End Select
        Next
        Return sb.ToString()
    End Function
#End Region


    ''' <summary>
    ''' Add appends propertyValue to the attribute's existing values rather than replacing them.
    ''' CommitChanges writes the change right away, at the server chosen by Init.
    ''' </summary>
    Public Sub SetProperty(ByVal userDistinguishedName As String, ByVal propertyName As String, ByVal propertyValue As String)
        Dim userEntry As DirectoryEntry = GetUserDirectoryEntry(userDistinguishedName)

        userEntry.Properties(propertyName).Add(propertyValue)

        userEntry.CommitChanges()
    End Sub

    ''' <summary>
    ''' Removes the single value equal to propertyValue, commits, then refreshes the cache before
    ''' closing the entry.
    ''' </summary>
    Public Sub RemovePropertyValue(ByVal userDistinguishedName As String, ByVal propertyName As String, ByVal propertyValue As String)
        Dim userEntry As DirectoryEntry = GetUserDirectoryEntry(userDistinguishedName)

        userEntry.Properties(propertyName).Remove(propertyValue)

        userEntry.CommitChanges()

        userEntry.RefreshCache()
        userEntry.Close()
    End Sub

    ''' <summary>
    ''' The path names the controller chosen in Init, if any, as the other binds do. The constructor
    ''' does not bind; the first property access or commit does. The caller owns the entry.
    ''' </summary>
    Public Function GetUserDirectoryEntry(ByVal userDistinguishedName As String) As DirectoryEntry
        Dim userEntry As DirectoryEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + userDistinguishedName, _userName, _password, AuthenticationTypes.Secure)
        Return userEntry
    End Function

    ''' <summary>
    ''' Reads only sAMAccountName. GetUserListOfGroup uses it as the key into its cache of known
    ''' users before deciding whether to load the full entry.
    ''' </summary>
    Private Function FetchSamAccountname(ByVal entry As DirectoryEntry) As User
        Dim theUser As New User(GetProperty(entry, "sAMAccountName"))
        TraceUtils.WriteLine(String.Format("FetchSamAccountname: {0}", theUser.Login))
        Return theUser
    End Function

    ''' <summary>
    ''' Copies a fixed set of attributes from one entry into a new User; missing single values
    ''' become empty strings through GetProperty. The SID and the two dates are guarded. CBool on
    ''' msExchHideFromAddressLists and Convert.ToBoolean on deliverAndRedirect are not guarded, so
    ''' unparseable text there throws to the caller.
    ''' </summary>
    Private Function FetchTheUser(ByVal entry As DirectoryEntry) As User
        Dim theUser As New User(GetProperty(entry, "sAMAccountName"))
        TraceUtils.WriteLine(String.Format("FetchTheUser: {0}", theUser.Login))
        Try
            ' Both assignments share one Try. A missing objectSid makes SIDtoString throw after
            ' PublicDelegates is already set, so the user keeps its delegates and gets no SID.
            theUser.PublicDelegates = GetProperties(entry, "publicDelegates")
            theUser.ObjectSid = SIDtoString(GetByteProperty(entry, "objectSid"))
        Catch ex As Exception
        End Try
        Try
            ' A missing date gives an empty string, and CDate throws on it. The exception is
            ' traced, and the field keeps its default.
            theUser.whenCreated = CDate(GetProperty(entry, "whenCreated"))
        Catch ex As Exception
            TraceUtils.WriteLine(ex.ToString)
        End Try
        Try
            theUser.whenChanged = CDate(GetProperty(entry, "whenChanged"))
        Catch ex As Exception
            TraceUtils.WriteLine(ex.ToString)
        End Try
        Dim m_msExchHideFromAddressLists As String
        m_msExchHideFromAddressLists = GetProperty(entry, "msExchHideFromAddressLists")
        If Not String.IsNullOrEmpty(m_msExchHideFromAddressLists) Then
            theUser.HideFromAddressLists = CBool(m_msExchHideFromAddressLists)
        Else
            theUser.HideFromAddressLists = False
        End If
        theUser.DisplayName = GetProperty(entry, "displayName")

        theUser.Mail = GetProperty(entry, "mail")
        theUser.AltRecipient = GetProperty(entry, "altRecipient")
        TraceUtils.WriteLine(String.Format("FetchTheUser altrecipient: {0}", theUser.AltRecipient))
        theUser.givenName = GetProperty(entry, "givenname")
        theUser.sn = GetProperty(entry, "sn")
        theUser.initials = GetProperty(entry, "initials")
        theUser.Description = GetProperty(entry, "description")
        theUser.PhysicalDeliveryOfficeName = GetProperty(entry, "PhysicalDeliveryOfficeName")
        theUser.TelephoneNumber = GetProperty(entry, "telephoneNumber")

        Dim memberOf As New List(Of String)
        ' memberOf is copied in full rather than through GetProperty, so every group DN is kept
        ' for the membership checks in GetAllGroupsNew.
        For Each itm In entry.Properties("memberOf")
            memberOf.Add(itm.ToString)
        Next
        theUser.MemberOf = memberOf.ToArray

        Dim myTelCol As Object
        ' WORK WITH OBJECT BECAUSE ADS_PROPERTY_xxxx.VALUE RETURNS SOMETIEMS ADSVALUE IN COM
        ' OBJECT AND CAN'T BE CONVERTED TO STRING ARRAY (DIRECTLY BY CASTING)
        myTelCol = entry.Properties("otherTelephone").Value
        If myTelCol Is Nothing Then
            theUser.otherTelephone = ""
        Else
            ' OBTAIN ADSVALUE COM OBJECT TRYING TO CHECK IF THE VALUE IS AVAILABLE
            If Not IsArray(myTelCol) Then
                theUser.otherTelephone = myTelCol.ToString
            Else
                ' READ STRING ARRAY IF BEFORE CONDITION TEST FAILED (SOMETIMES VALUE IS AVAILABLE AS STRING, NOT STRING ARRAY)
                Dim iteri As Integer
                For iteri = 0 To myTelCol.GetUpperBound(0)
                    theUser.otherTelephone += myTelCol(iteri) & " "
                Next
            End If
        End If

        theUser.MailNickName = GetProperty(entry, "mailNickname")
        theUser.wWWHomepage = GetProperty(entry, "wWWHomepage")

        Dim myURLCol As Object
        ' WORK WITH OBJECT BECAUSE ADS_PROPERTY_xxxx.VALUE RETURNS SOMETIEMS ADSVALUE IN COM
        ' OBJECT AND CAN'T BE CONVERTED TO STRING ARRAY (DIRECTLY BY CASTING)
        myURLCol = entry.Properties("url").Value
        If myURLCol Is Nothing Then
            theUser.url = ""
        Else
            ' OBTAIN ADSVALUE COM OBJECT TRYING TO CHECK IF THE VALUE IS AVAILABLE
            If Not IsArray(myURLCol) Then
                theUser.url = myURLCol.ToString
            Else
                ' READ STRING ARRAY IF BEFORE CONDITION TEST FAILED (SOMETIMES VALUE IS AVAILABLE AS STRING, NOT STRING ARRAY)
                Dim iteri As Integer
                For iteri = 0 To myURLCol.GetUpperBound(0)
                    theUser.url += myURLCol(iteri) & IIf(iteri = myURLCol.getupperbound(0), "", " ")
                Next
            End If
        End If

        theUser.streetAdress = GetProperty(entry, "streetAddress")
        theUser.postOfficeBox = GetProperty(entry, "postOfficeBox")
        theUser.l = GetProperty(entry, "l")
        theUser.st = GetProperty(entry, "st")
        theUser.postalCode = GetProperty(entry, "postalCode")
        theUser.CO = GetProperty(entry, "CO")

        theUser.UserPrincipalName = GetProperty(entry, "UserPrincipalName")
        theUser.Login = GetProperty(entry, "sAMAccountName")
        theUser.logonWorkstations = GetProperty(entry, "logonWorkstations")
        theUser.profilePath = GetProperty(entry, "profilePath")
        theUser.scriptPath = GetProperty(entry, "scriptPath")
        theUser.homeDirectory = GetProperty(entry, "homeDirectory")
        theUser.homeDrive = GetProperty(entry, "homeDrive")
        theUser.homePhone = GetProperty(entry, "homePhone")

        Dim myHomeTelCol As Object
        ' WORK WITH OBJECT BECAUSE ADS_PROPERTY_xxxx.VALUE RETURNS SOMETIEMS ADSVALUE IN COM
        ' OBJECT AND CAN'T BE CONVERTED TO STRING ARRAY (DIRECTLY BY CASTING)
        myHomeTelCol = entry.Properties("otherHomePhone").Value
        If myHomeTelCol Is Nothing Then
            theUser.otherHomePhone = ""
        Else
            ' OBTAIN ADSVALUE COM OBJECT TRYING TO CHECK IF THE VALUE IS AVAILABLE
            If Not IsArray(myHomeTelCol) Then
                theUser.otherHomePhone = myHomeTelCol.ToString
            Else
                ' READ STRING ARRAY IF BEFORE CONDITION TEST FAILED (SOMETIMES VALUE IS AVAILABLE AS STRING, NOT STRING ARRAY)
                Dim iteri As Integer
                For iteri = 0 To myHomeTelCol.GetUpperBound(0)
                    theUser.otherHomePhone += myHomeTelCol(iteri) & " "
                Next
            End If
        End If

        theUser.pager = GetProperty(entry, "pager")

        Dim mypagerTelCol As Object
        ' WORK WITH OBJECT BECAUSE ADS_PROPERTY_xxxx.VALUE RETURNS SOMETIEMS ADSVALUE IN COM
        ' OBJECT AND CAN'T BE CONVERTED TO STRING ARRAY (DIRECTLY BY CASTING)
        mypagerTelCol = entry.Properties("otherPager").Value
        If mypagerTelCol Is Nothing Then
            theUser.otherPager = ""
        Else
            ' OBTAIN ADSVALUE COM OBJECT TRYING TO CHECK IF THE VALUE IS AVAILABLE
            If Not IsArray(mypagerTelCol) Then
                theUser.otherPager = mypagerTelCol.ToString
            Else
                ' READ STRING ARRAY IF BEFORE CONDITION TEST FAILED (SOMETIMES VALUE IS AVAILABLE AS STRING, NOT STRING ARRAY)
                Dim iteri As Integer
                For iteri = 0 To mypagerTelCol.GetUpperBound(0)
                    theUser.otherPager += mypagerTelCol(iteri) & " "
                Next
            End If
        End If

        theUser.mobile = GetProperty(entry, "mobile")

        Dim mymobileTelCol As Object
        ' WORK WITH OBJECT BECAUSE ADS_PROPERTY_xxxx.VALUE RETURNS SOMETIEMS ADSVALUE IN COM
        ' OBJECT AND CAN'T BE CONVERTED TO STRING ARRAY (DIRECTLY BY CASTING)
        mymobileTelCol = entry.Properties("otherMobile").Value
        If mymobileTelCol Is Nothing Then
            theUser.otherMobile = ""
        Else
            ' OBTAIN ADSVALUE COM OBJECT TRYING TO CHECK IF THE VALUE IS AVAILABLE
            If Not IsArray(mymobileTelCol) Then
                theUser.otherMobile = mymobileTelCol.ToString
            Else
                ' READ STRING ARRAY IF BEFORE CONDITION TEST FAILED (SOMETIMES VALUE IS AVAILABLE AS STRING, NOT STRING ARRAY)
                Dim iteri As Integer
                For iteri = 0 To mymobileTelCol.GetUpperBound(0)
                    theUser.otherMobile += mymobileTelCol(iteri) & " "
                Next
            End If
        End If

        theUser.FacsimileTelephoneNumber = GetProperty(entry, "facsimileTelephoneNumber")

        Dim myfaxTelCol As Object
        ' WORK WITH OBJECT BECAUSE ADS_PROPERTY_xxxx.VALUE RETURNS SOMETIEMS ADSVALUE IN COM
        ' OBJECT AND CAN'T BE CONVERTED TO STRING ARRAY (DIRECTLY BY CASTING)
        myfaxTelCol = entry.Properties("otherFacsimileTelephoneNumber").Value
        If myfaxTelCol Is Nothing Then
            theUser.otherFacsimileTelephoneNumber = ""
        Else
            ' OBTAIN ADSVALUE COM OBJECT TRYING TO CHECK IF THE VALUE IS AVAILABLE
            If Not IsArray(myfaxTelCol) Then
                theUser.otherFacsimileTelephoneNumber = myfaxTelCol.ToString
            Else
                ' READ STRING ARRAY IF BEFORE CONDITION TEST FAILED (SOMETIMES VALUE IS AVAILABLE AS STRING, NOT STRING ARRAY)
                Dim iteri As Integer
                For iteri = 0 To myfaxTelCol.GetUpperBound(0)
                    theUser.otherFacsimileTelephoneNumber += myfaxTelCol(iteri) & " "
                Next
            End If
        End If

        theUser.ipPhone = GetProperty(entry, "ipPhone")

        Dim myipTelCol As Object
        ' WORK WITH OBJECT BECAUSE ADS_PROPERTY_xxxx.VALUE RETURNS SOMETIEMS ADSVALUE IN COM
        ' OBJECT AND CAN'T BE CONVERTED TO STRING ARRAY (DIRECTLY BY CASTING)
        myipTelCol = entry.Properties("otherIpPhone").Value
        If myipTelCol Is Nothing Then
            theUser.otherIpPhone = ""
        Else
            ' OBTAIN ADSVALUE COM OBJECT TRYING TO CHECK IF THE VALUE IS AVAILABLE
            If Not IsArray(myipTelCol) Then
                theUser.otherIpPhone = myipTelCol.ToString
            Else
                ' READ STRING ARRAY IF BEFORE CONDITION TEST FAILED (SOMETIMES VALUE IS AVAILABLE AS STRING, NOT STRING ARRAY)
                Dim iteri As Integer
                For iteri = 0 To myipTelCol.GetUpperBound(0)
                    theUser.otherIpPhone += myipTelCol(iteri) & " "
                Next
            End If
        End If

        theUser.info = GetProperty(entry, "info")
        theUser.title = GetProperty(entry, "title")
        theUser.department = GetProperty(entry, "department")
        theUser.company = GetProperty(entry, "company")
        theUser.manager = GetProperty(entry, "manager")

        theUser.cn = GetProperty(entry, "cn")
        theUser.DistinguishedName = GetProperty(entry, "distinguishedName")

        theUser.personalTitle = GetProperty(entry, "personalTitle")
        theUser.extensionName = GetProperty(entry, "extensionName")

        ' OurDisplayName is built as "sn, givenName [mail]". With sn "Sn1", givenName "Gn1" and
        ' mail "a@b" it becomes "Sn1, Gn1 [a@b]"; with only givenName it is "Gn1 [a@b]". With
        ' neither, DisplayName is used, and an empty mail still appends " []".
        If Not String.IsNullOrEmpty(theUser.sn) Then
            theUser.OurDisplayName = theUser.sn.Trim
        End If
        If Not String.IsNullOrEmpty(theUser.givenName) Then
            theUser.OurDisplayName += IIf(String.IsNullOrEmpty(theUser.sn), "", ", ") + theUser.givenName.Trim
        End If
        If String.IsNullOrEmpty(theUser.OurDisplayName) Then
            theUser.OurDisplayName = theUser.DisplayName
        End If
        theUser.OurDisplayName += " [" + theUser.Mail + "]"

        ' deliverAndRedirect text is parsed with Convert.ToBoolean, and an absent value means
        ' False.
        If GetProperty(entry, "deliverAndRedirect") <> String.Empty Then
            theUser.DeliverAndRedirect = Convert.ToBoolean(GetProperty(entry, "deliverAndRedirect"))
        Else
            theUser.DeliverAndRedirect = False
        End If
        ' xData slots 1 to 15 mirror extensionAttribute1 to extensionAttribute15; slot 0 is not
        ' written here.
        theUser.xData(1) = GetProperty(entry, "extensionAttribute1")
        theUser.xData(2) = GetProperty(entry, "extensionAttribute2")
        theUser.xData(3) = GetProperty(entry, "extensionAttribute3")
        theUser.xData(4) = GetProperty(entry, "extensionAttribute4")
        theUser.xData(5) = GetProperty(entry, "extensionAttribute5")
        theUser.xData(6) = GetProperty(entry, "extensionAttribute6")
        theUser.xData(7) = GetProperty(entry, "extensionAttribute7")
        theUser.xData(8) = GetProperty(entry, "extensionAttribute8")
        theUser.xData(9) = GetProperty(entry, "extensionAttribute9")
        theUser.xData(10) = GetProperty(entry, "extensionAttribute10")
        theUser.xData(11) = GetProperty(entry, "extensionAttribute11")
        theUser.xData(12) = GetProperty(entry, "extensionAttribute12")
        theUser.xData(13) = GetProperty(entry, "extensionAttribute13")
        theUser.xData(14) = GetProperty(entry, "extensionAttribute14")
        theUser.xData(15) = GetProperty(entry, "extensionAttribute15")
        Return theUser
    End Function

    ''' <summary>
    ''' Looks up a server object by name in the configuration container and returns one token of its
    ''' serialNumber. An empty name returns String.Empty, and no match returns Nothing.
    ''' </summary>
    Public Function GetExchangeServerVersionbyServername(ByVal Servername As String) As String
        If String.IsNullOrEmpty(Servername) Then
            TraceUtils.WriteLine("GetExchangeServerVersionbyServername - SERVERNAME is EMPTY")
            Return String.Empty
        End If
        Dim strRC As String = String.Empty

        Dim entry As DirectoryEntry
        entry = configurationADEntry

        Dim searcher As DirectorySearcher = New DirectorySearcher

        searcher.PageSize = 9000
        TraceUtils.WriteLine(String.Format("GetExchangeServerVersionbyServername - DE:", entry.Path))
        searcher.SearchRoot = entry


        ' The name is escaped before it goes into the filter: Servername "MB(1)" gives
        ' "(&(objectClass=msExchExchangeServer)(name=MB\281\29))".
        searcher.Filter = "(&(objectClass=msExchExchangeServer)(name=" + EscapeLdapFilterValue(Servername) + "))"
        searcher.SearchScope = DirectoryServices.SearchScope.Subtree
        Dim mysearchRes As SearchResultCollection = searcher.FindAll()
        TraceUtils.WriteLine(String.Format("GetExchangeServerVersionbyServername - Found {0} entries", mysearchRes.Count))
        If mysearchRes.Count > 0 Then
            Dim result As SearchResult
            For Each result In mysearchRes
                For Each x As String In result.Properties.PropertyNames
                    Try
                        ' Debug.Print is compiled only into debug builds. It lists the first value
                        ' of each returned property, and properties whose read throws are skipped.
                        Debug.Print(x + ": " + result.Properties(x)(0).ToString)
                    Catch ex As Exception
                    End Try
                Next
                ' The first serialNumber value is split on spaces, and the second piece is
                ' returned, so "A B C" gives "B". A value with no space makes aa(1) throw, and
                ' this method does not catch that.
                strRC = result.Properties("serialNumber")(0).ToString
                Dim hh As String = strRC
                Dim aa() As String = hh.Split(" ")
                strRC = aa(1)
                entry.Close()
                Return strRC
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Binds one user by DN at the chosen server with the domain-qualified account and maps it with
    ''' FetchTheUser.
    ''' </summary>
    Public Function GetUserByDistinguishedName(ByVal distinguishedName As String) As User

        ' The marker "-GravisZeichen-" in the incoming DN is replaced by an apostrophe before
        ' binding.
        distinguishedName = distinguishedName.Replace("-GravisZeichen-", "'")
        Dim userEntry As DirectoryEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + distinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
        ' RefreshCache forces the bind, so a DN that does not exist or refused credentials throw
        ' to the caller here.
        userEntry.RefreshCache()

        Return FetchTheUser(userEntry)
    End Function

    Public Function GetUserByCompleteDistinguishedName(ByVal distinguishedName As String) As User
        Dim userEntry As DirectoryEntry = New DirectoryEntry(distinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
        userEntry.RefreshCache()
        Return FetchTheUser(userEntry)
    End Function

    ''' <summary>
    ''' Returns the DN of the forwarding target named by ForwardsAMAccountName. If ForwardDGN is
    ''' set, the AppAllUsers cache is checked first; otherwise, or on a miss, the directory is
    ''' searched. If nothing is found, ForwardDGN itself is returned.
    ''' </summary>
    Public Function GetForwardUserBysAMAccountName(ByVal user As DB.UserPropertiesInfo) As String
        Dim theADUser As User
        Dim ADUserDN As String
        Dim dgn As String = user.ForwardDGN

        'Try new way
        If Not String.IsNullOrEmpty(user.ForwardDGN) Then
            TraceUtils.WriteLine(String.Format("GetForwardUserBysAMAccountName - DGN: {0} ", user.ForwardDGN))
            Try
                ' The cache test compares the lowercased ForwardsAMAccountName with Login exactly
                ' as stored. On a hit, the cached DN is returned without any directory search.
                For i As Integer = 0 To AppAllUsers.Count - 1
                    If user.ForwardsAMAccountName.ToLower = AppAllUsers.Item(i).Login Then
                        ADUserDN = AppAllUsers.Item(i).DistinguishedName
                        Return ADUserDN
                    End If
                Next
            Catch ex As Exception
                TraceUtils.WriteLine(String.Format("GetForwardUserBysAMAccountName - ex1: {0} ", ex.ToString))
            End Try
        End If
        ' The directory-search fallback. When it finds nobody, reading DistinguishedName on
        ' Nothing throws; the catch traces that and returns ForwardDGN instead, which may be
        ' empty.
        theADUser = GetUserBysAMAccountName(user.ForwardsAMAccountName)
        Try
            ADUserDN = theADUser.DistinguishedName
        Catch ex As Exception
            TraceUtils.WriteLine(String.Format("ERROR - GetForwardUserBysAMAccountName CAN NOT GET USER - ex: {0} ", ex.ToString))
            ADUserDN = dgn

        End Try

        Return ADUserDN
    End Function

    ''' <summary>
    ''' Finds one user by sAMAccountName and maps it with FetchTheUser. Nothing means no match.
    ''' </summary>
    Public Function GetUserBysAMAccountName(ByVal sAMAccountName As String) As User
        ' A value containing "@" is treated as a mail address and passed to GetUserByMail.
        If sAMAccountName.IndexOf("@") > -1 Then
            Return GetUserByMail(sAMAccountName)
        End If
        Dim entry As DirectoryEntry
        ' A UseOtherLdap value starting with "cn=" is ignored here, and the shared root is
        ' searched instead. Any other non-empty value becomes the search base.
        If String.IsNullOrEmpty(UseOtherLdap) Or UseOtherLdap.ToLower.StartsWith("cn=") Then
            entry = GetDirectoryObject()
        Else
            entry = New DirectoryEntry("LDAP://" + UseOtherLdap)
            TraceUtils.WriteLine("GetUserBysAMAccountName - LDAP Param: {0}", UseOtherLdap)
        End If
        Dim searcher As DirectorySearcher = New DirectorySearcher
        searcher.PageSize = 9000
        searcher.SearchRoot = entry
        searcher.Filter = "(samAccountName=" & EscapeLdapFilterValue(sAMAccountName) & ")"
        searcher.SearchScope = DirectoryServices.SearchScope.Subtree
        Dim mysearchRes As SearchResultCollection = searcher.FindAll()
        TraceUtils.WriteLine(String.Format("GetUserBysAMAccountName - Found {0} entries", mysearchRes.Count))
        If mysearchRes.Count > 0 Then
            Dim result As SearchResult
            ' Only the first result is mapped and returned, so duplicate account names in other
            ' subtrees are never seen.
            For Each result In mysearchRes
                TraceUtils.WriteLine("GetUserBysAMAccountName - 1")
                Dim usr As DirectoryEntry = result.GetDirectoryEntry
                TraceUtils.WriteLine("GetUserBysAMAccountName - 2")
                Dim theuser As User = FetchTheUser(usr)
                TraceUtils.WriteLine("GetUserBysAMAccountName - 3")
                entry.Close()
                Try
                    TraceUtils.WriteLine("GetUserBysAMAccountName - 4 " + theuser.Login)
                Catch ex As Exception
                    TraceUtils.WriteLine("EX GetUserBysAMAccountName - 4")
                End Try
                Return theuser
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds one user whose mail equals the given address exactly, using the same base selection as
    ''' GetUserBysAMAccountName, and returns the first hit or Nothing.
    ''' </summary>
    Public Function GetUserByMail(ByVal Mailadress As String) As User
        Dim entry As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Or UseOtherLdap.ToLower.StartsWith("cn=") Then
            entry = GetDirectoryObject()
        Else
            entry = New DirectoryEntry("LDAP://" + UseOtherLdap)
            TraceUtils.WriteLine("GetUserBysAMAccountName - LDAP Param: {0}", UseOtherLdap)
        End If
        Dim searcher As DirectorySearcher = New DirectorySearcher
        searcher.PageSize = 9000
        searcher.SearchRoot = entry
        searcher.Filter = "(mail=" & EscapeLdapFilterValue(Mailadress) & ")"
        searcher.SearchScope = DirectoryServices.SearchScope.Subtree
        Dim mysearchRes As SearchResultCollection = searcher.FindAll()
        TraceUtils.WriteLine(String.Format("GetUserBysAMAccountName - Found {0} entries", mysearchRes.Count))
        If mysearchRes.Count > 0 Then
            Dim result As SearchResult
            For Each result In mysearchRes
                TraceUtils.WriteLine("GetUserBysAMAccountName - 1")
                Dim usr As DirectoryEntry = result.GetDirectoryEntry
                TraceUtils.WriteLine("GetUserBysAMAccountName - 2")
                Dim theuser As User = FetchTheUser(usr)
                TraceUtils.WriteLine("GetUserBysAMAccountName - 3")
                entry.Close()
                Try
                    TraceUtils.WriteLine("GetUserBysAMAccountName - 4 " + theuser.Login)
                Catch ex As Exception
                    TraceUtils.WriteLine("EX GetUserBysAMAccountName - 4")
                End Try
                Return theuser
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the last element of the user's msExchHomeServerName, or Nothing when no account
    ''' matches. The search base is the root, or UseOtherLdap when that is set.
    ''' </summary>
    Public Function GetUserHomeMDBBysAMAccountName(ByVal sAMAccountName As String) As String
        Dim entry As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            entry = GetDirectoryObject()
        Else
            entry = New DirectoryEntry("LDAP://" + UseOtherLdap)
            TraceUtils.WriteLine("GetUserHomeMDBBysAMAccountName - LDAP Param: {0}", UseOtherLdap)
        End If

        Dim searcher As DirectorySearcher = New DirectorySearcher
        searcher.PageSize = 9000
        searcher.SearchRoot = entry

        searcher.Filter = "(samAccountName=" & EscapeLdapFilterValue(sAMAccountName) & ")"
        searcher.SearchScope = DirectoryServices.SearchScope.Subtree
        Dim mysearchRes As SearchResultCollection = searcher.FindAll()
        TraceUtils.WriteLine(String.Format("GetUserHomeMDBBysAMAccountName - Found {0} entries", mysearchRes.Count))
        If mysearchRes.Count > 0 Then
            Dim result As SearchResult
            For Each result In mysearchRes
                Dim usr As DirectoryEntry = result.GetDirectoryEntry
                Dim UsersHomeMDB As String = GetProperty(usr, "msExchHomeServerName")
                TraceUtils.WriteLine(String.Format("UsersHomeMDB complete {0} ", UsersHomeMDB))
                Try
                    ' The value is split on "/", its last piece is kept, and the lowercase "cn="
                    ' is removed: ".../cn=Servers/cn=MB01" gives "MB01". The removal is
                    ' case-sensitive, so "CN=MB01" stays as it is. A missing attribute yields an
                    ' empty string.
                    Dim a() As String = Split(UsersHomeMDB, "/")
                    UsersHomeMDB = a(a.GetUpperBound(0)).ToString
                    UsersHomeMDB = UsersHomeMDB.Replace("cn=", "")
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR: " + sAMAccountName + " UsersHomeMDB not found")
                End Try
                entry.Close()
                Return UsersHomeMDB
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Does the same as GetUserHomeMDBBysAMAccountName, but always searches under the shared root
    ''' and ignores UseOtherLdap.
    ''' </summary>
    Public Function GetUserHomeMDBBysAMAccountNameInRoot(ByVal sAMAccountName As String) As String
        Dim entry As DirectoryEntry = GetDirectoryObject()
        Dim searcher As DirectorySearcher = New DirectorySearcher
        searcher.PageSize = 9000
        searcher.SearchRoot = entry

        searcher.Filter = "(samAccountName=" & EscapeLdapFilterValue(sAMAccountName) & ")"
        searcher.SearchScope = DirectoryServices.SearchScope.Subtree
        Dim mysearchRes As SearchResultCollection = searcher.FindAll()
        TraceUtils.WriteLine(String.Format("GetUserHomeMDBBysAMAccountName - Found {0} entries", mysearchRes.Count))
        If mysearchRes.Count > 0 Then
            Dim result As SearchResult
            For Each result In mysearchRes
                Dim usr As DirectoryEntry = result.GetDirectoryEntry
                Dim UsersHomeMDB As String = GetProperty(usr, "msExchHomeServerName")
                TraceUtils.WriteLine(String.Format("UsersHomeMDB complete {0} ", UsersHomeMDB))
                Try
                    Dim a() As String = Split(UsersHomeMDB, "/")
                    UsersHomeMDB = a(a.GetUpperBound(0)).ToString
                    UsersHomeMDB = UsersHomeMDB.Replace("cn=", "")
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR: " + sAMAccountName + " UsersHomeMDB not found")
                End Try
                entry.Close()
                Return UsersHomeMDB
            Next
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the direct members of a group that are person users with a homemdb value, after the
    ''' shared exclusion test. Users found in _allUsers are reused rather than read again.
    ''' </summary>
    Public Function GetUserListOfGroup(ByVal group As Group, ByVal _allUsers As SortedList(Of String, User)) As List(Of User)
        Dim theUsers As New List(Of User)

        Debug.WriteLine(String.Format("GetUserListOfGroup - Searching mail-enabled users for group {0}", group.Name))
        Dim entry As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            entry = GetDirectoryObject()
        Else
            entry = New DirectoryEntry("LDAP://" + UseOtherLdap)
            TraceUtils.WriteLine("GetUserListOfGroup - LDAP Param: {0}", UseOtherLdap)
        End If

        Dim searcher As DirectorySearcher = New DirectorySearcher
        searcher.PageSize = 9000
        searcher.SearchRoot = entry
        Dim homeMDBQuery As String
        homeMDBQuery = "(|"
        For Each MDB As String In If(_homeMDB, New StringCollection())
            homeMDBQuery = homeMDBQuery + "(homeMDB=" + MDB + ")"
        Next
        homeMDBQuery += ")"

        homeMDBQuery = "(homemdb=*)"
        ' The group DN is escaped before it is placed in the filter. "CN=Sales
        ' (EU),OU=G,DC=demo,DC=com" gives "(memberOf=CN=Sales \28EU\29,OU=G,DC=demo,DC=com)"
        ' inside the And clause. memberOf equality matches direct membership only.
        searcher.Filter = "(&(objectClass=user)(objectCategory=person)(memberOf=" + EscapeLdapFilterValue(group.DistinguishedName) + ")" + homeMDBQuery + ")"
        TraceUtils.WriteLine("GetUserListOfGroup - Search filter: {0}", searcher.Filter)

        searcher.SearchScope = DirectoryServices.SearchScope.Subtree
        Dim results As SearchResultCollection = searcher.FindAll()
        TraceUtils.WriteLine(String.Format("Found {0} entries", results.Count))

        For Each result As SearchResult In results
            Dim usr As DirectoryEntry = result.GetDirectoryEntry
            Dim theSamaccounts As User = FetchSamAccountname(usr)
            Dim theuser As User = Nothing
            ' A user already in _allUsers under its sAMAccountName is taken from there, which
            ' saves the full attribute read; otherwise FetchTheUser loads it.
            If Not _allUsers Is Nothing Then
                If _allUsers.ContainsKey(theSamaccounts.Login) Then
                    theuser = _allUsers.Item(theSamaccounts.Login)
                Else
                    theuser = FetchTheUser(usr)
                End If
            Else
                theuser = FetchTheUser(usr)
            End If
            Dim m_check As Boolean = True
            If theuser.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
            If theuser.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) = True Then m_check = False
            If theuser.Mail.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
            If theuser.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) = True Then m_check = False
            If theuser.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) = True Then m_check = False
            If theuser.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) = True Then m_check = False
            If String.Compare(theuser.xData(cSettings.xtensionAttribut), "-", True) = 0 Then m_check = False
            If String.Compare(theuser.xData(cSettings.xtensionAttribut), "+", True) = 0 Then m_check = True
            If m_check = True Then theUsers.Add(theuser)
        Next
        Return theUsers
    End Function

    ''' <summary>
    ''' Rewrites forwarding on one user, bound by DN at the chosen server with the domain-qualified
    ''' account. RefreshCache loads the current values so that Contains below sees what is stored.
    ''' </summary>
    Public Sub SetForwardingAddressForUser(ByVal user As User, ByVal forwardUser As String, Optional ByVal deliverAndRedirect As Boolean = False)
        Dim userEntry As DirectoryEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + user.DistinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
        userEntry.RefreshCache()

        ' Existing values are cleared first, so the new forward replaces the old one instead of
        ' joining it.
        If userEntry.Properties.Contains("altRecipient") Then
            userEntry.Properties("altRecipient").Value = Nothing
        End If
        If userEntry.Properties.Contains("deliverAndRedirect") Then
            userEntry.Properties("deliverAndRedirect").Value = Nothing
        End If

        ' Only a non-empty forwardUser is written. An empty string, or Nothing, which VB compares
        ' as equal to "", just removes forwarding. deliverAndRedirect becomes "TRUE" only when
        ' requested and otherwise stays cleared. All changes go out in one commit.
        If String.Empty <> forwardUser Then
            userEntry.Properties("altRecipient").Add(forwardUser)
            If deliverAndRedirect = True Then
                userEntry.Properties("deliverAndRedirect").Add("TRUE")
            End If
        End If

        userEntry.CommitChanges()
        userEntry.Close()
    End Sub
    ''' <summary>
    ''' Clears altRecipient and deliverAndRedirect where present and commits them as one change.
    ''' </summary>
    Public Sub ResetForwardingAddressForUser(ByVal user As User)
        Dim userEntry As DirectoryEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + user.DistinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
        userEntry.RefreshCache()

        If userEntry.Properties.Contains("altRecipient") Then
            userEntry.Properties("altRecipient").Value = Nothing
        End If
        If userEntry.Properties.Contains("deliverAndRedirect") Then
            userEntry.Properties("deliverAndRedirect").Value = Nothing
        End If

        userEntry.CommitChanges()
        userEntry.Close()
    End Sub

    ''' <summary>
    ''' Returns the first group whose cn equals the escaped groupName. It returns Nothing, with a
    ''' trace, when none matches, and also when FetchGroup fails on the match.
    ''' </summary>
    Public Function GetGroupByName(ByVal groupName As String) As Group
        Dim entry As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            entry = GetDirectoryObject()
        Else
            entry = New DirectoryEntry("LDAP://" + UseOtherLdap)
            TraceUtils.WriteLine("GetGroupByName - LDAP Param: {0}", UseOtherLdap)
        End If

        Dim searcher As DirectorySearcher = New DirectorySearcher
        searcher.PageSize = 9000
        searcher.SearchRoot = entry
        TraceUtils.WriteLine("MB - GetGroupByName:" & groupName)
        searcher.Filter = "(&(objectClass=group)(cn=" & EscapeLdapFilterValue(groupName) & "))"
        searcher.SearchScope = DirectoryServices.SearchScope.Subtree
        Dim result As SearchResult = searcher.FindOne()

        If Not (result Is Nothing) Then
            Return FetchGroup(result.GetDirectoryEntry)
        Else
            TraceUtils.WriteLine("ERROR GetGroupByName RETURN Nothing:" & groupName)
            Dim ret As Group = Nothing
            Return ret
        End If
    End Function

    ''' <summary>
    ''' Collects the user accounts for the all-users list, with the shared exclusion test and a
    ''' case-sensitive DisplayName check. A failure on one result skips that user; a failure
    ''' elsewhere returns what was collected so far.
    ''' </summary>
    Public Function GetAllExchangeServerUsers() As List(Of User)
        Dim allExchangeServerUsers As New List(Of User)
        Try
            Debug.WriteLine(String.Format("GetAllExchangeServerUsers - Searching mail-enabled users for Exchange Server {0}", _exchangeServer))
            Dim entry As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                entry = GetDirectoryObject()
            Else
                entry = New DirectoryEntry("LDAP://" + UseOtherLdap)
                TraceUtils.WriteLine("GetAllExchangeServerUsers - Searching mail-enabled users LDAP Param: {0}", UseOtherLdap)
            End If

            Dim searcher As DirectorySearcher = New DirectorySearcher
            searcher.PageSize = 9000
            searcher.SearchRoot = entry

            If Not String.IsNullOrEmpty(MyDefinedGroups) Then
                Dim ar() As String = MyDefinedGroups.Split(";")
                Dim i As Integer = 0
                ' Name and filter pairs: the search takes the users of any pair's filter.
                searcher.Filter = "(|"
                ' The loop takes every second element starting at index 1.
                ' "A;(memberOf=X);B;(department=Y)" gives "(|(memberOf=X)(department=Y))". With
                ' "A;(f1);B", the upper bound is 2, so only (f1) is used. The filter parts are
                ' inserted without escaping.
                For i = 0 To ar.GetUpperBound(0) - 1 Step 2
                    searcher.Filter &= ar(i + 1)
                Next
                searcher.Filter &= ")"
            Else
                Dim DepartmentQuery As String = String.Empty
                Dim homeMDBQuery As String = String.Empty
                homeMDBQuery = "(|"
                For Each MDB As String In If(Me._homeMDB, New StringCollection())
                    homeMDBQuery += "(homeMDB=" + MDB + ")"
                Next
                homeMDBQuery += ")"
                homeMDBQuery = "(homemdb=*)"

                searcher.Filter = "(&(objectClass=user)(objectCategory=person)" + DepartmentQuery + homeMDBQuery + ")"
            End If
            TraceUtils.WriteLine("GetAllExchangeServerUsers - Search filter: {0}", searcher.Filter)


            searcher.SearchScope = DirectoryServices.SearchScope.Subtree
            Dim results As SearchResultCollection = searcher.FindAll()
            TraceUtils.WriteLine(String.Format("GetAllExchangeServerUsers - Found {0} entries", results.Count))
            If results.Count > 0 Then
                Dim ik As Integer = 0
                For Each result As SearchResult In results
                    ' ik starts at 0, so DoEvents runs on the 1st result and then on the 21st,
                    ' 41st and so on, keeping the UI responsive during long scans.
                    If ik <= 0 Then
                        Windows.Forms.Application.DoEvents()
                        ik = 20
                    End If
                    ik -= 1

                    Try
                        Dim usr As DirectoryEntry = result.GetDirectoryEntry

                        Dim theuser As User = FetchTheUser(usr)
                        Dim m_check As Boolean = True
                        ' This DisplayName check is case-sensitive, unlike the lowercased UPN and
                        ' mail checks below it.
                        If theuser.DisplayName.StartsWith("SystemMailbox") = True Then m_check = False
                        If theuser.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
                        If theuser.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) = True Then m_check = False
                        If theuser.Mail.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
                        If theuser.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) = True Then m_check = False
                        If theuser.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) = True Then m_check = False
                        If theuser.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) = True Then m_check = False
                        If String.Compare(theuser.xData(cSettings.xtensionAttribut), "-", True) = 0 Then m_check = False
                        If String.Compare(theuser.xData(cSettings.xtensionAttribut), "+", True) = 0 Then m_check = True
                        If m_check = True Then allExchangeServerUsers.Add(theuser)


                    Catch ex As Exception

                        TraceUtils.WriteLine("ERROR LINE GetAllExchangeServerUsers: " + ex.ToString)
                    End Try
                Next
            End If
            entry.Close()
            TraceUtils.WriteLine("")
        Catch ex As Exception
            TraceUtils.WriteLine("ERROR: " + ex.ToString)
        End Try

        Return allExchangeServerUsers
    End Function

    ''' <summary>
    ''' Returns an ArrayList of Groups whose first element is always the localized all-users group
    ''' filled by GetAllExchangeServerUsers. Each group found in the directory follows with the
    ''' members it shares with that list. Matching runs over every group, every user and every
    ''' memberOf entry, so the cost grows with their product.
    ''' </summary>
    Public Function GetAllGroupsNew() As ArrayList
        Dim allGroupListGroups As New List(Of Group)

        Dim allUsersGroup As New Group(ReturnLanguageString("xallUsersGroup"))
        allGroupListGroups.Add(allUsersGroup)
        allUsersGroup.Users.AddRange(GetAllExchangeServerUsers)

        Dim entry As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            entry = GetDirectoryObject()
        Else
            entry = New DirectoryEntry("LDAP://" + UseOtherLdap)
            TraceUtils.WriteLine("GetAllGroupsNew - LDAP Param: {0}", UseOtherLdap)
        End If

        Dim searcher As DirectorySearcher = New DirectorySearcher
        searcher.PageSize = 9000
        searcher.SearchRoot = entry
        searcher.Filter = "(objectClass=group)"
        searcher.SearchScope = DirectoryServices.SearchScope.Subtree

        Dim results As SearchResultCollection = searcher.FindAll()

        If results.Count > 0 Then
            Dim result As SearchResult
            For Each result In results
                Dim grp As DirectoryEntry = result.GetDirectoryEntry
                Dim theGroup As Group = FetchGroup(grp)
                ' analyze users
                For Each usr As User In allUsersGroup.Users
                    ' compare users's memberof to actual group

                    For Each s As String In usr.MemberOf
                        ' Case-insensitive DN equality against the user's memberOf list. A hidden
                        ' group takes no members unless its xDataX is "+", and Exit For stops
                        ' after the first match for this user.
                        If String.Compare(theGroup.DistinguishedName, s, True) = 0 Then
                            Dim m_check As Boolean = True
                            If theGroup.HideFromAddressLists Then m_check = False
                            If theGroup.xDataX = "+" Then m_check = True
                            If m_check Then theGroup.Users.Add(usr)
                            Exit For
                        End If
                    Next
                Next
                ' A group is listed only when it received at least one member and its xDataX is
                ' not "-". Nested membership is not followed.
                If theGroup.Users.Count > 0 Then
                    If Not theGroup.xDataX = "-" Then
                        allGroupListGroups.Add(theGroup)
                    End If
                End If
            Next
        End If
        entry.Close()
        Return New ArrayList(allGroupListGroups)
    End Function

    ''' <summary>
    ''' Returns the full LDAP paths of all organizational units under the root or UseOtherLdap, not
    ''' bare DNs.
    ''' </summary>
    Public Function GetAllOUs() As ArrayList
        Dim list As New List(Of String)
        Dim entry As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            entry = GetDirectoryObject()
        Else
            entry = New DirectoryEntry("LDAP://" + UseOtherLdap)
            TraceUtils.WriteLine("GetAllGroupsNew - LDAP Param: {0}", UseOtherLdap)
        End If

        Dim searcher As DirectorySearcher = New DirectorySearcher
        searcher.PageSize = 9000
        searcher.SearchRoot = entry
        searcher.Filter = "(objectClass=organizationalUnit)"
        searcher.SearchScope = DirectoryServices.SearchScope.Subtree

        Dim results As SearchResultCollection = searcher.FindAll()

        If results.Count > 0 Then

            For Each result As SearchResult In results
                Dim grp As DirectoryEntry = result.GetDirectoryEntry
                list.Add(grp.Path)
                grp.Close()
            Next
        End If
        entry.Close()
        Return New ArrayList(list)
    End Function

    ''' <summary>
    ''' Returns person users with a homeMDB value, sorted by sn where the server allows, after the
    ''' shared exclusion test. Errors are traced, and the users collected so far are returned.
    ''' </summary>
    Public Function GetAllUsers() As List(Of User)
        Dim allexchangeServerUsers As New List(Of User)
        Try

            Dim entry As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                entry = GetDirectoryObject()
            Else
                entry = New DirectoryEntry("LDAP://" + UseOtherLdap)
                TraceUtils.WriteLine("GetAllUsers - LDAP Param: {0}", UseOtherLdap)
            End If

            Dim searcher As DirectorySearcher = New DirectorySearcher
            searcher.PageSize = 9000
            searcher.SearchRoot = entry

            Try
                searcher.Sort.PropertyName = "sn"
                searcher.Sort.Direction = SortDirection.Ascending
            Catch ex As NotImplementedException
            End Try
            'export users with homeMDB
            searcher.Filter = "(&(objectClass=user)(objectCategory=person)(homeMDB=*))"

            searcher.SearchScope = DirectoryServices.SearchScope.Subtree
            Dim mysearchRes As SearchResultCollection = searcher.FindAll()
            TraceUtils.WriteLine(String.Format("GetAllUsers - Found {0} entries", mysearchRes.Count))
            If mysearchRes.Count > 0 Then
                Dim result As SearchResult
                For Each result In mysearchRes
                    Dim theUser As User = FetchTheUser(result.GetDirectoryEntry)
                    Dim i As Integer = 3
                    Do While i > 0
                        i -= 1
                        If theUser.Mail.IndexOf("@") > -1 Then Exit Do
                    Loop
                    Dim m_check As Boolean = True
                    If theUser.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
                    If theUser.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) = True Then m_check = False
                    If theUser.Mail.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
                    If theUser.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) = True Then m_check = False
                    If theUser.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) = True Then m_check = False
                    If theUser.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) = True Then m_check = False
                    If String.Compare(theUser.xData(cSettings.xtensionAttribut), "-", True) = 0 Then m_check = False
                    If String.Compare(theUser.xData(cSettings.xtensionAttribut), "+", True) = 0 Then m_check = True
                    ' This mail test comes after the "+" override, so "+" cannot keep a user that
                    ' has no mail.
                    If String.IsNullOrEmpty(theUser.Mail) Then m_check = False

                    If m_check = True Then allexchangeServerUsers.Add(theUser)
                Next
            End If
            entry.Close()
            Return allexchangeServerUsers
        Catch ex As Exception
            TraceUtils.WriteLine("ERROR GetAllUsers: " + ex.ToString)
            Return allexchangeServerUsers
        End Try

    End Function
    ''' <summary>
    ''' Returns the lowercased first component of each DN in the user's MemberOf. It returns an
    ''' empty list when the account is not found, because FindOne then yields Nothing and the
    ''' exception is swallowed.
    ''' </summary>
    Public Function GetUserMemberOf(ByVal searchUserName As String) As List(Of String)
        Dim hResult As New List(Of String)
        Dim dsQuery As DirectorySearcher = Nothing
        Try

            Dim entry As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                entry = GetDirectoryObject()
            Else
                entry = New DirectoryEntry("LDAP://" + UseOtherLdap)
                TraceUtils.WriteLine("GetAllUsers_And_Groups - LDAP Param: {0}", UseOtherLdap)
            End If
            dsQuery = New DirectorySearcher
            dsQuery.PageSize = 9000
            dsQuery.SearchRoot = entry
            dsQuery.Filter = "(&(objectClass=User)(sAMAccountName=" & EscapeLdapFilterValue(searchUserName) & "))"
            dsQuery.PropertiesToLoad.Add("MemberOf")
            Dim resultsQuery As SearchResult = dsQuery.FindOne()
            For i As Integer = 0 To resultsQuery.Properties("MemberOf").Count - 1
                Dim strEachGroup As String = resultsQuery.Properties("MemberOf")(i).ToString
                strEachGroup = strEachGroup.ToLower()
                ' The first three characters are dropped and the text is cut at the first comma:
                ' "CN=Sales,OU=G,DC=demo,DC=com" gives "sales". A name containing an escaped comma
                ' is cut there as well.
                hResult.Add(strEachGroup.Substring(3, strEachGroup.IndexOf(",") - 3))
            Next
        Catch ex As Exception
        Finally
            If dsQuery IsNot Nothing Then dsQuery.Dispose()
        End Try
        Return hResult
    End Function

    ''' <summary>
    ''' Returns the names of all groups without their "CN=" prefix. On error, the message is shown
    ''' in a dialog and the names gathered so far are returned.
    ''' </summary>
    Public Function GetAllGroupsAsList() As List(Of String)
        Dim groupList As New List(Of String)
        Dim dsQuery As DirectorySearcher = Nothing

        Try
            Dim entry As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                entry = GetDirectoryObject()
            Else
                entry = New DirectoryEntry("LDAP://" + UseOtherLdap)
                TraceUtils.WriteLine("GetAllGroups - LDAP Param: {0}", UseOtherLdap)
            End If
            dsQuery = New DirectorySearcher
            dsQuery.PageSize = 9000
            dsQuery.SearchRoot = entry
            dsQuery.Filter = "(&(objectClass=Group))"
            dsQuery.SearchScope = DirectoryServices.SearchScope.Subtree
            dsQuery.PropertiesToLoad.Add("Name")
            Dim resultsGroups As SearchResultCollection = dsQuery.FindAll()
            Dim dirGroup As DirectoryEntry
            For Each Result As SearchResult In resultsGroups
                dirGroup = Result.GetDirectoryEntry()
                ' dirGroup.Name is the relative name, for example "CN=Sales", and Substring(3)
                ' removes the first three characters to give "Sales".
                Dim groupName = dirGroup.Name.ToString()
                groupList.Add(groupName.Substring(3))
            Next
        Catch ex As Exception
            TraceUtils.WriteLine("MBox GetAllGroupsAsList")
            Windows.Forms.MessageBox.Show(ex.ToString)
        Finally
            If dsQuery IsNot Nothing Then dsQuery.Dispose()
        End Try
        Return groupList
    End Function

    ''' <summary>
    ''' Finds any object whose cn equals strGroup, not only groups. Returns the sAMAccountName of
    ''' each member that has one; members without it, such as contacts, are skipped. Each member is
    ''' bound at the controller chosen in Init with the process's own credentials.
    ''' </summary>
    Public Function GetGroupMembers(ByVal strGroup As String) As List(Of String)
        Dim results As New List(Of String)
        Dim dsLDAP As DirectoryEntry
        Try
            Dim entry As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                entry = GetDirectoryObject()
            Else
                entry = New DirectoryEntry("LDAP://" + UseOtherLdap)
                TraceUtils.WriteLine("GetGroupMembers - LDAP Param: {0}", UseOtherLdap)
            End If
            ' The group name is escaped before it enters the filter, so "R(D)" searches
            ' "(CN=R\28D\29)".
            Dim deSearch As New DirectorySearcher(entry, "(CN=" & EscapeLdapFilterValue(strGroup) & ")")
            deSearch.PageSize = 9000
            Dim srcResults As SearchResultCollection = deSearch.FindAll()

            Dim deGroup As SearchResult
            For Each deGroup In srcResults
                Dim rpcGroupProps As ResultPropertyCollection = deGroup.Properties
                Dim member As String
                ' member lists direct members only. Each member DN is bound separately to read its
                ' sAMAccountName, so a group of n members costs n binds.
                For Each member In rpcGroupProps("member")
                    dsLDAP = New DirectoryEntry("LDAP://" & If(String.IsNullOrEmpty(_adController), "", _adController & "/") & member)
                    Dim pcolUserProperties As PropertyCollection = dsLDAP.Properties
                    Dim valUserName As Object = pcolUserProperties("sAMAccountName").Value
                    If Not (Nothing Is valUserName) Then
                        results.Add(valUserName.ToString())
                    End If
                Next member
            Next deGroup
        Catch ex As Exception
            Trace.Write(ex.Message)
        End Try
        Return results
    End Function

    ''' <summary>
    ''' Returns user accounts and mail-enabled groups in one list, with groups mapped to User by
    ''' FetchGroupAsUser. Users get the shared exclusion test and the DisplayName check. Groups are
    ''' also dropped when hidden or without mail, unless their extension slot holds "+".
    ''' </summary>
    Public Function GetAllUsers_And_Groups() As List(Of User)
        Dim allexchangeServerUsers As New List(Of User)
        Try
            Dim entry As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                entry = GetDirectoryObject()
            Else
                entry = New DirectoryEntry("LDAP://" + UseOtherLdap)
                TraceUtils.WriteLine("GetAllUsers_And_Groups - LDAP Param: {0}", UseOtherLdap)
            End If
            Dim searcher As DirectorySearcher = New DirectorySearcher
            searcher.PageSize = 9000
            searcher.SearchRoot = entry

            Try
                searcher.Sort.PropertyName = "sn"
                searcher.Sort.Direction = SortDirection.Ascending
            Catch ex As NotImplementedException
            End Try
            'export users with homeMDB
            searcher.Filter = "(&(objectClass=user)(objectCategory=person)(homeMDB=*))"

            searcher.SearchScope = DirectoryServices.SearchScope.Subtree
            Dim mysearchRes As SearchResultCollection = searcher.FindAll()
            TraceUtils.WriteLine(String.Format("GetAllUsers_And_Groups - Found {0} entries", mysearchRes.Count))
            If mysearchRes.Count > 0 Then
                Dim result As SearchResult
                For Each result In mysearchRes
                    Dim theUser As User = FetchTheUser(result.GetDirectoryEntry)

                    Dim m_check As Boolean = True
                    If theUser.DisplayName.StartsWith("SystemMailbox") = True Then m_check = False
                    If theUser.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
                    If theUser.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) = True Then m_check = False
                    If theUser.Mail.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
                    If theUser.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) = True Then m_check = False
                    If theUser.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) = True Then m_check = False
                    If theUser.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) = True Then m_check = False
                    If String.Compare(theUser.xData(cSettings.xtensionAttribut), "-", True) = 0 Then m_check = False
                    If String.Compare(theUser.xData(cSettings.xtensionAttribut), "+", True) = 0 Then m_check = True
                    If m_check Then allexchangeServerUsers.Add(theUser)
                Next
            End If
            entry.Close()
            searcher.SearchRoot = entry
            searcher.Filter = "(objectClass=group)"
            searcher.SearchScope = DirectoryServices.SearchScope.Subtree

            mysearchRes = searcher.FindAll()

            If mysearchRes.Count > 0 Then
                For Each result As SearchResult In mysearchRes

                    Dim grp As DirectoryEntry = result.GetDirectoryEntry
                    Dim GroupasGroup As Group = FetchGroup(grp)
                    ' Each group entry is mapped twice, as a Group and as a User; only the User
                    ' form is checked and added to the list.
                    Dim GroupasUser As User = FetchGroupAsUser(result.GetDirectoryEntry)
                    Dim m_check As Boolean = True

                    Try
                        If GroupasUser.HideFromAddressLists Then m_check = False
                        If GroupasUser.Mail = String.Empty Then m_check = False

                        If GroupasUser.DisplayName.StartsWith("SystemMailbox") = True Then m_check = False
                        If GroupasUser.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
                        If GroupasUser.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) = True Then m_check = False
                        If GroupasUser.Mail.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
                        If GroupasUser.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) = True Then m_check = False
                        If GroupasUser.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) = True Then m_check = False
                        If GroupasUser.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) = True Then m_check = False

                        If String.Compare(GroupasUser.xData(cSettings.xtensionAttribut), "-", True) = 0 Then m_check = False
                        If String.Compare(GroupasUser.xData(cSettings.xtensionAttribut), "+", True) = 0 Then m_check = True
                    Catch ex As Exception
                    End Try
                    If m_check Then allexchangeServerUsers.Add(GroupasUser)
                Next
            End If
            entry.Close()
            Return allexchangeServerUsers
        Catch ex As Exception
            TraceUtils.WriteLine("ERROR GetAllUsers_And_Groups: " + ex.ToString)
            Return allexchangeServerUsers
        End Try

    End Function

    ''' <summary>
    ''' Returns address-list style entries under myGAL, or under the root when myGAL is empty:
    ''' mail-nicknamed users, contacts, groups and other listed object categories, followed by
    ''' groups read in a second pass. Users are checked against the hidden flag read again by DN.
    ''' </summary>
    Public Function GetAllUsers_And_Groups_From_GlobalAdressList(ByVal myGAL As String) As ArrayList
        Dim allGroupListGroups As New ArrayList
        Dim entry As DirectoryEntry
        If String.IsNullOrEmpty(myGAL) Then
            entry = GetDirectoryObject()
        Else
            entry = New DirectoryEntry("LDAP://" + myGAL)
            TraceUtils.WriteLine("GetAllUsers_And_Groups_From_GlobalAdressList - LDAP Param: {0}", myGAL)
        End If

        Dim searcher As DirectorySearcher = New DirectorySearcher
        searcher.PageSize = 9000
        searcher.SearchRoot = entry
        Try
            searcher.Sort.PropertyName = "sn"
            searcher.Sort.Direction = DirectoryServices.SortDirection.Ascending
        Catch ex As NotImplementedException
        End Try
        ' Every match needs a mailnickname value. Beyond that, it matches person users with or
        ' without homeMDB or msExchHomeServerName, person contacts, and objects of category group,
        ' publicFolder or msExchDynamicDistributionList.
        searcher.Filter = "(&(mailnickname=*)(|(&(objectCategory=person)(objectClass=user)(!(homeMDB=*))(!(msExchHomeServerName=*)))(&(objectCategory=person)(objectClass=user)(|(homeMDB=*)(msExchHomeServerName=*)))(&(objectCategory=person)(objectClass=contact))(objectCategory=group)(objectCategory=publicFolder)(objectCategory=msExchDynamicDistributionList)))"
        searcher.SearchScope = DirectoryServices.SearchScope.Subtree
        Dim results As SearchResultCollection = searcher.FindAll()
        TraceUtils.WriteLine(String.Format("GetAllUsers_And_Groups_From_GlobalAdressList - Found {0} entries", results.Count))
        If results.Count > 0 Then
            Dim result As SearchResult

            For Each result In results
                Dim theUser As User = FetchTheUser(result.GetDirectoryEntry)
                ' Each hit is read again by DN through GetUserByDistinguishedName, which costs one
                ' more bind per result with the domain-qualified account. Its HideFromAddressLists
                ' drops hidden entries unless "+" is set.
                Dim OriginalUser As User = GetUserByDistinguishedName(theUser.DistinguishedName)
                Dim m_check As Boolean = True
                If OriginalUser.HideFromAddressLists = True Then m_check = False
                If theUser.DisplayName.StartsWith("SystemMailbox") = True Then m_check = False
                If theUser.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
                If theUser.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) = True Then m_check = False
                If theUser.Mail.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
                If theUser.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) = True Then m_check = False
                If theUser.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) = True Then m_check = False
                If theUser.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) = True Then m_check = False
                If String.Compare(theUser.xData(cSettings.xtensionAttribut), "-", True) = 0 Then m_check = False
                If String.Compare(theUser.xData(cSettings.xtensionAttribut), "+", True) = 0 Then m_check = True
                If m_check = True Then allGroupListGroups.Add(theUser)
            Next
        End If
        entry.Close()
        searcher.SearchRoot = entry
        ' The second pass reads every group and maps it to a User the same way
        ' GetAllUsers_And_Groups does.
        searcher.Filter = "(objectClass=group)"
        searcher.SearchScope = DirectoryServices.SearchScope.Subtree
        results = searcher.FindAll()

        If results.Count > 0 Then
            For Each result As SearchResult In results

                Dim grp As DirectoryEntry = result.GetDirectoryEntry
                Dim GroupasGroup As Group = FetchGroup(grp)
                Dim GroupasUser As User = FetchGroupAsUser(result.GetDirectoryEntry)
                Dim m_check As Boolean = True

                Try
                    ' Unlike GetAllUsers_And_Groups, this pass does not drop hidden groups; only a
                    ' group without mail is dropped, unless its extension slot holds "+".
                    If GroupasUser.Mail = String.Empty Then m_check = False

                    If GroupasUser.DisplayName.StartsWith("SystemMailbox") = True Then m_check = False
                    If GroupasUser.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
                    If GroupasUser.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) = True Then m_check = False
                    If GroupasUser.Mail.ToLower.StartsWith("SystemMailbox".ToLower) = True Then m_check = False
                    If GroupasUser.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) = True Then m_check = False
                    If GroupasUser.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) = True Then m_check = False
                    If GroupasUser.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) = True Then m_check = False

                    If String.Compare(GroupasUser.xData(cSettings.xtensionAttribut), "-", True) = 0 Then m_check = False
                    If String.Compare(GroupasUser.xData(cSettings.xtensionAttribut), "+", True) = 0 Then m_check = True
                Catch ex As Exception

                End Try
                If m_check Then allGroupListGroups.Add(GroupasUser)


            Next
        End If
        entry.Close()
        Return allGroupListGroups
    End Function
    ''' <summary>
    ''' Maps a group entry onto a User so that groups can share lists with users. Login and sn both
    ''' receive sAMAccountName, OurDisplayName receives name, and only the configured xData slot is
    ''' filled. Any failure is traced, and Nothing is returned.
    ''' </summary>
    Private Function FetchGroupAsUser(ByVal entry As DirectoryEntry) As User
        Try
            Dim theUser As New User(GetProperty(entry, "sAMAccountName"))
            theUser.Description = GetProperty(entry, "description")
            theUser.OurDisplayName = GetProperty(entry, "name")
            theUser.sn = GetProperty(entry, "sAMAccountName")
            theUser.DistinguishedName = GetProperty(entry, "distinguishedName")
            theUser.Mail = GetProperty(entry, "mail")
            theUser.xData(cSettings.xtensionAttribut) = GetProperty(entry, "extensionAttribute" + cSettings.xtensionAttribut)
            Dim m_msExchHideFromAddressLists As String
            m_msExchHideFromAddressLists = GetProperty(entry, "msExchHideFromAddressLists")
            If Not String.IsNullOrEmpty(m_msExchHideFromAddressLists) Then
                theUser.HideFromAddressLists = CBool(m_msExchHideFromAddressLists)
            Else
                theUser.HideFromAddressLists = False
            End If
            TraceUtils.WriteLine("FetchGroupAsUser: " + theUser.Login)
            Return theUser
        Catch ex As Exception
            TraceUtils.WriteLine("ERROR LINE FetchGroup: " + ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns one all-users group filled by GetAllExchangeServerUsers, with the sAMAccountNames of
    ''' the ldap group's members appended. A member whose lookup finds nobody appends Nothing.
    ''' </summary>
    Public Function GetAllCNGroupsNew(ByVal ldap As String) As ArrayList
        Dim allGroupListGroups As New List(Of Group)
        Dim allUsersGroup As New Group(ReturnLanguageString("xallUsersGroup"))
        allGroupListGroups.Add(allUsersGroup)
        allUsersGroup.Users.AddRange(GetAllExchangeServerUsers)

        ' The member list comes from myADcontroller, not from this instance, so that object's root
        ' entry and server are the ones used.
        Dim ldapresult As List(Of String) = myADcontroller.GetCNGroupMembers(ldap)
        For it As Integer = 0 To ldapresult.Count - 1
            allUsersGroup.Users.Add(GetUserBysAMAccountName(ldapresult(it)))
        Next

        Return New ArrayList(allGroupListGroups)
    End Function
    ''' <summary>
    ''' Returns the sAMAccountNames of the direct members of the group given by a full DN, searched
    ''' under the shared root. Members are bound at this instance's server with the process account.
    ''' </summary>
    Public Function GetCNGroupMembers(ByVal strGroup As String) As List(Of String)
        Dim results As New List(Of String)
        Dim dsLDAP As DirectoryEntry
        Try
            Dim entry As DirectoryEntry
            entry = GetDirectoryObject()
            ' Only the part before the first comma becomes the filter: "CN=Team
            ' A,OU=G,DC=demo,DC=com" gives "(CN=Team A)", unescaped. A value without a comma makes
            ' Substring throw, and the catch returns an empty list.
            strGroup = strGroup.Substring(0, strGroup.ToLower.IndexOf(","))
            Dim deSearch As New DirectorySearcher(entry, "(" & strGroup & ")")
            deSearch.PageSize = 9000
            Dim srcResults As SearchResultCollection = deSearch.FindAll()

            Dim deGroup As SearchResult
            For Each deGroup In srcResults
                Dim rpcGroupProps As ResultPropertyCollection = deGroup.Properties
                Dim member As String
                For Each member In rpcGroupProps("member")
                    dsLDAP = New DirectoryEntry("LDAP://" & If(String.IsNullOrEmpty(_adController), "", _adController & "/") & member)
                    Dim pcolUserProperties As PropertyCollection = dsLDAP.Properties
                    Dim valUserName As Object = pcolUserProperties("sAMAccountName").Value
                    If Not (Nothing Is valUserName) Then
                        results.Add(valUserName.ToString())
                    End If
                Next member
            Next deGroup
        Catch ex As Exception
            Trace.Write(ex.Message)
        End Try
        Return results
    End Function
    ''' <summary>
    ''' Returns the User for each member of the ldap group, found through myADcontroller, in member
    ''' order. A member that cannot be found adds Nothing.
    ''' </summary>
    Public Function GetAllCNUsersToTreeViewNew(ByVal ldap As String) As ArrayList
        Dim allGroupListGroups As New ArrayList
        Dim ldapresult As List(Of String) = myADcontroller.GetCNGroupMembers(ldap)
        For it As Integer = 0 To ldapresult.Count - 1
            Dim userTree As User = GetUserBysAMAccountName(ldapresult(it))
            allGroupListGroups.Add(userTree)
        Next
        Return allGroupListGroups
    End Function

    ''' <summary>
    ''' The DN-based overload of SetForwardingAddressForUser. It has the same clear-then-write steps
    ''' and a single commit.
    ''' </summary>
    Public Sub SetForwardingAddressForUser(ByVal DistinguishedName As String, ByVal forwardUser As String, Optional ByVal deliverAndRedirect As Boolean = False)
        Dim userEntry As DirectoryEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + DistinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
        userEntry.RefreshCache()

        If userEntry.Properties.Contains("altRecipient") Then
            userEntry.Properties("altRecipient").Value = Nothing
        End If
        If userEntry.Properties.Contains("deliverAndRedirect") Then
            userEntry.Properties("deliverAndRedirect").Value = Nothing
        End If

        If String.Empty <> forwardUser Then
            userEntry.Properties("altRecipient").Add(forwardUser)
            If deliverAndRedirect = True Then
                userEntry.Properties("deliverAndRedirect").Add("TRUE")
            End If
        End If

        userEntry.CommitChanges()
        userEntry.Close()
    End Sub
    ''' <summary>
    ''' An empty or Nothing DN does nothing. Otherwise both forwarding attributes are cleared and
    ''' committed.
    ''' </summary>
    Public Sub ResetForwardingAddressForUser(ByVal DistinguishedName As String)
        If String.IsNullOrEmpty(DistinguishedName) Then

        Else

            Dim userEntry As DirectoryEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + DistinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
            userEntry.RefreshCache()

            If userEntry.Properties.Contains("altRecipient") Then
                userEntry.Properties("altRecipient").Value = Nothing
            End If
            If userEntry.Properties.Contains("deliverAndRedirect") Then
                userEntry.Properties("deliverAndRedirect").Value = Nothing
            End If

            userEntry.CommitChanges()
            userEntry.Close()
        End If


    End Sub
    ''' <summary>
    ''' Reads the user's altRecipient DN and returns the target user mapped through
    ''' GetUserByDistinguishedName, not the user named by DistinguishedName.
    ''' </summary>
    Public Function GetForwardingAddressForUser(ByVal DistinguishedName As String) As User
        Dim userEntry As DirectoryEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + DistinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
        userEntry.RefreshCache()

        Dim forwardDistinguishedName As String

        Dim theTarget As User
        forwardDistinguishedName = GetProperty(userEntry, "altRecipient")
        theTarget = GetUserByDistinguishedName(forwardDistinguishedName)

        Return theTarget
    End Function
End Class
