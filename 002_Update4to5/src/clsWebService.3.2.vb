' Keeps out-of-office data as contacts in the Contacts folder of the mailbox named by
' cSettings.EWSMail, using Exchange Web Services calls through the Independentsoft library. Each
' record is one contact marked by a fixed Email1Address: one contact per template, built from a
' prefix and the template's file name, plus one contact for the groups table and one for the users
' table, whose bodies hold XML from the xmlService_ conversion functions. Every method opens the
' shared myServiceService connection on first use, then finds matching contacts with FindItem. The
' paged searches raise BgwInfo while more pages remain. The writers delete old copies before
' creating the new contact, and service errors are printed to the console and rethrown as a plain
' Exception that carries only the message.
Imports System.Net
Imports System.Xml.Serialization

Imports Independentsoft.Exchange
Imports System.Data.SqlClient

Partial Public Class clsWebService

#Region " Contacts Table "
    ''' <summary>
    ''' Replaces the template record for one file name. It deletes every contact whose Email1Address
    ''' equals the template marker, then creates a new contact that holds content as an HTML body.
    ''' It returns True on success and has no False path, because errors are rethrown.
    ''' </summary>
    Public Function Service_Template_Create(ByVal sTemplateName As String, ByVal content As String) As Boolean

        Try

            ' myServiceService is shared by all these methods and is opened on first use, so each
            ' method repeats this check before it touches the mailbox.
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            ' Get Contacts Folder
            Dim sMailbox As New Mailbox(cSettings.EWSMail)

            ' The folder id ties Contacts to the configured mailbox, so the searches, the deletes
            ' and CreateItem all work on that mailbox's Contacts folder.
            Dim folderId As New StandardFolderId(StandardFolder.Contacts, sMailbox)

            Dim stemplate_Filename As String = sTemplateName
            ' Only the part after the last backslash is kept, so a full path and a bare file name
            ' map to the same record. For example, C:\oof\away.htm becomes away.htm, and a name
            ' without a backslash is used unchanged.
            If sTemplateName.LastIndexOf("\") > -1 Then
                stemplate_Filename = sTemplateName.Substring(sTemplateName.LastIndexOf("\") + 1)
            End If
            ' This marker is the lookup key. Service_Template_Read builds it the same way, while
            ' Service_Template_Delete_Single takes its name as given and strips no path.
            Dim sTemplateMail As String = "_ci-oof-template_" & stemplate_Filename & "@defaultdomain.com"

            ' IsEqualTo matches the whole address exactly, so only this template's contacts are
            ' removed and other templates that share the prefix are untouched.
            Dim condition_sub_del As New IsEqualTo(ContactPropertyPath.Email1Address, sTemplateMail)
            Dim offset As Integer = 0
            Dim contact As Contact
            Do
                Dim view As New IndexedPageView(offset, IndexBasePoint.Beginning, 100)
                Dim find_app As FindItemResponse = myServiceService.FindItem(folderId, AppointmentPropertyPath.AllPropertyPaths, condition_sub_del, view)
                Dim iDeleted As Integer = 0
                For i As Integer = 0 To find_app.Items.Count - 1
                    ' TryCast turns results that are not contacts into Nothing, so only Contact
                    ' items are deleted and counted in iDeleted, which later pulls the next offset
                    ' back.
                    contact = TryCast(find_app.Items(i), Contact)
                    If contact IsNot Nothing Then
                        ' HardDelete removes the item permanently instead of moving it to Deleted
                        ' Items.
                        myServiceService.DeleteItem(contact.ItemId, DeleteType.HardDelete)
                        iDeleted += 1
                    End If
                Next

                ' Each request fetches up to 100 items starting at offset, and the loop stops once
                ' the returned offset reaches the total. Matches found are deleted, so the next
                ' offset is reduced by the number removed. With 250 matches, every page starts at
                ' 0, and BgwInfo reports 100/250 and 100/150. A single page raises no
                ' progress event.
                If find_app.IndexedPagingOffset >= find_app.TotalItemsInView Then
                    Exit Do
                Else
                    offset = find_app.IndexedPagingOffset - iDeleted
                    RaiseEvent BgwInfo(find_app.IndexedPagingOffset, find_app.TotalItemsInView)
                End If
            Loop
            ' The new contact uses the marker as its address, subject and surname, so the equality
            ' searches here and in Service_Template_Read find it again.
            contact = New Contact
            contact.Email1Address = sTemplateMail
            contact.Subject = sTemplateMail
            contact.Surname = sTemplateMail
            contact.FileAsMapping = FileAsMapping.CompanyLastSpaceFirst
            contact.Email1Type = "SMTP"

            contact.Body = New Independentsoft.Exchange.Body(content)
            contact.Body.Type = BodyType.HTML

            myServiceService.CreateItem(contact, folderId)
            Return True

        Catch ex As ServiceRequestException
            Console.WriteLine("Error: " + ex.Message)
            Console.WriteLine("Error: " + ex.XmlMessage)
            ' Only the message goes into the new Exception; the XML detail is printed but not
            ' carried. Exceptions of any other type pass through unwrapped.
            Throw New Exception(ex.Message.ToString)
        Catch ex1 As WebException
            Console.WriteLine("Error: " + ex1.Message)
            Throw New Exception(ex1.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Looks up the template contact by the marker that Service_Template_Create builds from the
    ''' file-name part of sTemplateName, then returns that contact's body text.
    ''' </summary>
    Public Function Service_Template_Read(ByVal sTemplateName As String) As String

        ' Mailbox setup runs outside the Try, so a failure here is neither printed nor wrapped.
        If myServiceService Is Nothing Then
            InitServiceMailbox()
        End If
        ' Get Contacts Folder
        Dim sMailbox As New Mailbox(cSettings.EWSMail)

        Dim folderId As New StandardFolderId(StandardFolder.Contacts, sMailbox)

        Dim stemplate_Filename As String = sTemplateName
        If sTemplateName.LastIndexOf("\") > -1 Then
            stemplate_Filename = sTemplateName.Substring(sTemplateName.LastIndexOf("\") + 1)
        End If
        Dim sLookupMAil As String = "_ci-oof-template_" & stemplate_Filename & "@defaultdomain.com"
        Try
            Dim IsEqualToCondition As New IsEqualTo(ContactPropertyPath.Email1Address, sLookupMAil)

            ' This search names StandardFolder.Contacts directly and passes no page view, unlike
            ' the paged loops in the create and delete methods.
            Dim response As FindItemResponse = myServiceService.FindItem(StandardFolder.Contacts, ContactPropertyPath.AllPropertyPaths, IsEqualToCondition)

            For i = 0 To response.Items.Count - 1

                If TypeOf response.Items(i) Is Contact Then
                    ' The found item is fetched again by its ItemId through GetContact before its
                    ' body is read.
                    Dim contact As Contact = myServiceService.GetContact(response.Items(i).ItemId)
                    ' Returns the plain-text body of the first matching contact, although Create
                    ' stores the content as an HTML body. With no match the function returns
                    ' Nothing; a ServiceRequestException or WebException is logged and rethrown.
                    Return contact.BodyPlainText
                End If
            Next
        Catch ex2 As ServiceRequestException
            Console.WriteLine("Error: " + ex2.Message)
            Console.WriteLine("Error: " + ex2.XmlMessage)
            Throw New Exception(ex2.Message.ToString)
        Catch ex1 As WebException
            Console.WriteLine("Error: " + ex1.Message)
            Throw New Exception(ex1.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Removes the template contacts for tName. It returns True if at least one Contact was deleted
    ''' and False if none matched. tName is used as given, so a value that still includes a folder
    ''' path will not match records made from the bare file name.
    ''' </summary>
    Public Function Service_Template_Delete_Single(ByVal tName As String) As Boolean

        Dim bres As Boolean = False

        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            ' Get Contacts Folder
            Dim sMailbox As New Mailbox(cSettings.EWSMail)
            Dim folderId As New StandardFolderId(StandardFolder.Contacts, sMailbox)

            ' This is a case-insensitive prefix match on the full marker. Besides the exact
            ' address, any Email1Address that starts with the marker also matches, such as one
            ' with extra characters after the domain suffix.
            Dim condition_sub_del As New Contains(ContactPropertyPath.Email1Address, "_ci-oof-template_" & tName & "@defaultdomain.com", ContainmentMode.Prefixed, ContainmentComparison.IgnoreCase)

            If DebugMode Then : TraceUtils.WriteLine("ServiceAppointmentTemplatesDeleteSingle") : End If

            Dim offset As Integer = 0
            Do
                Dim view As New IndexedPageView(offset, IndexBasePoint.Beginning, 100)
                Dim find_del_app As FindItemResponse = myServiceService.FindItem(folderId, AppointmentPropertyPath.AllPropertyPaths, condition_sub_del, view)
                Dim iDeleted As Integer = 0
                For i As Integer = 0 To find_del_app.Items.Count - 1
                    If TypeOf find_del_app.Items(i) Is Contact Then
                        myServiceService.DeleteItem(find_del_app.Items(i).ItemId, DeleteType.HardDelete)
                        ' bres becomes True on the first deletion and is never reset, so it
                        ' reports whether anything was removed on any page.
                        bres = True
                        iDeleted += 1
                    End If

                Next

                If find_del_app.IndexedPagingOffset >= find_del_app.TotalItemsInView Then
                    Exit Do
                Else
                    ' Deleted items drop out of the view, so the offset is pulled back by
                    ' iDeleted. For example, if a page deletes 100 items and the server returns
                    ' offset 100, the next search starts at 0 again.
                    offset = find_del_app.IndexedPagingOffset - iDeleted
                    RaiseEvent BgwInfo(find_del_app.IndexedPagingOffset, find_del_app.TotalItemsInView)
                End If
            Loop
        Catch ex As ServiceRequestException

            Console.WriteLine("Error: " + ex.Message)
            Console.WriteLine("Error: " + ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex1 As Exception

            ' Any other failure, including a WebException, is rethrown as a plain Exception with
            ' only its message and nothing printed to the console.
            Throw New Exception(ex1.Message.ToString)
        End Try
        Return bres
    End Function
    ''' <summary>
    ''' Hard-deletes every contact whose Email1Address starts with the template prefix, ignoring
    ''' case. The groups and users markers start with a different prefix, so those two records are
    ''' not touched.
    ''' </summary>
    Private Sub Service_Template_Delete_All()

        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            ' Get Contacts Folder
            Dim sMailbox As New Mailbox(cSettings.EWSMail)
            Dim folderId As New StandardFolderId(StandardFolder.Contacts, sMailbox)

            Dim condition_sub_del As New Contains(ContactPropertyPath.Email1Address, "_ci-oof-template_", ContainmentMode.Prefixed, ContainmentComparison.IgnoreCase)

            If DebugMode Then : TraceUtils.WriteLine("ServiceAppointmentTemplatesDeleteAll") : End If

            Dim offset As Integer = 0
            Do
                Dim view As New IndexedPageView(offset, IndexBasePoint.Beginning, 100)
                Dim find_del_app As FindItemResponse = myServiceService.FindItem(folderId, AppointmentPropertyPath.AllPropertyPaths, condition_sub_del, view)
                Dim iDeleted As Integer = 0
                For i As Integer = 0 To find_del_app.Items.Count - 1
                    If TypeOf find_del_app.Items(i) Is Contact Then

                        myServiceService.DeleteItem(find_del_app.Items(i).ItemId, DeleteType.HardDelete)
                        iDeleted += 1

                    End If

                Next

                If find_del_app.IndexedPagingOffset >= find_del_app.TotalItemsInView Then
                    Exit Do
                Else
                    ' This is the same pull-back as in Service_Template_Delete_Single: the offset
                    ' drops by the number of deletions made on this page.
                    offset = find_del_app.IndexedPagingOffset - iDeleted
                    RaiseEvent BgwInfo(find_del_app.IndexedPagingOffset, find_del_app.TotalItemsInView)
                End If
            Loop
        Catch ex As ServiceRequestException
            Console.WriteLine("Error: " + ex.Message)
            Console.WriteLine("Error: " + ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex1 As Exception
            Throw New Exception(ex1.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the names of all stored templates, gathered across pages. Nothing is deleted here,
    ''' and the method returns an empty list when no contact matches.
    ''' </summary>
    Public Function Service_Template_List_All() As List(Of String)
        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            ' Get Contacts Folder
            Dim sMailbox As New Mailbox(cSettings.EWSMail)
            Dim folderId As New StandardFolderId(StandardFolder.Contacts, sMailbox)

            ' This uses the same case-insensitive prefix search as Service_Template_Delete_All, so
            ' the names listed come from the same contacts that method would remove.
            Dim condition_sub_del As New Contains(ContactPropertyPath.Email1Address, "_ci-oof-template_", ContainmentMode.Prefixed, ContainmentComparison.IgnoreCase)

            If DebugMode Then : TraceUtils.WriteLine("ServiceAppointmentDeleteTemplates") : End If

            Dim list_OOF As New List(Of String)
            Dim offset As Integer = 0
            Do
                Dim view As New IndexedPageView(offset, IndexBasePoint.Beginning, 100)
                Dim find_del_app As FindItemResponse = myServiceService.FindItem(folderId, AppointmentPropertyPath.AllPropertyPaths, condition_sub_del, view)
                For i As Integer = 0 To find_del_app.Items.Count - 1
                    If TypeOf find_del_app.Items(i) Is Contact Then
                        ' The name is taken from DisplayName, not from Email1Address.
                        Dim s As String = find_del_app.Items(i).DisplayName
                        ' Replace removes every occurrence of the prefix and the suffix and is
                        ' case-sensitive. A display name made of the prefix, away.htm and the
                        ' domain suffix gives away.htm, while a prefix written in different case
                        ' stays in the result.
                        s = s.Replace("_ci-oof-template_", "").Replace("@defaultdomain.com", "")

                        list_OOF.Add(s)
                    End If

                Next

                If find_del_app.IndexedPagingOffset >= find_del_app.TotalItemsInView Then
                    Exit Do
                Else
                    ' Nothing is deleted on this path, so the next page starts at the offset the
                    ' server returned. With 250 templates, BgwInfo receives 100/250 and then
                    ' 200/250, and the third page of 50 ends the loop.
                    offset = find_del_app.IndexedPagingOffset
                    RaiseEvent BgwInfo(find_del_app.IndexedPagingOffset, find_del_app.TotalItemsInView)
                End If
            Loop

            Return list_OOF
        Catch ex As ServiceRequestException
            Console.WriteLine("Error: " + ex.Message)
            Console.WriteLine("Error: " + ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex1 As Exception
            Throw New Exception(ex1.Message.ToString)
        End Try
    End Function

#End Region

#Region "Group Table"
    ''' <summary>
    ''' Saves groups as the single groups-table contact and returns Service_Group_Create's result.
    ''' </summary>
    Public Function UploadGroups(ByVal groups As List(Of GroupInfo)) As Boolean
        Try
            If DebugMode Then : TraceUtils.WriteLine("UploadTemplates") : End If
            ' Runs delete then create, and Service_Group_Create deletes again before writing.
            ' Failures are traced only in DebugMode and reach the caller as False.
            Service_Group_Delete()
            Return Service_Group_Create(groups)
        Catch ex As Exception

            If DebugMode Then : TraceUtils.WriteLine("ERROR Exception in Delete DEBUG-Files: " & ex.ToString) : End If
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Deletes the existing groups contact, then writes groups as XML into a new contact. It
    ''' returns False only when that first delete fails; later service or web errors are rethrown.
    ''' </summary>
    Public Function Service_Group_Create(ByVal groups As List(Of GroupInfo)) As Boolean

        Try
            ' Service_Group_Delete rethrows every error as a plain Exception, and the Catch here
            ' turns that into a False result before anything is written.
            Service_Group_Delete()
        Catch ex As Exception
            Return False
        End Try
        Try


            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            ' Get Contacts Folder
            Dim sMailbox As New Mailbox(cSettings.EWSMail)

            Dim folderId As New StandardFolderId(StandardFolder.Contacts, sMailbox)

            ' One fixed marker holds the whole table, so there is a single record for all groups
            ' rather than one per group.
            Dim sGroups_Mail As String = "_ci-oof-groups@defaultdomain.com"

            Dim condition_sub_del As New IsEqualTo(ContactPropertyPath.Email1Address, sGroups_Mail)
            Dim offset As Integer = 0
            Dim contact As Contact
            ' This loop only pages through matches and raises BgwInfo. The deletion has already
            ' happened in Service_Group_Delete.
            Do
                Dim view As New IndexedPageView(offset, IndexBasePoint.Beginning, 100)
                Dim find_app As FindItemResponse = myServiceService.FindItem(folderId, AppointmentPropertyPath.AllPropertyPaths, condition_sub_del, view)
                For i As Integer = 0 To find_app.Items.Count - 1
                    contact = TryCast(find_app.Items(i), Contact)

                Next

                If find_app.IndexedPagingOffset >= find_app.TotalItemsInView Then
                    Exit Do
                Else
                    offset = find_app.IndexedPagingOffset
                    RaiseEvent BgwInfo(find_app.IndexedPagingOffset, find_app.TotalItemsInView)
                End If
            Loop
            contact = New Contact
            contact.Email1Address = sGroups_Mail
            contact.Subject = sGroups_Mail
            contact.Surname = sGroups_Mail
            contact.FileAsMapping = FileAsMapping.CompanyLastSpaceFirst
            contact.Email1Type = "SMTP"
            Try
                ' Each OOFTemplate is cut to the part after its last backslash and written back
                ' into groups(i), which matches the file-name keys that Service_Template_Create
                ' stores. For example, C:\oof\away.htm becomes away.htm. If a step throws, such as
                ' when OOFTemplate is Nothing, the empty Catch ends the loop, the remaining
                ' entries keep their paths, and the save still continues.
                For i As Integer = 0 To groups.Count - 1
                    If groups(i).OOFTemplate.Contains("\") Then groups(i).OOFTemplate = groups(i).OOFTemplate.Substring(groups(i).OOFTemplate.LastIndexOf("\") + 1)
                Next
            Catch ex As Exception

            End Try


            ' The XML text from xmlService_GroupsToXml becomes the body, and
            ' Service_Group_Read_All parses it back with xmlService_XmlToGroups.
            Dim sBody As String = xmlService_GroupsToXml(groups)
            contact.Body = New Independentsoft.Exchange.Body(sBody)
            contact.Body.Type = BodyType.HTML

            myServiceService.CreateItem(contact, folderId)
            Return True
        Catch ex As ServiceRequestException
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex1 As WebException
            Console.WriteLine("Error: " & ex1.Message)
            Throw New Exception(ex1.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Reads the groups table back from its contact. Setup runs outside the Try, so failures there
    ''' surface without console output.
    ''' </summary>
    Public Function Service_Group_Read_All() As List(Of GroupInfo)
        If myServiceService Is Nothing Then
            InitServiceMailbox()
        End If
        ' Get Contacts Folder
        Dim sMailbox As New Mailbox(cSettings.EWSMail)
        Dim folderId As New StandardFolderId(StandardFolder.Contacts, sMailbox)
        Dim list As New List(Of GroupInfo)
        Dim sLookupMAil As String = "_ci-oof-groups@defaultdomain.com"
        Dim IsEqualToCondition As New IsEqualTo(ContactPropertyPath.Email1Address, sLookupMAil)
        Try
            Dim response As FindItemResponse = myServiceService.FindItem(StandardFolder.Contacts, ContactPropertyPath.AllPropertyPaths, IsEqualToCondition)

            For i = 0 To response.Items.Count - 1

                If TypeOf response.Items(i) Is Contact Then
                    Dim contact As Contact = myServiceService.GetContact(response.Items(i).ItemId)
                    ' list is replaced for each matching contact, so with several groups contacts
                    ' the last one found wins. With none, an empty list is returned, and a
                    ' service or web error is logged and rethrown.
                    list = xmlService_XmlToGroups(contact.BodyPlainText)
                End If
            Next
            Return list
        Catch ex2 As ServiceRequestException
            Console.WriteLine("Error: " & ex2.Message)
            Console.WriteLine("Error: " & ex2.XmlMessage)
            Throw New Exception(ex2.Message.ToString)
        Catch ex1 As WebException
            Console.WriteLine("Error: " & ex1.Message)
            Throw New Exception(ex1.Message.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Hard-deletes every contact whose Email1Address equals the groups marker exactly. Errors are
    ''' rethrown as a plain Exception, which Service_Group_Create turns into False.
    ''' </summary>
    Private Sub Service_Group_Delete()

        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            ' Get Contacts Folder
            Dim sMailbox As New Mailbox(cSettings.EWSMail)
            Dim folderId As New StandardFolderId(StandardFolder.Contacts, sMailbox)

            Dim sGroups_Mail As String = "_ci-oof-groups@defaultdomain.com"
            Dim condition_sub_del As New IsEqualTo(ContactPropertyPath.Email1Address, sGroups_Mail)

            If DebugMode Then : TraceUtils.WriteLine("ServiceAppointmentDeleteGroup") : End If

            Dim offset As Integer = 0
            Do
                Dim view As New IndexedPageView(offset, IndexBasePoint.Beginning, 100)
                Dim find_del_app As FindItemResponse = myServiceService.FindItem(folderId, AppointmentPropertyPath.AllPropertyPaths, condition_sub_del, view)
                For i As Integer = 0 To find_del_app.Items.Count - 1
                    If TypeOf find_del_app.Items(i) Is Contact Then

                        myServiceService.DeleteItem(find_del_app.Items(i).ItemId, DeleteType.HardDelete)

                    End If

                Next

                If find_del_app.IndexedPagingOffset >= find_del_app.TotalItemsInView Then
                    Exit Do
                Else
                    ' The offset moves straight to the returned value without subtracting the
                    ' deletions made on this page.
                    offset = find_del_app.IndexedPagingOffset
                    RaiseEvent BgwInfo(find_del_app.IndexedPagingOffset, find_del_app.TotalItemsInView)
                End If
            Loop
        Catch ex As ServiceRequestException

            Console.WriteLine("Error: " + ex.Message)
            Console.WriteLine("Error: " + ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex1 As Exception

            Throw New Exception(ex1.Message.ToString)
        End Try
    End Sub

#End Region 'Group Table

#Region "UsersTable"
    ''' <summary>
    ''' Follows the same pattern as Service_Group_Create, for the users table: delete, then create
    ''' one contact whose body is the output of xmlService_OofUsersToXml. A failed delete gives
    ''' False, and later errors are rethrown. Unlike the groups path, the entries of users are not
    ''' changed.
    ''' </summary>
    Public Function Service_UsersTable_Create(ByVal users As List(Of UsersTableReader)) As Boolean

        Try
            Service_UsersTable_Delete()
        Catch ex As Exception
            Return False
        End Try
        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            ' Get Contacts Folder
            Dim sMailbox As New Mailbox(cSettings.EWSMail)
            Dim folderId As New StandardFolderId(StandardFolder.Contacts, sMailbox)
            Dim sUsers_Mail As String = "_ci-oof-users@defaultdomain.com"

            Dim condition_sub_del As New IsEqualTo(ContactPropertyPath.Email1Address, sUsers_Mail)
            Dim offset As Integer = 0
            Dim contact As Contact
            Do
                Dim view As New IndexedPageView(offset, IndexBasePoint.Beginning, 100)
                Dim find_app As FindItemResponse = myServiceService.FindItem(folderId, AppointmentPropertyPath.AllPropertyPaths, condition_sub_del, view)
                For i As Integer = 0 To find_app.Items.Count - 1
                    contact = TryCast(find_app.Items(i), Contact)

                Next

                If find_app.IndexedPagingOffset >= find_app.TotalItemsInView Then
                    Exit Do
                Else
                    offset = find_app.IndexedPagingOffset
                    RaiseEvent BgwInfo(find_app.IndexedPagingOffset, find_app.TotalItemsInView)
                End If
            Loop
            ' The users contact uses the marker as its address, subject and surname, like the
            ' other records, so the equality search in Service_UsersTable_Read_All finds it.
            contact = New Contact
            contact.Email1Address = sUsers_Mail
            contact.Subject = sUsers_Mail
            contact.Surname = sUsers_Mail
            contact.FileAsMapping = FileAsMapping.CompanyLastSpaceFirst
            contact.Email1Type = "SMTP"

            ' Service_UsersTable_Read_All turns this XML back into the list with
            ' xmlService_XmlToOofUsers.
            Dim sBody As String = xmlService_OofUsersToXml(users)
            contact.Body = New Independentsoft.Exchange.Body(sBody)
            contact.Body.Type = BodyType.HTML

            myServiceService.CreateItem(contact, folderId)
            Return True
        Catch ex As ServiceRequestException
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex1 As WebException
            Console.WriteLine("Error: " & ex1.Message)
            Throw New Exception(ex1.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Reads the users table back by the users marker and parses its body. As in the other readers,
    ''' setup runs outside the Try, so a failure there is neither printed nor wrapped.
    ''' </summary>
    Public Function Service_UsersTable_Read_All() As List(Of UsersTableReader)
        If myServiceService Is Nothing Then
            InitServiceMailbox()
        End If
        ' Get Contacts Folder
        Dim sMailbox As New Mailbox(cSettings.EWSMail)

        Dim folderId As New StandardFolderId(StandardFolder.Contacts, sMailbox)
        Dim list As New List(Of UsersTableReader)
        Dim sLookupMAil As String = "_ci-oof-users@defaultdomain.com"
        Dim IsEqualToCondition As New IsEqualTo(ContactPropertyPath.Email1Address, sLookupMAil)

        Try
            ' This is one search of StandardFolder.Contacts with no page view, like the other
            ' readers.
            Dim response As FindItemResponse = myServiceService.FindItem(StandardFolder.Contacts, ContactPropertyPath.AllPropertyPaths, IsEqualToCondition)

            For i = 0 To response.Items.Count - 1

                If TypeOf response.Items(i) Is Contact Then
                    Dim contact As Contact = myServiceService.GetContact(response.Items(i).ItemId)
                    ' As with groups, the last match wins, an empty list comes back when nothing
                    ' matches, and a service or web error is logged and rethrown.
                    list = xmlService_XmlToOofUsers(contact.BodyPlainText)
                End If
            Next
            Return list
        Catch ex2 As ServiceRequestException
            Console.WriteLine("Error: " + ex2.Message)
            Console.WriteLine("Error: " + ex2.XmlMessage)
            Throw New Exception(ex2.Message.ToString)
        Catch ex1 As WebException
            Console.WriteLine("Error: " + ex1.Message)
            Throw New Exception(ex1.Message.ToString)
        End Try

    End Function

#End Region 'UserTable

End Class
