' Wraps Exchange Web Services calls through the Independentsoft library for directory lookups,
' reading and writing out-of-office settings and forwarding, hidden appointments in the service
' mailbox calendar, a settings contact in that mailbox, and template upload. User-facing calls
' (GAL, out of office, rules) go through ewsService. Service-mailbox calls go through
' myServiceService, which is created by InitServiceMailbox whenever it is still Nothing, and they
' address folders of the mailbox named by cSettings.EWSMail. Most methods catch
' ServiceRequestException and WebException and rethrow a plain System.Exception that carries only
' the message, so callers see a single exception type without the original stack.
' Service_Settings_Create removes earlier settings contacts before it writes a new one.
Imports System.IO
Imports Independentsoft.Exchange
Partial Public Class clsWebService

#Region "GAL / DIRECTORY WEBSERVICES"

    ''' <summary>
    ''' Resolves searchphrase against Active Directory and returns one two-element array per
    ''' resolution that has a Mailbox: index 0 is the name and index 1 is the e-mail address.
    ''' Contact-only resolutions are only traced and are never added. For example, MaxCountOfResults
    ''' = 2 with five mailbox resolutions returns the first two.
    ''' </summary>
    Public Function GetGALUsers(MaxCountOfResults As Integer, searchphrase As String) As List(Of String())
        Dim data As New List(Of String())
        Dim i As Integer = 0
        Try
            Dim response As ResolveNamesResponse = ewsService.ResolveNames(searchphrase, ResolveNamesSearchScope.ActiveDirectory)
            For k As Integer = 0 To response.Resolutions.Count - 1
                Dim resolution As Resolution = response.Resolutions.Item(k)
                If Not resolution Is Nothing AndAlso Not resolution.Mailbox Is Nothing Then
                    Dim m As Mailbox = resolution.Mailbox
                    If DebugMode Then TraceUtils.WriteLine("GetGALUSers 1 Name: " & m.Name)
                    If DebugMode Then TraceUtils.WriteLine("GetGALUSers 1 E-Mail: " & m.EmailAddress)
                    Dim b(1) As String
                    b(0) = m.Name       'DisplayName
                    b(1) = m.EmailAddress   'mail
                    data.Add(b)
                    i = i + 1
                    ' The counter is incremented before the comparison, so a limit of 0 or less
                    ' never matches and every mailbox resolution is returned.
                    If i = MaxCountOfResults Then Exit For
                End If
                If Not resolution Is Nothing AndAlso Not resolution.Contact Is Nothing Then
                    Dim c As Contact = resolution.Contact
                    If DebugMode Then TraceUtils.WriteLine("GetGALUSers 2 Name: " & c.GivenName)
                    If DebugMode Then TraceUtils.WriteLine("GetGALUSers 2 E-Mail: " & c.Email1Address)
                End If
            Next

            Return data

        Catch e As Independentsoft.Exchange.ServiceRequestException
            ' Only the message text survives the rethrow; the library exception type and its stack
            ' are dropped.
            Throw New System.Exception(e.Message.ToString)
        Catch e As System.Net.WebException
            Throw New System.Exception(e.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Builds a User from sMail and overwrites its name and mail from each mailbox resolution, so
    ''' when several resolve, the last one wins. It then asks cWS.Service_Contact_Read for a stored
    ''' record and returns that instead when it has an ExchangeID. A failure in that second lookup
    ''' is only traced, and the directory-based user is still returned.
    ''' </summary>
    Public Function GetGALUserBysAMAccountName(sMail As String) As User

        Dim galUser As User = New User(sMail)

        Try

            Dim response As ResolveNamesResponse = ewsService.ResolveNames(sMail, ResolveNamesSearchScope.ActiveDirectory)
            For k As Integer = 0 To response.Resolutions.Count - 1
                Dim resolution As Resolution = response.Resolutions.Item(k)
                If Not resolution Is Nothing AndAlso Not resolution.Mailbox Is Nothing Then
                    Dim m As Mailbox = resolution.Mailbox
                    If DebugMode Then TraceUtils.WriteLine("GetGALUSers 1 Name: " + m.Name)
                    If DebugMode Then TraceUtils.WriteLine("GetGALUSers 1 E-Mail: " + m.EmailAddress)
                    Dim b(1) As String
                    b(0) = m.Name       'DisplayName
                    b(1) = m.EmailAddress   'mail
                    ' This trace is not gated by DebugMode and is written on every mailbox
                    ' resolution.
                    TraceUtils.WriteLine(String.Format("FetchTheUser: {0}", galUser.Login))
                    galUser.DisplayName = b(0)
                    galUser.Mail = b(1)
                    ' DistinguishedName receives the mail address, not a directory path, so later
                    ' code reading DistinguishedName gets an address.
                    galUser.DistinguishedName = galUser.Mail
                    galUser.OurDisplayName = galUser.DisplayName
                End If
                If Not resolution Is Nothing AndAlso Not resolution.Contact Is Nothing Then
                    Dim c As Contact = resolution.Contact
                    If DebugMode Then TraceUtils.WriteLine("GetGALUSers 2 Name: " & c.GivenName)
                    If DebugMode Then TraceUtils.WriteLine("GetGALUSers 2 E-Mail: " & c.Email1Address)
                End If
            Next

            Try
                ' This lookup uses galUser.Mail as it stands after the loop, which is whatever the
                ' User constructor set when nothing resolved.
                Dim User2 As User = cWS.Service_Contact_Read(galUser.Mail)
                If Not User2 Is Nothing Then
                    If DebugMode Then TraceUtils.WriteLine("GetGALUserBysAMAccountName User2 is nothing")
                    If Not String.IsNullOrEmpty(User2.ExchangeID) Then
                        If DebugMode Then TraceUtils.WriteLine("GetGALUserBysAMAccountName Set User = User2")
                        ' Replaces the whole object, so directory values set above are discarded
                        ' in favour of the stored record.
                        galUser = User2
                    Else
                        If DebugMode Then TraceUtils.WriteLine("GetGALUserBysAMAccountName User2 no ExchangeID")
                    End If
                End If

            Catch ex As Exception
                If DebugMode Then TraceUtils.WriteLine("ERROR GetGALUserBysAMAccountName: " + ex.ToString)
            End Try

            Return galUser

        Catch e As Independentsoft.Exchange.ServiceRequestException
            Throw New System.Exception(e.Message.ToString)
        Catch e As System.Net.WebException
            Throw New System.Exception(e.Message.ToString)
        End Try

    End Function


#End Region 'GAL / DIRECTORY WEBSERVICES

#Region "OUTLOOK OUT OF OFFICE WEBSERVICES"

    ''' <summary>
    ''' Reads the out-of-office settings of sMailbox. The repeated Application.DoEvents calls let
    ''' pending window messages run between the steps, which keeps a UI caller responsive around the
    ''' blocking service call.
    ''' </summary>
    Public Function WebServiceGet(sMailbox As String) As Independentsoft.Exchange.OutOfOffice
        Application.DoEvents()
        If DebugMode Then TraceUtils.WriteLine("WebServiceGet 1: " & sMailbox)
        If DebugMode Then TraceUtils.WriteLine("WebServiceGet 2: " & sMailbox)
        Try
            Application.DoEvents()
            If DebugMode Then TraceUtils.WriteLine("WebServiceGet 3: " & sMailbox)
            Dim response As Independentsoft.Exchange.OutOfOfficeResponse = ewsService.GetOutOfOffice(sMailbox)


            If DebugMode Then TraceUtils.WriteLine("WebServiceGet 4: " & sMailbox)
            Application.DoEvents()
            If DebugMode Then TraceUtils.WriteLine("WebServiceGet 5: " & sMailbox)
            ' The settings are taken from the response before its code is checked; the check below
            ' decides whether they are returned.
            Dim oof As Independentsoft.Exchange.OutOfOffice = response.OutOfOffice
            If DebugMode Then TraceUtils.WriteLine("WebServiceGet 6: " & sMailbox)
            Application.DoEvents()

            'Check whether process was successful
            If response.ResponseCode <> Independentsoft.Exchange.ResponseCode.NoError Then
                ' This exception is not one of the caught types, so it leaves the method as
                ' thrown, with the server message appended.
                Throw New Exception("Failed to read OOF settings " & response.Message)
            End If

            If DebugMode Then TraceUtils.WriteLine("WebServiceGet: State = " & oof.State.ToString())

            If Not oof.InternalReply Is Nothing Then
                If DebugMode Then TraceUtils.WriteLine("WebServiceGet: InternalReply = " & oof.InternalReply.Message)
            End If

            If Not oof.ExternalReply Is Nothing Then
                If DebugMode Then TraceUtils.WriteLine("WebServiceGet: ExternalReply = " & oof.ExternalReply.Message)
            End If
            Return oof

        Catch e As Independentsoft.Exchange.ServiceRequestException
            If DebugMode Then TraceUtils.WriteLine("ERROR SRE WebServiceGet: " & e.Message.ToString)
            ' XmlMessage holds the raw server XML and is only traced in debug mode.
            If DebugMode Then TraceUtils.WriteLine("ERROR SRE WebServiceGet XML: " & e.XmlMessage.ToString)
            Throw New System.Exception(e.Message.ToString)
        Catch e As System.Net.WebException
            Throw New System.Exception(e.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Writes the out-of-office settings for user.Mail, then clears earlier forwarding: with
    ''' SetADForwarding it calls ResetForwardInfo, otherwise DeleteRule. Errors during that clean-up
    ''' are only traced, so the settings write still counts. The method returns True or throws; it
    ''' never returns False.
    ''' </summary>
    Public Function WebServiceSet(user As User, oof As Independentsoft.Exchange.OutOfOffice) As Boolean
        Try
            If DebugMode Then TraceUtils.WriteLine("WebServiceSet 1")
            ewsService.SetOutOfOffice(oof, user.Mail)
            If DebugMode Then TraceUtils.WriteLine("WebServiceSet 2")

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
            ' Users marked fwdInfoOnly get only the settings write and the clean-up; no new
            ' forwarding is set up.
            If Not user.fwdInfoOnly Then
                If DebugMode Then TraceUtils.WriteLine("WebServiceSet 4")

                If Not String.IsNullOrEmpty(user.AltRecipientmail) Then
                    If DebugMode Then TraceUtils.WriteLine("WebServiceSet 5")
                    ' The SetADForwarding flag chooses the same mechanism here as in the clean-up
                    ' above, so a reset and a new setup always use the same path.
                    If SetADForwarding Then
                        If DebugMode Then TraceUtils.WriteLine("WebServiceSet 6a")
                        SetForwardInfo(True)
                        If DebugMode Then TraceUtils.WriteLine("WebServiceSet 7a")

                    Else
                        If DebugMode Then TraceUtils.WriteLine("WebServiceSet 6b")
                        Dim rule As Rule = New Rule()
                        ' The rule gets this fixed display name, and every created rule forwards
                        ' to one recipient, AltRecipientmail.
                        rule.DisplayName = "CI-Out-of-Office-Manager"
                        rule.Actions = New Independentsoft.Exchange.RuleActions()
                        If String.IsNullOrEmpty(user.AltRecipientmail) Then
                            user.AltRecipientmail = myADcontroller.GetUserByDistinguishedName(user.AltRecipient).Mail
                        End If
                        rule.Actions.ForwardToRecipients.Add(New Mailbox(user.AltRecipientmail))
                        rule.IsEnabled = True
                        If DebugMode Then TraceUtils.WriteLine("WebServiceSet 7b")
                        ewsService.CreateRule(rule, True)

                    End If


                End If
            End If

            If DebugMode Then TraceUtils.WriteLine("WebServiceSet 8 Exit")

            Return True

        Catch e As Independentsoft.Exchange.ServiceRequestException
            If DebugMode Then TraceUtils.WriteLine("ERROR SRE WebServiceSet: " & e.Message.ToString)
            If DebugMode Then TraceUtils.WriteLine("ERROR SRE WebServiceSet XML: " & e.XmlMessage.ToString)
            Throw New System.Exception(e.Message.ToString)
        Catch e As System.Net.WebException
            If DebugMode Then TraceUtils.WriteLine("ERROR WE WebServiceSet: " & e.Message.ToString)
            Throw New System.Exception(e.Message.ToString)
        End Try

    End Function

#End Region 'OUTLOOK OUT OF OFFICE WEBSERVICES

#Region "EWS SERVICE APPOINTMENTS / CALENDAR"

    ''' <summary>
    ''' Gets the time zone with corresponding name.
    ''' </summary>
    ''' <param name="service">The service.</param>
    ''' <param name="name">The name.</param>
    Private Shared Function GetTimeZone(service As Service, name As String) As TimeZoneDefinition

        Dim response As GetServerTimeZonesResponse = service.GetServerTimeZones()

        For Each timeZone As TimeZoneDefinition In response.TimeZoneDefinitions

            ' IndexOf(String) is a case-sensitive, culture-sensitive substring test, so any zone
            ' name containing the text matches, and the first one in server order is returned.
            If timeZone.Name.IndexOf(name) > -1 Then

                Return timeZone

            End If

        Next


        Return Nothing

    End Function

    ''' <summary>
    ''' Creates a private, hidden appointment in the calendar of the cSettings.EWSMail mailbox. Its
    ''' subject is the user's e-mail and its body holds app serialised by
    ''' xmlService_AppointmentToXml. It returns True or throws.
    ''' </summary>
    Public Function Service_Appointment_Create(app As Update4to5.DB.UserPropertiesInfo, Optional recurrence As Independentsoft.Exchange.Recurrence = Nothing) As Boolean

        Try
            If DebugMode Then TraceUtils.WriteLine("ServiceAppointmentCreate: " & app.eMail)
            'Appointment anlegen für den Service-Mailaccount-Kalender
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If
            Dim folderMailbox As New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
            ' The folder id names the mailbox explicitly, so the item lands in the service mailbox
            ' calendar and not in the calendar of the connected account.
            Dim folderService = New StandardFolderId(StandardFolder.Calendar, folderMailbox)

            Dim appointment As New Appointment()
            appointment.Subject = app.eMail
            Dim xmlstring As String = xmlService_AppointmentToXml(app)
            appointment.Body = New Body(xmlstring, BodyType.Text)
            appointment.StartTime = app.From
            appointment.EndTime = app.To
            appointment.ResponseStatus = ResponseStatus.Unknown
            appointment.IsAllDayEvent = False
            ' Out-of-office entries become all-day events; all others keep the exact From and To
            ' times.
            If app.OutOfOffice Then
                If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 3a")
                appointment.IsAllDayEvent = True
            End If
            ' With a recurrence, the start stays unchanged because AddHours(0) has no effect, and
            ' the end moves a full day later. For example, 08:00 to 17:00 becomes 08:00 to 17:00
            ' on the following day.
            If Not recurrence Is Nothing Then
                appointment.Recurrence = recurrence
                appointment.StartTime = appointment.StartTime.AddHours(0)
                appointment.EndTime = appointment.EndTime.AddHours(24)
            End If
            appointment.IsPrivate = True
            ' Category and notes are packed into Location with "|" separators. For example,
            ' CategoryID 3 and notes "x" give "SA|3|x". Notes that contain "|" add extra fields
            ' for anything that splits this value.
            appointment.Location = "SA|" & app.CategoryID & "|" & app.Notes
            appointment.ReminderIsSet = False
            Try
                ' Unlike GetTimeZone, which returns the first match, this loop keeps the last zone
                ' whose name contains "Berlin". With no match, StartTimeZone becomes Nothing. A
                ' failed lookup is only traced, and the appointment is created without a zone.
                Dim response As GetServerTimeZonesResponse = myServiceService.GetServerTimeZones()
                Dim timeZone1 As TimeZoneDefinition = Nothing

                For Each timeZone As TimeZoneDefinition In response.TimeZoneDefinitions
                    If timeZone.Name.IndexOf("Berlin") > -1 Then
                        timeZone1 = timeZone
                    End If
                Next
                appointment.StartTimeZone = timeZone1
            Catch ex As Exception
                If DebugMode Then TraceUtils.WriteLine("ERROR ServiceAppointmentCreate: " & ex.ToString)
            End Try
            ' Marked as cancelled, out of office and hidden before it is saved.
            appointment.MeetingStatus = MeetingStatus.Cancelled
            appointment.BusyStatus = BusyStatus.OutOfOffice
            appointment.IsHidden = True
            myServiceService.CreateItem(appointment, folderService)

            Return True

        Catch ex As ServiceRequestException
            If DebugMode Then TraceUtils.WriteLine("ERROR SRE ServiceAppointmentCreate: " & ex.Message.ToString)
            If DebugMode Then TraceUtils.WriteLine("ERROR SRE ServiceAppointmentCreate XML: " & ex.XmlMessage.ToString)
            Throw New System.Exception(ex.Message.ToString)
        Catch ex As System.Net.WebException
            If DebugMode Then TraceUtils.WriteLine("ERROR WE ServiceAppointmentCreate: " & ex.Message.ToString)
            Throw New System.Exception(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Deletes every span from "&lt;" to the next "&gt;". For example, "&lt;b&gt;Hi&lt;/b&gt;"
    ''' gives "Hi". Entities such as "&amp;amp;" and an unclosed "&lt;" remain. Any error, including
    ''' a null input rejected by Regex.Replace, is rethrown as a plain Exception.
    ''' </summary>
    Public Function RemoveHTMLTags(HTMLCode As String) As String
        Try
            Return System.Text.RegularExpressions.Regex.Replace(HTMLCode, "<[^>]*>", "")
        Catch ex As Exception
            Throw New System.Exception(ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Deletes a service mailbox item by its id string alone; no change key is set.
    ''' </summary>
    Public Sub Service_Appointment_Delete(ItemId As String)
        Try

            'Appointment löschen je App
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim id As New Independentsoft.Exchange.ItemId()
            id.Id = ItemId
            myServiceService.DeleteItem(id)

        Catch e As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " & e.Message)
            Console.WriteLine("Error: " & e.XmlMessage)
            Throw New System.Exception(e.Message.ToString)
        Catch e As System.Exception
            Throw New System.Exception(e.Message.ToString)
        End Try
    End Sub

#End Region 'EWS SERVICE APPOINTMENTS / CALENDAR

#Region "EWS SERVICE SETTINGS IN CONTACTS"

    ''' <summary>
    ''' Hard-deletes every Contact in the service mailbox Contacts folder whose Email1Address equals
    ''' userMail, reading 100 items per page and raising BgwInfo with progress after each page.
    ''' </summary>
    Private Sub Service_Settings_Delete(userMail As String)

        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim folderMailbox As New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
            Dim folderService = New StandardFolderId(StandardFolder.Contacts, folderMailbox)

            'find the attendee with given eMail-address
            Dim f As New IsEqualTo(ContactPropertyPath.Email1Address, userMail)
            Dim pagingOffset = 0
            Dim findItemResponse As FindItemResponse

            While True

                Dim pageView As New IndexedPageView(pagingOffset, IndexBasePoint.BeginningOfTheView, 100)

                findItemResponse = myServiceService.FindItem(folderService, AppointmentPropertyPath.AllPropertyPaths, f, pageView)
                Dim deletedCount As Integer = 0
                For h As Integer = 0 To findItemResponse.Items.Count - 1

                    If TypeOf findItemResponse.Items(h) Is Contact Then

                        myServiceService.DeleteItem(findItemResponse.Items(h).ItemId, DeleteType.HardDelete)
                        deletedCount = deletedCount + 1

                    End If


                Next

                ' The loop ends when the server reports an offset at or past the total number of
                ' matching items.
                If findItemResponse.IndexedPagingOffset >= findItemResponse.TotalItemsInView Then
                    Exit While
                End If
                ' Deleted items shift later items forward, so the next offset is rewound by the
                ' number deleted. For example, a page that returns offset 100 after 100 deletions
                ' restarts at 0 and reads the items that moved up.
                pagingOffset = findItemResponse.IndexedPagingOffset - deletedCount
                RaiseEvent BgwInfo(findItemResponse.IndexedPagingOffset, findItemResponse.TotalItemsInView)
            End While


        Catch e As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " & e.Message)
            Console.WriteLine("Error: " & e.XmlMessage)
            Throw New System.Exception(e.Message.ToString)
        Catch ex As Exception
            Throw New System.Exception(ex.Message.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Finds contacts addressed to the fixed settings address and passes the plain-text body of
    ''' each one to xmlService_XmlToMainSettings in turn. It returns False when the search finds
    ''' nothing or a caught service or network error occurs. InitServiceMailbox runs outside the
    ''' Try, so its exceptions reach the caller.
    ''' </summary>
    Public Function Service_Settings_Read() As Boolean
        If myServiceService Is Nothing Then
            InitServiceMailbox()
        End If

        Dim folderMailbox As New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
        Dim folderService = New StandardFolderId(StandardFolder.Contacts, folderMailbox)


        Dim userMail As String = "_ci-oof-service@defaultdomain.com"

        Try
            Dim f As New IsEqualTo(ContactPropertyPath.Email1Address, userMail)
            Dim findItemResponse As FindItemResponse = myServiceService.FindItem(StandardFolder.Contacts, ContactPropertyPath.AllPropertyPaths, f)
            For i As Integer = 0 To findItemResponse.Items.Count - 1

                If TypeOf findItemResponse.Items(i) Is Contact Then

                    Dim contact As Contact = myServiceService.GetContact(findItemResponse.Items(i).ItemId)

                    Console.WriteLine("GivenName = " & contact.GivenName)
                    Console.WriteLine("Surname = " & contact.Surname)
                    Console.WriteLine("CompanyName = " & contact.CompanyName)
                    Console.WriteLine("BusinessAddress = " & contact.BusinessAddress)
                    Console.WriteLine("BusinessPhone = " & contact.BusinessPhone)
                    Console.WriteLine("Email1DisplayName = " & contact.Email1DisplayName)
                    Console.WriteLine("Email1Address = " & contact.Email1Address)
                    Console.WriteLine("----------------------------------------------------------------")

                    ' The full contact is fetched first, because the body is read from that full
                    ' contact and not from the search result.
                    xmlService_XmlToMainSettings(contact.BodyPlainText)

                End If
            Next

            ' Items.Count counts all found items, so True is returned even when none of them is a
            ' Contact.
            If findItemResponse.Items.Count = 0 Then
                Return False
            End If

            Return True

        Catch e As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " & e.Message)
            Console.WriteLine("Error: " & e.XmlMessage)
            ' Console.Read blocks until input arrives on the console before False is returned.
            Console.Read()
            Return False
        Catch e As System.Net.WebException
            Console.WriteLine("Error: " & e.Message)
            Console.Read()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the settings contact: it first deletes every contact with the fixed address, then
    ''' stores xmlService_MainSettingsToXml as the body of a new contact. The new contact therefore
    ''' replaces earlier ones instead of being added beside them.
    ''' </summary>
    Public Function Service_Settings_Create() As Boolean
        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim folderMailbox As New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
            Dim folderService = New StandardFolderId(StandardFolder.Contacts, folderMailbox)

            Dim userMail As String = "_ci-oof-service@defaultdomain.com"

            Service_Settings_Delete(userMail)

            'find the attendee with given eMail-address
            Dim f As New IsEqualTo(ContactPropertyPath.Email1Address, userMail)
            Dim pagingOffset = 0
            Dim findItemResponse As FindItemResponse

            ' This paging loop only raises BgwInfo with the offset and total; it does not read or
            ' change any item.
            While True

                Dim pageView As New IndexedPageView(pagingOffset, IndexBasePoint.BeginningOfTheView, 100)

                findItemResponse = myServiceService.FindItem(folderService, AppointmentPropertyPath.AllPropertyPaths, f, pageView)

                If findItemResponse.IndexedPagingOffset >= findItemResponse.TotalItemsInView Then
                    Exit While
                End If
                pagingOffset = findItemResponse.IndexedPagingOffset
                RaiseEvent BgwInfo(findItemResponse.IndexedPagingOffset, findItemResponse.TotalItemsInView)
            End While

            'Generate a string
            Dim xmlstring As String = xmlService_MainSettingsToXml()


            Dim contact As New Independentsoft.Exchange.Contact
            contact.Email1Address = userMail
            contact.Subject = userMail
            contact.Surname = userMail
            ' Subject, surname and e-mail all hold the fixed address, and filing by surname lists
            ' the contact under that address.
            contact.FileAsMapping = FileAsMapping.Surname
            contact.Email1Type = "SMTP"

            ' The XML is stored as a plain-text body, the form that Service_Settings_Read takes
            ' from BodyPlainText and parses.
            contact.Body = New Body(xmlstring) 'Xml-Object
            contact.Body.Type = BodyType.Text
            myServiceService.CreateItem(contact, folderService)

            Return True

        Catch e As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " & e.Message)
            Console.WriteLine("Error: " & e.XmlMessage)
            Throw New System.Exception(e.Message.ToString)
        Catch e As System.Net.WebException
            Console.WriteLine("Error: " & e.Message)
            Throw New System.Exception(e.Message.ToString)
        End Try

    End Function

#End Region 'EWS SERVICE SETTINGS IN CONTACTS

#Region "EWS SERVICE TEMPLATES READ/UPLOAD - IDENTICAL IN SERVER AND CLIENT"

    ''' <summary>
    ''' Deletes every template on the service before uploading, so an empty folder leaves no
    ''' templates at all. A missing folder only shows a warning and leaves the existing templates
    ''' untouched. Exceptions are logged and False is returned.
    ''' </summary>
    Public Function Service_Template_Upload_All() As Boolean
        Try
            If DebugMode Then TraceUtils.WriteLine("UploadTemplates")
            'Lad den Template-Ordner
            Dim FolderName As String = String.Empty
            ' The check is case-insensitive because of ToLower. A TemplateDir containing
            ' "\vorlagen" is used as it is; any other value is appended to DBPath, so "Templates"
            ' with DBPath "C:\App\" gives "C:\App\Templates".
            If cSettings.TemplateDir.ToLower.IndexOf("\vorlagen") > -1 Then
                FolderName = cSettings.TemplateDir
            Else
                FolderName = DBPath & cSettings.TemplateDir
            End If

            If System.IO.Directory.Exists(FolderName) Then

                'Alle vorhandenen Templates auf dem Service löschen
                Service_Template_Delete_All()

                Dim dirInfo As New System.IO.DirectoryInfo(FolderName)
                ' .txt files are uploaded before .htm files. With a three-character extension, the
                ' "*.htm" pattern also matches .html files on Windows.
                For Each FileInf As System.IO.FileInfo In dirInfo.GetFiles("*.txt")
                    Dim fileContent As String = OpenFile(FileInf.FullName)
                    ' The file name, including its extension, becomes the template name. The
                    ' content is Nothing if the file vanished after it was listed.
                    Service_Template_Create(FileInf.Name, fileContent)
                Next
                For Each FileInf As System.IO.FileInfo In dirInfo.GetFiles("*.htm")
                    Dim fileContent As String = OpenFile(FileInf.FullName)
                    Service_Template_Create(FileInf.Name, fileContent)
                Next
            Else
                ' MessageBox.Show blocks the calling thread until the user closes the warning.
                MessageBox.Show("Templatepath not exist: " & FolderName, ReturnLanguageString("ErrorInfo"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

            Return True

        Catch ex As Exception
            If DebugMode Then TraceUtils.WriteLine("ERROR Exception in Delete DEBUG-Files: " + ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole file as text using Encoding.Default, which on .NET Framework is the system
    ''' ANSI code page unless a byte order mark says otherwise. It returns Nothing and writes a
    ''' trace when the file does not exist.
    ''' </summary>
    Private Function OpenFile(FilenameOpen As String) As String

        If System.IO.File.Exists(FilenameOpen) Then
            Dim sr As New StreamReader(FilenameOpen, System.Text.Encoding.Default)
            Dim content As String = sr.ReadToEnd()
            sr.Close()

            Return content
        Else
            TraceUtils.WriteLine("Template File " + FilenameOpen + " not found.")
            Return Nothing
        End If
    End Function

#End Region 'EWS SERVICE TEMPLATES READ/UPLOAD - IDENTICAL IN SERVER AND CLIENT
End Class
