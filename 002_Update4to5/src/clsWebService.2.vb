' Wraps an Exchange Web Services client to find server endpoints via Autodiscover, resolve
' directory users, read and write out-of-office settings, and manage calendar and contact items in
' a shared service mailbox. Calls for the user's own mailbox go through the shared ewsService
' field. Appointment and contact work goes through myServiceService, which each such method first
' sets up with InitServiceMailbox when it is still Nothing. WebServiceSet writes the OOF settings,
' then clears and optionally recreates forwarding, either in AD or as an Exchange inbox rule,
' depending on the SetADForwarding flag. Library ServiceRequestException and WebException failures
' are rethrown as plain Exception carrying only the message.
Imports System.Xml
Imports Independentsoft.Exchange
Imports Independentsoft.Exchange.Autodiscover
Imports Microsoft.VisualBasic.CompilerServices
Imports System.DirectoryServices

Partial Public Class clsWebService

#Region "Funktionen"


#Region "DB"

    ''' <summary>
    ''' Asks the Autodiscover endpoint on Server about the given mailbox, traces every user,
    ''' protocol and OWA detail it receives, and returns the ExchangeWebServiceUrl from the Exchange
    ''' protocol section. If the response has no Account or no ExchangeProtocol, the empty string is
    ''' returned. Autodiscover and web errors are traced and rethrown as plain Exception with the
    ''' same message; other exception types propagate unchanged.
    ''' </summary>
    Private Function GetAutoDiscoverOutlookInfoICred(credential As System.Net.ICredentials, Server As String, mailbox As String) As String

        TraceUtils.WriteLine("---Autodiscover Outlook START GetAutoDiscoverOutlookInfoICred ---")

        ' The request always goes over HTTPS to the fixed autodiscover.xml path on the given host,
        ' so Server must be a bare host name without a scheme or path.
        Dim url As String = String.Format("https://{0}/autodiscover/autodiscover.xml", Server)
        ' Holds the return value; it is filled from ExchangeWebServiceUrl below, while the
        ' AvailabilityServiceUrl property itself is only traced.
        Dim AvailabilityServiceUrl As String = String.Empty
        Dim service As Independentsoft.Exchange.Autodiscover.AutodiscoverService = New Independentsoft.Exchange.Autodiscover.AutodiscoverService(url, credential)

        Try

            ' One request returns both optional sections, User and Account; each is checked for
            ' Nothing before use.
            Dim providerInfo As OutlookProvider = service.AutodiscoverOutlookProvider(mailbox)

            If providerInfo.User IsNot Nothing Then

                Dim user As Independentsoft.Exchange.Autodiscover.User = providerInfo.User
                TraceUtils.WriteLine("DisplayName = " & user.DisplayName)
                TraceUtils.WriteLine("DeploymentId = " & user.DeploymentId)
                TraceUtils.WriteLine("LegacyDN = " & user.LegacyDN)

            End If

            If providerInfo.Account IsNot Nothing Then

                Dim account As Account = providerInfo.Account

                Dim exchangeProtocol As ExchangeProtocol = account.ExchangeProtocol
                Dim webProtocol As WebProtocol = account.WebProtocol

                If exchangeProtocol IsNot Nothing Then

                    TraceUtils.WriteLine("Server = " & exchangeProtocol.Server)
                    TraceUtils.WriteLine("ServerDN = " & exchangeProtocol.ServerDN)
                    TraceUtils.WriteLine("ServerVersion = " & exchangeProtocol.ServerVersion)
                    TraceUtils.WriteLine("ActiveDirectory = " & exchangeProtocol.ActiveDirectory)
                    TraceUtils.WriteLine("AuthenticationPackage = " & CType(exchangeProtocol.AuthenticationPackage, String))
                    TraceUtils.WriteLine("MailboxDatabaseLegacyDN = " & exchangeProtocol.MailboxDatabaseLegacyDN)
                    TraceUtils.WriteLine("AvailabilityServiceUrl = " & exchangeProtocol.AvailabilityServiceUrl)
                    ' This assignment is the function's only result; all other lines in the block
                    ' are diagnostic output.
                    AvailabilityServiceUrl = exchangeProtocol.ExchangeWebServiceUrl
                    TraceUtils.WriteLine("ExchangeWebServiceUrl = " & exchangeProtocol.ExchangeWebServiceUrl)
                    TraceUtils.WriteLine("OfflineAddressBookUrl = " & exchangeProtocol.OfflineAddressBookUrl)
                    TraceUtils.WriteLine("OutOfOfficeUrl = " & exchangeProtocol.OutOfOfficeUrl)
                    TraceUtils.WriteLine("UnifiedMessagingServiceUrl = " & exchangeProtocol.UnifiedMessagingServiceUrl)

                End If

                If webProtocol IsNot Nothing Then
                    If webProtocol.InternalAccess IsNot Nothing Then
                        ' Internal and external access lists are handled the same way: each OWA
                        ' URL is written out, followed by its authentication methods.
                        Dim OutlookWebAccessUrlList As IList(Of OutlookWebAccessUrl) = webProtocol.InternalAccess.OutlookWebAccessUrls

                        For i As Integer = 0 To OutlookWebAccessUrlList.Count - 1
                            TraceUtils.WriteLine("OWA Url = " & OutlookWebAccessUrlList(i).Url)

                            For j As Integer = 0 To OutlookWebAccessUrlList(i).AuthenticationMethods.Count - 1
                                TraceUtils.WriteLine("OWA Authentication = " & OutlookWebAccessUrlList(i).AuthenticationMethods(j).ToString)
                            Next
                        Next

                    End If

                    If webProtocol.ExternalAccess IsNot Nothing Then
                        Dim OutlookWebAccessUrlList As IList(Of OutlookWebAccessUrl) = webProtocol.ExternalAccess.OutlookWebAccessUrls

                        For i As Integer = 0 To OutlookWebAccessUrlList.Count - 1
                            Console.WriteLine("OWA Url = " & OutlookWebAccessUrlList(i).Url)

                            For j As Integer = 0 To OutlookWebAccessUrlList(i).AuthenticationMethods.Count - 1
                                TraceUtils.WriteLine("OWA Authentication = " & OutlookWebAccessUrlList(i).AuthenticationMethods(j).ToString)
                            Next
                        Next

                    End If

                End If

            End If

            TraceUtils.WriteLine("---Autodiscover Outlook END --- Return value: " & AvailabilityServiceUrl)
            Return AvailabilityServiceUrl

        Catch ex As Independentsoft.Exchange.Autodiscover.AutodiscoverException
            TraceUtils.WriteLine("Error: " & ex.Message)
            ' Only the message survives; the original exception type and stack trace are not
            ' passed on to the caller.
            Throw New Exception(ex.Message.ToString)
        Catch ex As System.Net.WebException
            TraceUtils.WriteLine("Error: " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Resolves searchphrase against the directory only and returns one two-element array per
    ''' mailbox match, with the name at index 0 and the e-mail address at index 1. Contact
    ''' resolutions are traced in debug mode but never added. Collecting stops once
    ''' MaxCountOfResults mailboxes are gathered; because the test is equality after incrementing, a
    ''' limit of 0 or less never matches and every mailbox resolution is returned.
    ''' </summary>
    Public Function GetGALUsers(ByVal MaxCountOfResults As Integer, ByVal searchphrase As String) As List(Of String())
        Dim myData As New List(Of String())

        Dim cnt As Integer = 0

        Try

            ' Uses ewsService, which must already be connected before this is called.
            Dim response As ResolveNamesResponse = ewsService.ResolveNames(searchphrase, ResolveNamesSearchScope.DirectoryOnly)

            For ctr As Integer = 0 To response.Resolutions.Count - 1
                Dim resolution As Resolution = response.Resolutions(ctr)
                If resolution IsNot Nothing Then
                    If resolution.Mailbox IsNot Nothing Then
                        Dim mailbox As Mailbox = resolution.Mailbox
                        If DebugMode Then TraceUtils.WriteLine("GetGALUSers 1 Name: " & mailbox.Name)
                        If DebugMode Then TraceUtils.WriteLine("GetGALUSers 1 E-Mail: " & mailbox.EmailAddress)
                        Dim newMailbox(1) As String
                        newMailbox(0) = mailbox.Name
                        newMailbox(1) = mailbox.EmailAddress
                        myData.Add(newMailbox)
                        cnt = cnt + 1
                        ' For example, with MaxCountOfResults 2 and five mailbox resolutions, cnt
                        ' reaches 2 after the second is added and the loop ends, returning two
                        ' entries.
                        If cnt = MaxCountOfResults Then
                            Exit For
                        End If
                    End If
                    If resolution.Contact IsNot Nothing Then
                        Dim contact As Contact = resolution.Contact
                        If DebugMode Then TraceUtils.WriteLine("GetGALUSers 2 Name: " & contact.GivenName)
                        If DebugMode Then TraceUtils.WriteLine("GetGALUSers 2 E-Mail: " & contact.Email1Address)
                    End If
                End If
            Next

            Return myData

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            Throw New Exception(ex.Message.ToString)
        Catch ex As System.Net.WebException
            Throw New Exception(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Builds a User from sMail, fills name and mail from directory resolution, then prefers the
    ''' record returned by cWS.Service_Contact_Read when it has a non-empty ExchangeID. If several
    ''' mailboxes resolve, each overwrites the same fields, so the last one wins; if none resolves,
    ''' the fields keep whatever the User constructor set.
    ''' </summary>
    Public Function GetGALUserBysAMAccountName(ByVal sMail As String) As User
        Dim myUserService As New User(sMail)
        Try
            Dim response As ResolveNamesResponse = ewsService.ResolveNames(sMail, ResolveNamesSearchScope.DirectoryOnly)

            For ctr As Integer = 0 To response.Resolutions.Count - 1
                Dim resolution As Resolution = response.Resolutions(ctr)
                If resolution IsNot Nothing Then
                    If resolution.Mailbox IsNot Nothing Then
                        Dim mailbox As Mailbox = resolution.Mailbox
                        If DebugMode Then TraceUtils.WriteLine("GetGALUSers 1 Name: " & mailbox.Name)
                        If DebugMode Then TraceUtils.WriteLine("GetGALUSers 1 E-Mail: " & mailbox.EmailAddress)
                        Dim newMailbox(1) As String
                        newMailbox(0) = mailbox.Name
                        newMailbox(1) = mailbox.EmailAddress
                        TraceUtils.WriteLine(String.Format("FetchTheUser: {0}", myUserService.Login))
                        myUserService.DisplayName = newMailbox(0)
                        myUserService.Mail = newMailbox(1)
                        ' DistinguishedName is set to the e-mail address, not a directory DN, so
                        ' any later code reading it gets the address.
                        myUserService.DistinguishedName = myUserService.Mail
                        myUserService.OurDisplayName = myUserService.DisplayName

                    End If

                    If resolution.Contact IsNot Nothing Then
                        Dim contact As Contact = resolution.Contact
                        If DebugMode Then TraceUtils.WriteLine("GetGALUSers 2 Name: " & contact.GivenName)
                        If DebugMode Then TraceUtils.WriteLine("GetGALUSers 2 E-Mail: " & contact.Email1Address)
                    End If
                End If
            Next
            ' Failures while reading the stored contact are swallowed and traced only in debug
            ' mode, leaving the directory-based User as the result.
            Try
                Dim userInfo = cWS.Service_Contact_Read(myUserService.Mail)
                If Not userInfo Is Nothing Then
                    If DebugMode Then TraceUtils.WriteLine("GetGALUserBysAMAccountName User2 is nothing")

                    If Not String.IsNullOrEmpty(userInfo.ExchangeID) Then
                        If DebugMode Then TraceUtils.WriteLine("GetGALUserBysAMAccountName Set User = User2")
                        ' Replaces the whole object, so the fields filled from the directory above
                        ' are dropped in favour of the stored record.
                        myUserService = userInfo
                    Else
                        If DebugMode Then TraceUtils.WriteLine("GetGALUserBysAMAccountName User2 no ExchangeID")
                    End If
                End If
            Catch ex As Exception
                If DebugMode Then TraceUtils.WriteLine("ERROR GetGALUserBysAMAccountName: " & ex.ToString)
            End Try

            Return myUserService
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            Throw New Exception(ex.Message.ToString)
        Catch ex As System.Net.WebException
            Throw New Exception(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Loads the users oof settingsfrom the EWS.
    ''' </summary>
    Public Function WebServiceGet(sMailbox As String) As Independentsoft.Exchange.OutOfOffice
        ' DoEvents pumps the Windows Forms message queue between steps so the UI stays responsive
        ' around the blocking EWS call; it also lets other UI event handlers run before this
        ' method continues.
        Application.DoEvents()
        If DebugMode Then TraceUtils.WriteLine("WebServiceGet 1: " & sMailbox)
        If DebugMode Then TraceUtils.WriteLine("WebServiceGet 2: " & sMailbox)
        Try
            Application.DoEvents()
            If DebugMode Then TraceUtils.WriteLine("WebServiceGet 3: " & sMailbox)
            Dim response As OutOfOfficeResponse = ewsService.GetOutOfOffice(sMailbox)
            If DebugMode Then TraceUtils.WriteLine("WebServiceGet 4: " & sMailbox)
            Application.DoEvents()
            If DebugMode Then TraceUtils.WriteLine("WebServiceGet 5: " & sMailbox)
            ' oof is read before the response code is checked; on any code other than NoError the
            ' exception below is thrown and oof is never used.
            Dim oof As OutOfOffice = response.OutOfOffice
            If DebugMode Then TraceUtils.WriteLine("WebServiceGet 6: " & sMailbox)
            Application.DoEvents()
            ' This plain Exception is not one of the caught types, so it reaches the caller
            ' unchanged with the server's message appended.
            If Not response.ResponseCode = ResponseCode.NoError Then
                Throw New Exception("Failed to read OOF settings " & response.Message)
            End If

            If DebugMode Then TraceUtils.WriteLine("WebServiceGet: State = " & oof.State.ToString)

            If oof.InternalReply IsNot Nothing Then
                If DebugMode Then TraceUtils.WriteLine("WebServiceGet: InternalReply = " & oof.InternalReply.Message)
            End If
            If Not oof.ExternalReply Is Nothing Then
                If DebugMode Then TraceUtils.WriteLine("WebServiceGet: ExternalReply = " & oof.ExternalReply.Message)
            End If

            Return oof
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            If DebugMode Then TraceUtils.WriteLine("ERROR SRE WebServiceGet: " & ex.Message.ToString)
            ' XmlMessage holds the raw server reply, which helps when the message text alone is
            ' vague.
            If DebugMode Then TraceUtils.WriteLine("ERROR SRE WebServiceGet XML: " & ex.XmlMessage.ToString)
            Throw New Exception(ex.Message.ToString)
        Catch ex As System.Net.WebException
            Throw New Exception(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Sets the users OOF settings to the EWS.
    ''' </summary>
    Public Function WebServiceSet(user As User, oof As Independentsoft.Exchange.OutOfOffice) As Boolean
        Try
            If DebugMode Then TraceUtils.WriteLine("WebServiceSet 1")
            ' The OOF settings are written first; forwarding is touched only after this succeeds,
            ' because a failure here jumps straight to the catch blocks.
            Dim response As Response = ewsService.SetOutOfOffice(oof, user.Mail)
            If DebugMode Then TraceUtils.WriteLine("WebServiceSet 2")
            ' Either ResetForwardInfo or DeleteRule runs on every call, before any new forwarding
            ' is set up. Errors from them are traced and ignored, so the method can still return
            ' True.
            Try
                If SetADForwarding Then
                    If DebugMode Then TraceUtils.WriteLine("WebServiceSet 2a")
                    ResetForwardInfo()
                Else
                    If DebugMode Then TraceUtils.WriteLine("WebServiceSet 2b")
                    DeleteRule()
                End If
            Catch ex As Exception
                If DebugMode Then TraceUtils.WriteLine("WebServiceSet 2b ERROR: {0}", ex.ToString)
            End Try
            If DebugMode Then TraceUtils.WriteLine("WebServiceSet 3")
            ' New forwarding is set only when fwdInfoOnly is false and an alternate recipient
            ' address is present; otherwise the method ends after the clearing step above.
            If Not user.fwdInfoOnly Then
                If DebugMode Then TraceUtils.WriteLine("WebServiceSet 4")
                If Not String.IsNullOrEmpty(user.AltRecipientmail) Then
                    If DebugMode Then TraceUtils.WriteLine("WebServiceSet 5")
                    If SetADForwarding Then
                        If DebugMode Then TraceUtils.WriteLine("WebServiceSet 6a")
                        SetForwardInfo(True)
                        If DebugMode Then TraceUtils.WriteLine("WebServiceSet 7a")
                    Else
                        If DebugMode Then TraceUtils.WriteLine("WebServiceSet 6b")
                        ' The rule has a fixed display name and one action, forwarding to
                        ' AltRecipientmail, and is created enabled.
                        Dim rule As New Independentsoft.Exchange.Rule()
                        rule.DisplayName = "CI-Out-of-Office-Manager"
                        rule.Actions = New Independentsoft.Exchange.RuleActions()

                        If String.IsNullOrEmpty(user.AltRecipientmail) Then
                            user.AltRecipientmail = myADcontroller.GetUserByDistinguishedName(user.AltRecipient).Mail
                        End If

                        rule.Actions.ForwardToRecipients.Add(New Independentsoft.Exchange.Mailbox(user.AltRecipientmail))
                        rule.IsEnabled = True
                        If DebugMode Then TraceUtils.WriteLine("WebServiceSet 7b")
                        ' The Boolean argument is passed through to the library's CreateRule. The
                        ' response is not inspected, so a rule failure is only noticed if it
                        ' throws.
                        Dim ruleResponse As RuleOperationResponse = ewsService.CreateRule(rule, True)
                    End If
                End If
            End If

            If DebugMode Then TraceUtils.WriteLine("WebServiceSet 8 Exit")
            Return True
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            If DebugMode Then TraceUtils.WriteLine("ERROR SRE WebServiceSet: " & ex.Message.ToString)
            If DebugMode Then TraceUtils.WriteLine("ERROR SRE WebServiceSet XML: " & ex.XmlMessage.ToString)
            Throw New Exception(ex.Message.ToString)
        Catch ex As System.Net.WebException
            If DebugMode Then TraceUtils.WriteLine("ERROR WE WebServiceSet: " & ex.Message.ToString)
            Throw New Exception(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Returns the first server time zone whose Name contains name as a case-sensitive substring,
    ''' or Nothing when none matches. Each call fetches the full zone list from the server again.
    ''' </summary>
    Private Shared Function GetTimeZone(
 ByVal service As Service,
 ByVal name As String) As TimeZoneDefinition

        Dim response As GetServerTimeZonesResponse = service.GetServerTimeZones()

        For Each timeZone As TimeZoneDefinition In response.TimeZoneDefinitions
            If timeZone.Name.IndexOf(name) >= 0 Then
                Return timeZone
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Creates a hidden, private out-of-office appointment in the calendar of the service mailbox
    ''' cSettings.EWSMail. The subject is the user's e-mail, the body is HTML from
    ''' xmlService_AppointmentToXml, and Location encodes the category and notes. Returns True on
    ''' success; library and web failures are rethrown as plain Exception.
    ''' </summary>
    Public Function Service_Appointment_Create(app As DB.UserPropertiesInfo, recurrence As Independentsoft.Exchange.Recurrence) As Boolean
        Try

            If DebugMode Then TraceUtils.WriteLine("ServiceAppointmentCreate: " & app.eMail)

            ' Lazy setup shared with Service_Appointment_Delete and Service_Settings_Delete;
            ' myServiceService must be non-null after this for the calls below.
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim mailbox As Independentsoft.Exchange.Mailbox = New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
            Dim folder As Independentsoft.Exchange.StandardFolderId = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Calendar, mailbox)

            Dim appointment As New Independentsoft.Exchange.Appointment()
            appointment.Subject = app.eMail


            Dim body As String = xmlService_AppointmentToXml(app)
            appointment.Body = New Independentsoft.Exchange.Body(body, Independentsoft.Exchange.BodyType.Html)

            appointment.StartTime = app.From
            appointment.EndTime = app.To
            appointment.ResponseStatus = Independentsoft.Exchange.ResponseStatus.Accepted
            appointment.IsAllDayEvent = False

            ' Out-of-office entries become all-day events; the others keep the exact From and To
            ' times.
            If app.OutOfOffice Then
                If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 3a")
                appointment.IsAllDayEvent = True
            End If

            ' With a recurrence, only the end moves, by a full day: a From of 09:00 and a To of
            ' 17:00 on one day give an end of 17:00 the next day, and the start stays the same.
            If Not recurrence Is Nothing Then
                appointment.Recurrence = recurrence
                appointment.StartTime = appointment.StartTime.AddHours(0)
                appointment.EndTime = appointment.EndTime.AddHours(24)
            End If


            appointment.IsPrivate = True
            ' Location is pipe-delimited: the "SA" marker, the category ID, then the notes, so
            ' category 3 with notes "x" gives "SA|3|x". A pipe inside Notes adds extra fields for
            ' any reader that splits on it.
            appointment.Location = "SA|" & app.CategoryID & "|" & app.Notes
            appointment.ReminderIsSet = False


            ' The loop keeps the last definition whose Name contains "Berlin", unlike GetTimeZone,
            ' which returns the first; if none matches, StartTimeZone is set to Nothing. Any error
            ' here is traced and the appointment is still created without a zone being set.
            Try
                Dim response As GetServerTimeZonesResponse = myServiceService.GetServerTimeZones()
                Dim timeZone As TimeZoneDefinition = Nothing
                For Each timeZone1 As TimeZoneDefinition In response.TimeZoneDefinitions
                    If timeZone1.Name.IndexOf("Berlin") > -1 Then
                        timeZone = timeZone1
                    End If
                Next
                appointment.StartTimeZone = timeZone
            Catch ex As Exception
                If DebugMode Then TraceUtils.WriteLine("ERROR ServiceAppointmentCreate: " & ex.ToString)
            End Try

            appointment.MeetingStatus = Independentsoft.Exchange.MeetingStatus.IsNotAMeeting
            appointment.BusyStatus = Independentsoft.Exchange.BusyStatus.OutOfOffice
            appointment.IsHidden = True

            ' The new ItemId is not passed back; callers only get True.
            Dim appointmentId As ItemId = myServiceService.CreateItem(appointment, folder)

            Return True
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            If DebugMode Then TraceUtils.WriteLine("ERROR SRE ServiceAppointmentCreate: " & ex.Message.ToString)
            If DebugMode Then TraceUtils.WriteLine("ERROR SRE ServiceAppointmentCreate XML: " & ex.XmlMessage.ToString)
            Throw New Exception(ex.Message.ToString)
        Catch ex As System.Net.WebException
            If DebugMode Then TraceUtils.WriteLine("ERROR WE ServiceAppointmentCreate: " & ex.Message.ToString)
            Throw New Exception(ex.Message.ToString)
        End Try

    End Function

    Public Function RemoveHTMLTags(HTMLCode As String) As String
        ' Removes all HTML tags from a HTML string.

        Try
            ' Everything from a "<" to the next ">" is removed. A "<" with no closing ">" stays,
            ' and entities such as "&amp;" are not decoded. A null input fails and is rethrown as
            ' a plain Exception.
            Return System.Text.RegularExpressions.Regex.Replace(HTMLCode, "<[^>]*>", "")
        Catch e As Exception
            Throw New Exception(e.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Deletes an item by its raw ID string through the service mailbox connection. Unlike
    ''' Service_Settings_Delete, it passes no delete type, so the library default applies. Every
    ''' failure, including one from InitServiceMailbox, is rethrown as plain Exception.
    ''' </summary>
    Public Sub Service_Appointment_Delete(ItemId As String)
        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim appointmentId As New Independentsoft.Exchange.ItemId()
            appointmentId.Id = ItemId
            Dim response As Response = myServiceService.DeleteItem(appointmentId)
        Catch ex As ServiceRequestException
            Console.WriteLine("Error: " + ex.Message)
            Console.WriteLine("Error: " + ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch e As Exception
            Throw New Exception(e.Message.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Hard-deletes every contact in the service mailbox's Contacts folder whose Email1Address
    ''' equals userMail. After each page that leaves more to read, it raises BgwInfo with progress.
    ''' </summary>
    Private Sub Service_Settings_Delete(userMail As String)

        Dim IndexedOffset As Integer = 0
        Try

            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim mailbox As Independentsoft.Exchange.Mailbox = New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
            Dim folder As Independentsoft.Exchange.StandardFolderId = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Contacts, mailbox)
            ' The server applies the filter, so only matching items come back; non-contact items
            ' in the result are skipped and not counted.
            Dim condition As Independentsoft.Exchange.IsEqualTo = New Independentsoft.Exchange.IsEqualTo(Independentsoft.Exchange.ContactPropertyPath.Email1Address, userMail)
            Dim findResponse As FindItemResponse

            ' The Until 1 = 0 condition at the end never holds, so the loop ends only through Exit
            ' Do or an exception.
            Do
                ' The folder is read in pages of 100, starting at the offset returned by the
                ' previous page less the items deleted from it.
                Dim view As IndexedPageView = New IndexedPageView(IndexedOffset, IndexBasePoint.Beginning, 100)
                findResponse = myServiceService.FindItem(folder,
                                                         Independentsoft.Exchange.AppointmentPropertyPath.AllPropertyPaths,
                                                         condition,
                                                         view)

                Dim deletedCount As Integer = 0
                For i As Integer = 0 To findResponse.Items.Count - 1
                    If TypeOf (findResponse.Items(i)) Is Independentsoft.Exchange.Contact Then
                        Dim response As Response = myServiceService.DeleteItem(findResponse.Items(i).ItemId, DeleteType.HardDelete)
                        deletedCount += 1
                    End If
                Next
                'Exit the loop if we have processed all items...
                If findResponse.IndexedPagingOffset < findResponse.TotalItemsInView Then
                    ' Deleting items shifts the later ones forward, so the next offset is pulled
                    ' back by deletedCount. For 250 matches, page one returns 100, all deleted,
                    ' with offset 100 of 250, so the next start is 0. Page two ends at 100 of 150,
                    ' so the start is 0 again. Page three returns 50 and ends at 50 of 50, which
                    ' exits.
                    IndexedOffset = findResponse.IndexedPagingOffset - deletedCount
                    ' Progress is reported with the server's offset and total as returned, before
                    ' deletions are subtracted.
                    RaiseEvent BgwInfo(findResponse.IndexedPagingOffset, findResponse.TotalItemsInView)
                Else
                    Exit Do
                End If
            Loop Until 1 = 0


        Catch ex As ServiceRequestException
            Console.WriteLine("Error: " + ex.Message)
            Console.WriteLine("Error: " + ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex As Exception
            ' Catches everything else, including errors from InitServiceMailbox and from the
            ' delete calls, and keeps only the message.
            Throw New Exception(ex.Message.ToString)
        End Try

    End Sub

#End Region
#End Region

End Class
