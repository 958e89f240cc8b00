' Stores the program's settings, reply templates and group list as contact items in the Contacts
' folder of the mailbox named by cSettings.EWSMail. All access goes through the Exchange client
' myServiceService, which each method creates through InitServiceMailbox when it is still Nothing.
' Each item is identified by a synthetic Email1Address: one fixed address for settings, one for
' groups, and one per template built from the template name. The payload sits in the item body,
' typed as HTML when written and read back as plain text. Paged searches of 100 items raise
' BgwInfo with the next offset and the total, and several methods rethrow service and HTTP errors
' as a plain Exception carrying only the message.
Imports System.DirectoryServices
Partial Public Class clsWebService

#Region "Service Access: Settings"
    Public Function Service_Settings_Read() As Boolean

        ' The client is created lazily, and every method here repeats this check, so any of them
        ' may be the first call.
        If myServiceService Is Nothing Then InitServiceMailbox()

        ' Targets the Contacts folder of the mailbox named by cSettings.EWSMail rather than the
        ' signed-in user's own folder, so all reads and writes in this class share that one
        ' folder.
        Dim mailbox As Independentsoft.Exchange.Mailbox = New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
        Dim defaultContactsFolder As Independentsoft.Exchange.StandardFolderId = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Contacts, mailbox)

        ' The settings live in a contact whose first e-mail address is this fixed identifier;
        ' Service_Settings_Create writes the same value, and the two must stay equal.
        Dim sSettingsIdentifierEmail As String = "_ci-oof-service@defaultdomain.com"

        Try

            Dim whereSummaryIsEqualToTestInOOF As New Independentsoft.Exchange.IsEqualTo(Independentsoft.Exchange.ContactPropertyPath.Email1Address, sSettingsIdentifierEmail)
            ' Unpaged search; each hit is fetched again by GetContact so that its body can be
            ' read.
            Dim defaultContactsItems As Independentsoft.Exchange.FindItemResponse = myServiceService.FindItem(defaultContactsFolder, Independentsoft.Exchange.ContactPropertyPath.AllPropertyPaths, whereSummaryIsEqualToTestInOOF)

            ' Non-contact items in the result are skipped. If several contacts match, each body is
            ' passed to xmlService_XmlToMainSettings in turn, so the last one processed is applied
            ' last.
            For i As Integer = 0 To defaultContactsItems.Items.Count - 1
                If TypeOf defaultContactsItems.Items(i) Is Independentsoft.Exchange.Contact Then
                    Dim NewContact As Independentsoft.Exchange.Contact = myServiceService.GetContact(defaultContactsItems.Items(i).ItemId)
                    Console.WriteLine("GivenName = " + NewContact.GivenName)
                    Console.WriteLine("Surname = " + NewContact.Surname)
                    Console.WriteLine("CompanyName = " + NewContact.CompanyName)
                    Console.WriteLine("BusinessAddress = " + NewContact.BusinessAddress)
                    Console.WriteLine("BusinessPhone = " + NewContact.BusinessPhone)
                    Console.WriteLine("Email1DisplayName = " + NewContact.Email1DisplayName)
                    Console.WriteLine("Email1Address = " + NewContact.Email1Address)
                    Console.WriteLine("----------------------------------------------------------------")

                    ' -> convert Body to Settings trough XML
                    xmlService_XmlToMainSettings(NewContact.BodyPlainText)

                End If
            Next

            ' The result reflects only whether the search returned items, non-contact items
            ' included; it does not report whether the XML conversion succeeded.
            If defaultContactsItems.Items.Count = 0 Then
                Return False
            Else
                Return True
            End If

        Catch serviceException As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " + serviceException.Message)
            Console.WriteLine("Error: " + serviceException.XmlMessage)
            ' Console.Read blocks until input arrives on the console before False is returned, and
            ' the HTTP error branch below does the same.
            Console.Read()
            Return False
        Catch httpException As System.Net.WebException
            Console.WriteLine("Error: " + httpException.Message)
            Console.Read()
            Return False
        End Try
    End Function

    Public Function Service_Settings_Create() As Boolean

        Try
            If myServiceService Is Nothing Then InitServiceMailbox()

            Dim mailbox As Independentsoft.Exchange.Mailbox = New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
            Dim defaultContactsFolder As Independentsoft.Exchange.StandardFolderId = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Contacts, mailbox)

            Dim SettingsIdentifierEmail As String = "_ci-oof-service@defaultdomain.com"
            ' Earlier settings entries are removed first by Service_Settings_Delete, and the paged
            ' loop below hard-deletes any contact that still matches, so a single new settings
            ' contact is left once CreateItem succeeds.
            Service_Settings_Delete(SettingsIdentifierEmail)

            Dim whereSummaryIsEqualToTestInOOF As New Independentsoft.Exchange.IsEqualTo(Independentsoft.Exchange.ContactPropertyPath.Email1Address, SettingsIdentifierEmail)

            Dim i As Integer = 0
            Do
                Dim defaultContactsItems As Independentsoft.Exchange.FindItemResponse = myServiceService.FindItem(defaultContactsFolder, Independentsoft.Exchange.AppointmentPropertyPath.AllPropertyPaths, whereSummaryIsEqualToTestInOOF, New Independentsoft.Exchange.IndexedPageView(i, Independentsoft.Exchange.IndexBasePoint.Beginning, 100))
                Dim iDeleted As Integer = 0
                For i2 As Integer = 0 To defaultContactsItems.Items.Count - 1
                    If TypeOf defaultContactsItems.Items(i2) Is Independentsoft.Exchange.Contact Then
                        myServiceService.DeleteItem(defaultContactsItems.Items(i2).ItemId, Independentsoft.Exchange.DeleteType.HardDelete)
                        iDeleted += 1
                    End If
                Next
                If defaultContactsItems.IndexedPagingOffset < defaultContactsItems.TotalItemsInView Then
                    ' Deleted items shift later matches forward, so the next start index is the
                    ' reported offset minus the number removed on this page.
                    i = defaultContactsItems.IndexedPagingOffset - iDeleted
                    RaiseEvent BgwInfo(defaultContactsItems.IndexedPagingOffset, defaultContactsItems.TotalItemsInView)
                Else
                    Exit Do
                End If
            Loop While True

            Dim BodyContent As String
            ' The XML is stored as the contact body and typed as HTML, while Service_Settings_Read
            ' takes it back through BodyPlainText.
            BodyContent = xmlService_MainSettingsToXml()

            Dim ServiceSettings As Independentsoft.Exchange.Contact = New Independentsoft.Exchange.Contact
            ' Address, subject and surname all hold the identifier, but the searches match on
            ' Email1Address only.
            ServiceSettings.Email1Address = SettingsIdentifierEmail
            ServiceSettings.Subject = SettingsIdentifierEmail
            ServiceSettings.Surname = SettingsIdentifierEmail
            ServiceSettings.FileAsMapping = Independentsoft.Exchange.FileAsMapping.FirstNameSpaceLastName
            ServiceSettings.Email1Type = "SMTP"

            ServiceSettings.Body = New Independentsoft.Exchange.Body(BodyContent)
            ServiceSettings.Body.Type = Independentsoft.Exchange.BodyType.HTML
            ' The returned item id is not kept; later lookups find the entry by its address.
            Dim NewItemId As Independentsoft.Exchange.ItemId = myServiceService.CreateItem(ServiceSettings, defaultContactsFolder)

            Return True

        Catch serviceException As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " + serviceException.Message)
            Console.WriteLine("Error: " + serviceException.XmlMessage)
            ' Rethrows as a plain Exception with only the message, so callers lose the exception
            ' type and XmlMessage.
            Throw New Exception(serviceException.Message.ToString)
        Catch httpException As System.Net.WebException
            Console.WriteLine("Error: " + httpException.Message)
            Throw New Exception(httpException.Message.ToString)
        End Try
    End Function

#End Region

#Region "Templates Read/Write"


    ''' <summary>
    ''' Replaces all template contacts with the .txt and .htm files of the template directory. It
    ''' returns True also when the directory is missing, after showing a warning, and returns False
    ''' on any exception.
    ''' </summary>
    Public Function Service_Template_Upload_All() As Boolean

        Try


            If DebugMode Then TraceUtils.WriteLine("UploadTemplates")

            Dim TemplatePath As String = String.Empty

            ' ToLower makes the check case-insensitive. A TemplateDir containing \Vorlagen, such
            ' as C:\Data\Vorlagen, is used as is; any other value, such as Templates, is appended
            ' to DBPath.
            If cSettings.TemplateDir.ToLower().IndexOf("\vorlagen") > -1 Then
                TemplatePath = cSettings.TemplateDir
            Else
                TemplatePath = DBPath & cSettings.TemplateDir
            End If


            If System.IO.Directory.Exists(TemplatePath) Then

                ' Existing templates are deleted only once the directory is known to exist, so a
                ' missing directory leaves the mailbox untouched.
                Service_Template_Delete_All()

                Dim myBaseDir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(TemplatePath)

                Dim myfiles() As System.IO.FileInfo
                myfiles = myBaseDir.GetFiles("*.txt")
                ' Diese FileInfo stellt kurz eine Datei dar. 
                Dim sNextTxtFile As System.IO.FileInfo
                Dim TemplateContent As String


                ' Die Schleife lässt alle Dateien auflisten, die auf .txt enden.
                For Each sNextTxtFile In myfiles

                    TemplateContent = OpenFile(sNextTxtFile.FullName)
                    Service_Template_Create(sNextTxtFile.Name, TemplateContent)
                Next


                ' On Windows the *.htm pattern also matches .html files, because a three-character
                ' extension in a search pattern matches longer extensions too.
                myfiles = myBaseDir.GetFiles("*.htm")
                For Each sNextTxtFile In myfiles
                    TemplateContent = OpenFile(sNextTxtFile.FullName)
                    Service_Template_Create(sNextTxtFile.Name, TemplateContent)
                Next
            Else
                MessageBox.Show("Templatepath not exist: " & TemplatePath, ReturnLanguageString("ErrorInfo"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return True

        Catch ex As Exception
            If DebugMode Then TraceUtils.WriteLine("ERROR Exception in Delete DEBUG-Files: " & ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the whole file with System.Text.Encoding.Default rather than a fixed encoding. A
    ''' missing file is traced and returns Nothing, which the caller then stores as the template
    ''' body.
    ''' </summary>
    Private Function OpenFile(ByVal FilenameOpen As String) As String

        If System.IO.File.Exists(FilenameOpen) Then

            Dim StreamReader1 As New System.IO.StreamReader(FilenameOpen, System.Text.Encoding.Default)
            Dim sContent As String = StreamReader1.ReadToEnd()
            StreamReader1.Close()

            Dim result As String = String.Empty

            result = sContent

            Return result
        Else
            TraceUtils.WriteLine("Template File " & FilenameOpen & " not found.")
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Adds one template entry. An existing entry of the same name is replaced.
    ''' </summary>
    Public Function Service_Template_Create(ByVal sTemplateName As String, content As String) As Boolean

        ' -----------------------------------------------------------------------------
        Try
            If myServiceService Is Nothing Then InitServiceMailbox()

            Dim mailbox As Independentsoft.Exchange.Mailbox = New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
            Dim defaultContactsFolder As Independentsoft.Exchange.StandardFolderId = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Contacts, mailbox)

            Dim Templatename2 As String = sTemplateName
            ' Only the part after the last backslash is kept, so C:\Vorlagen\away.txt becomes
            ' away.txt; a bare name is used unchanged.
            If sTemplateName.LastIndexOf("\") > -1 Then
                Templatename2 = sTemplateName.Substring(sTemplateName.LastIndexOf("\") + 1)
            End If

            ' Service_Template_Read and Service_Template_List_All rely on this identifier pattern,
            ' and so do the prefix filters of both delete methods; changing the prefix or the
            ' domain breaks all of them.
            Dim sSettingsIdentifierEmail As String = "_ci-oof-template_" & Templatename2 & "@defaultdomain.com"

            Dim whereSummaryIsEqualToTestInOOF As New Independentsoft.Exchange.IsEqualTo(Independentsoft.Exchange.ContactPropertyPath.Email1Address, sSettingsIdentifierEmail)
            Dim i As Integer = 0
            ' This paged loop only walks the matches and raises BgwInfo with the next offset and
            ' the total; the found items are not changed.
            Do
                Dim defaultContactsItems As Independentsoft.Exchange.FindItemResponse = myServiceService.FindItem(defaultContactsFolder, Independentsoft.Exchange.AppointmentPropertyPath.AllPropertyPaths, whereSummaryIsEqualToTestInOOF, New Independentsoft.Exchange.IndexedPageView(i, Independentsoft.Exchange.IndexBasePoint.Beginning, 100))
                For i2 As Integer = 0 To defaultContactsItems.Items.Count - 1
                    If TypeOf defaultContactsItems.Items(i2) Is Independentsoft.Exchange.Contact Then
                    End If
                Next

                If defaultContactsItems.IndexedPagingOffset < defaultContactsItems.TotalItemsInView Then
                    i = defaultContactsItems.IndexedPagingOffset
                    RaiseEvent BgwInfo(defaultContactsItems.IndexedPagingOffset, defaultContactsItems.TotalItemsInView)
                Else
                    Exit Do
                End If
            Loop While True


            ' A new contact is always created, holding the content as an HTML-typed body under the
            ' identifier.
            Dim ServiceSettings As Independentsoft.Exchange.Contact = New Independentsoft.Exchange.Contact
            ServiceSettings.Email1Address = sSettingsIdentifierEmail
            ServiceSettings.Subject = sSettingsIdentifierEmail
            ServiceSettings.Surname = sSettingsIdentifierEmail
            ServiceSettings.FileAsMapping = Independentsoft.Exchange.FileAsMapping.FirstNameSpaceLastName
            ServiceSettings.Email1Type = "SMTP"

            ServiceSettings.Body = New Independentsoft.Exchange.Body(content)
            ServiceSettings.Body.Type = Independentsoft.Exchange.BodyType.HTML

            Dim NewItemId As Independentsoft.Exchange.ItemId = myServiceService.CreateItem(ServiceSettings, defaultContactsFolder)

            Return True

        Catch ServiceException As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " + ServiceException.Message)
            Console.WriteLine("Error: " + ServiceException.XmlMessage)
            ' Exception types other than these two are not caught here and reach the caller
            ' unchanged.
            Throw New Exception(ServiceException.Message.ToString)
        Catch httpException As System.Net.WebException
            Console.WriteLine("Error: " + httpException.Message)
            Throw New Exception(httpException.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Returns the plain-text body of the first matching template. It returns Nothing when no entry
    ''' matches; service and HTTP errors are rethrown.
    ''' </summary>
    Public Function Service_Template_Read(ByVal sTemplateName As String) As String

        ' -----------------------------------------------------------------------------
        Dim ReadFields As String
        ' Client setup and name handling run outside the Try, so their errors propagate unwrapped;
        ' a Nothing template name fails at LastIndexOf.
        If myServiceService Is Nothing Then InitServiceMailbox()

        Dim mailbox As Independentsoft.Exchange.Mailbox = New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
        Dim defaultContactsFolder As Independentsoft.Exchange.StandardFolderId = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Contacts, mailbox)
        Dim Templatename2 As String = sTemplateName
        If sTemplateName.LastIndexOf("\") > -1 Then
            Templatename2 = sTemplateName.Substring(sTemplateName.LastIndexOf("\") + 1)
        End If

        ' Uses the same identifier rule as Service_Template_Create, so a full path and a bare file
        ' name read the same entry.
        Dim sSettingsIdentifierEmail As String = "_ci-oof-template_" & Templatename2 & "@defaultdomain.com"

        Try

            Dim whereSummaryIsEqualToTestInOOF As New Independentsoft.Exchange.IsEqualTo(Independentsoft.Exchange.ContactPropertyPath.Email1Address, sSettingsIdentifierEmail)
            Dim defaultContactsItems As Independentsoft.Exchange.FindItemResponse = myServiceService.FindItem(defaultContactsFolder, Independentsoft.Exchange.ContactPropertyPath.AllPropertyPaths, whereSummaryIsEqualToTestInOOF)

            For i As Integer = 0 To defaultContactsItems.Items.Count - 1
                If TypeOf defaultContactsItems.Items(i) Is Independentsoft.Exchange.Contact Then
                    Dim NewContact As Independentsoft.Exchange.Contact = myServiceService.GetContact(defaultContactsItems.Items(i).ItemId)

                    ' Only the first contact found is read. ReadFields stays Nothing when there is
                    ' none, and that is the value returned.
                    ReadFields = NewContact.BodyPlainText
                    Exit For
                End If
            Next

        Catch serviceException As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " + serviceException.Message)
            Console.WriteLine("Error: " + serviceException.XmlMessage)
            Throw New Exception(serviceException.Message.ToString)
        Catch httpException As System.Net.WebException
            Console.WriteLine("Error: " + httpException.Message)
            Throw New Exception(httpException.Message.ToString)
        End Try

        Return ReadFields
    End Function

    ''' <summary>
    ''' Hard-deletes every template contact whose address starts with the identifier built from
    ''' tName, ignoring case, and returns True if at least one was removed.
    ''' </summary>
    Public Function Service_Template_Delete_Single(ByVal tName As String) As Boolean

        Dim result As Boolean = False

        Dim ResponseItems As Independentsoft.Exchange.Response

        Try

            If myServiceService Is Nothing Then InitServiceMailbox()
            Dim mailbox As Independentsoft.Exchange.Mailbox = New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
            Dim WorkingDefaultContactsFolder As Independentsoft.Exchange.StandardFolderId = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Contacts, mailbox)

            ' Unlike Create and Read, tName is used without stripping a path, so a name such as
            ' C:\Vorlagen\away.txt matches no stored entry. Because the test is a prefix test, it
            ' also catches longer addresses that begin with the full identifier.
            Dim filter As New Independentsoft.Exchange.Contains(Independentsoft.Exchange.ContactPropertyPath.Email1Address, "_ci-oof-template_" & tName & "@defaultdomain.com", Independentsoft.Exchange.ContainmentMode.Prefixed, Independentsoft.Exchange.ContainmentComparison.IgnoreCase)

            If DebugMode Then TraceUtils.WriteLine("ServiceAppointmentTemplatesDeleteSingle")


            Dim i As Integer = 0
            Do
                Dim TemplateItems As Independentsoft.Exchange.FindItemResponse = myServiceService.FindItem(WorkingDefaultContactsFolder, Independentsoft.Exchange.AppointmentPropertyPath.AllPropertyPaths, filter, New Independentsoft.Exchange.IndexedPageView(i, Independentsoft.Exchange.IndexBasePoint.Beginning, 100))
                Dim iDeleted As Integer = 0
                For i2 As Integer = 0 To TemplateItems.Items.Count - 1
                    If TypeOf TemplateItems.Items(i2) Is Independentsoft.Exchange.Contact Then

                        ResponseItems = myServiceService.DeleteItem(TemplateItems.Items(i2).ItemId, Independentsoft.Exchange.DeleteType.HardDelete)
                        result = True
                        iDeleted += 1
                    End If
                Next

                If TemplateItems.IndexedPagingOffset < TemplateItems.TotalItemsInView Then
                    ' Matches are deleted as they are found, so the next start index is reduced by
                    ' the count removed on this page.
                    i = TemplateItems.IndexedPagingOffset - iDeleted
                    RaiseEvent BgwInfo(TemplateItems.IndexedPagingOffset, TemplateItems.TotalItemsInView)
                Else
                    Exit Do
                End If
            Loop While True

        Catch serviceException As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " + serviceException.Message)
            Console.WriteLine("Error: " + serviceException.XmlMessage)
            Throw New Exception(serviceException.Message.ToString)
        Catch ex As Exception
            ' Any other exception, HTTP errors included, is rewrapped with only its message.
            Throw New Exception(ex.Message.ToString)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' HardDelete removes the items without moving them to Deleted Items.
    ''' </summary>
    Private Sub Service_Template_Delete_All()
        ' -----------------------------------------------------------------------------
        ' Description : deletes all template entries in the selected mailbox
        ' -----------------------------------------------------------------------------
        Dim ResponseItems As Independentsoft.Exchange.Response

        Try
            If myServiceService Is Nothing Then InitServiceMailbox()
            Dim mailbox As Independentsoft.Exchange.Mailbox = New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
            Dim WorkingDefaultContactsFolder As Independentsoft.Exchange.StandardFolderId = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Contacts, mailbox)

            ' The bare prefix, compared ignoring case, selects every template contact whatever its
            ' name. The settings and groups contacts use other addresses and are left alone.
            Dim filter As New Independentsoft.Exchange.Contains(Independentsoft.Exchange.ContactPropertyPath.Email1Address, "_ci-oof-template_", Independentsoft.Exchange.ContainmentMode.Prefixed, Independentsoft.Exchange.ContainmentComparison.IgnoreCase)

            If DebugMode Then TraceUtils.WriteLine("ServiceAppointmentTemplatesDeleteAll")
            Dim i As Integer = 0
            Do
                Dim TemplateItems As Independentsoft.Exchange.FindItemResponse = myServiceService.FindItem(WorkingDefaultContactsFolder, Independentsoft.Exchange.AppointmentPropertyPath.AllPropertyPaths, filter, New Independentsoft.Exchange.IndexedPageView(i, Independentsoft.Exchange.IndexBasePoint.Beginning, 100))
                Dim iDeleted As Integer = 0
                For i2 As Integer = 0 To TemplateItems.Items.Count - 1
                    If TypeOf TemplateItems.Items(i2) Is Independentsoft.Exchange.Contact Then
                        ResponseItems = myServiceService.DeleteItem(TemplateItems.Items(i2).ItemId, Independentsoft.Exchange.DeleteType.HardDelete)
                        iDeleted += 1
                    End If
                Next

                ' Paging uses 100 items per view. Matches found are deleted, so the next offset is
                ' reduced by the number removed: with 250 matches every view starts at 0, BgwInfo
                ' reports (100, 250) and then (100, 150), and the loop ends with the last 50.
                If TemplateItems.IndexedPagingOffset < TemplateItems.TotalItemsInView Then
                    i = TemplateItems.IndexedPagingOffset - iDeleted
                    RaiseEvent BgwInfo(TemplateItems.IndexedPagingOffset, TemplateItems.TotalItemsInView)
                Else
                    Exit Do
                End If
            Loop While True

        Catch serviceException As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " + serviceException.Message)
            Console.WriteLine("Error: " + serviceException.XmlMessage)
            Throw New Exception(serviceException.Message.ToString)

        Catch ex As Exception
            Throw New Exception(ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the names of all template contacts, taken from their display names.
    ''' </summary>
    Public Function Service_Template_List_All() As List(Of String)

        Dim Liste As New List(Of String)
        ' -----------------------------------------------------------------------------
        Try

            If myServiceService Is Nothing Then InitServiceMailbox()
            Dim mailbox As Independentsoft.Exchange.Mailbox = New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
            Dim WorkingDefaultContactsFolder As Independentsoft.Exchange.StandardFolderId = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Contacts, mailbox)
            Dim filter As New Independentsoft.Exchange.Contains(Independentsoft.Exchange.ContactPropertyPath.Email1Address, "_ci-oof-template_", Independentsoft.Exchange.ContainmentMode.Prefixed, Independentsoft.Exchange.ContainmentComparison.IgnoreCase)

            If DebugMode Then TraceUtils.WriteLine("ServiceAppointmentDeleteTemplates")

            Dim i As Integer = 0
            Do
                Dim TemplateItems As Independentsoft.Exchange.FindItemResponse = myServiceService.FindItem(WorkingDefaultContactsFolder, Independentsoft.Exchange.AppointmentPropertyPath.AllPropertyPaths, filter, New Independentsoft.Exchange.IndexedPageView(i, Independentsoft.Exchange.IndexBasePoint.Beginning, 100))
                For i2 As Integer = 0 To TemplateItems.Items.Count - 1
                    If TypeOf TemplateItems.Items(i2) Is Independentsoft.Exchange.Contact Then

                        Dim Name As String = TemplateItems.Items(i2).DisplayName
                        Name = Name.Replace("_ci-oof-template_", "").Replace("@defaultdomain.com", "")
                        Liste.Add(Name)

                    End If
                Next

                If TemplateItems.IndexedPagingOffset < TemplateItems.TotalItemsInView Then
                    ' Nothing is deleted here, so the offset is used as is. With 250 matches the
                    ' views start at 0, 100 and 200, BgwInfo reports (100, 250) and then (200,
                    ' 250), and the third page ends the loop.
                    i = TemplateItems.IndexedPagingOffset
                    RaiseEvent BgwInfo(TemplateItems.IndexedPagingOffset, TemplateItems.TotalItemsInView)
                Else
                    Exit Do
                End If
            Loop While True

            Return Liste

        Catch serviceException As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " + serviceException.Message)
            Console.WriteLine("Error: " + serviceException.XmlMessage)
            Throw New Exception(serviceException.Message.ToString)
        Catch ex As Exception
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function

#End Region

#Region "Service Access: Groups"
    ''' <summary>
    ''' Deletes the groups entry and writes the given list. On an exception it traces and falls
    ''' through, and the Boolean result then defaults to False.
    ''' </summary>
    Public Function UploadGroups(ByVal groups As List(Of GroupInfo)) As Boolean
        Try
            If DebugMode Then TraceUtils.WriteLine("UploadTemplates")
            ' Service_Group_Create deletes again before it creates, so the entry is removed twice
            ' per upload.
            Service_Group_Delete()
            Return Service_Group_Create(groups)

        Catch ex As Exception
            If DebugMode Then TraceUtils.WriteLine("ERROR Exception in Delete DEBUG-Files: " & ex.ToString)
        End Try
    End Function

    Public Function Service_Group_Create(ByVal groups As List(Of GroupInfo)) As Boolean

        Try
            ' A failed delete returns False at once, so no new groups contact is written while an
            ' old entry may still exist.
            Service_Group_Delete()
        Catch Ex As Exception
            Return False
        End Try

        Try
            If myServiceService Is Nothing Then InitServiceMailbox()

            Dim mailbox As Independentsoft.Exchange.Mailbox = New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
            Dim defaultContactsFolder As Independentsoft.Exchange.StandardFolderId = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Contacts, mailbox)

            ' Fixed identifier of the single groups contact.
            Dim sSettingsIdentifierEmail As String = "_ci-oof-groups@defaultdomain.com"


            Dim whereSummaryIsEqualToTestInOOF As New Independentsoft.Exchange.IsEqualTo(Independentsoft.Exchange.ContactPropertyPath.Email1Address, sSettingsIdentifierEmail)


            Dim i As Integer = 0
            Do
                Dim defaultContactsItems As Independentsoft.Exchange.FindItemResponse = myServiceService.FindItem(defaultContactsFolder, Independentsoft.Exchange.AppointmentPropertyPath.AllPropertyPaths, whereSummaryIsEqualToTestInOOF, New Independentsoft.Exchange.IndexedPageView(i, Independentsoft.Exchange.IndexBasePoint.Beginning, 100))
                For i2 As Integer = 0 To defaultContactsItems.Items.Count - 1
                    If TypeOf defaultContactsItems.Items(i2) Is Independentsoft.Exchange.Contact Then
                    End If
                Next

                If defaultContactsItems.IndexedPagingOffset < defaultContactsItems.TotalItemsInView Then
                    i = defaultContactsItems.IndexedPagingOffset
                    RaiseEvent BgwInfo(defaultContactsItems.IndexedPagingOffset, defaultContactsItems.TotalItemsInView)
                Else
                    Exit Do
                End If
            Loop While True


            Dim ServiceSettings As Independentsoft.Exchange.Contact = New Independentsoft.Exchange.Contact
            ServiceSettings.Email1Address = sSettingsIdentifierEmail
            ServiceSettings.Subject = sSettingsIdentifierEmail
            ServiceSettings.Surname = sSettingsIdentifierEmail
            ServiceSettings.FileAsMapping = Independentsoft.Exchange.FileAsMapping.FirstNameSpaceLastName
            ServiceSettings.Email1Type = "SMTP"


            Try
                For i2 As Integer = 0 To groups.Count - 1
                    ' Template references are cut to the file name, matching the names stored by
                    ' Service_Template_Create, and this changes the GroupInfo objects in the
                    ' caller's list. A Nothing OOFTemplate throws here; the empty Catch then skips
                    ' the remaining groups and the XML is still built.
                    If groups(i2).OOFTemplate.Contains("\") Then
                        groups(i2).OOFTemplate = groups(i2).OOFTemplate.Substring(groups(i2).OOFTemplate.LastIndexOf("\") + 1)
                    End If
                Next
            Catch ex As Exception
                ' when group serializer failes, it's not interessting.
            End Try

            ' The adjusted list is serialized by xmlService_GroupsToXml and stored as an
            ' HTML-typed body, like the settings contact.
            Dim BodyContent As String = xmlService_GroupsToXml(groups)

            ServiceSettings.Body = New Independentsoft.Exchange.Body(BodyContent)
            ServiceSettings.Body.Type = Independentsoft.Exchange.BodyType.HTML


            Dim NewItemId As Independentsoft.Exchange.ItemId = myServiceService.CreateItem(ServiceSettings, defaultContactsFolder)

            Return True

        Catch serviceException As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " + serviceException.Message)
            Console.WriteLine("Error: " + serviceException.XmlMessage)
            Throw New Exception(serviceException.Message.ToString)
        Catch httpException As System.Net.WebException
            Console.WriteLine("Error: " + httpException.Message)
            Throw New Exception(httpException.Message.ToString)
        End Try
    End Function

#End Region
End Class
