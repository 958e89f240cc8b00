' Keeps two lists as XML text in the body of contacts in a shared mailbox's Contacts folder: a
' group list and a users table. Each list is found by a fixed marker string in the contact's
' Email1Address. The read methods find the marker contact, fetch it again by id and parse its
' plain-text body. The users write path first hard-deletes existing marker contacts, then creates
' one new contact holding the serialized list. Each method first calls InitServiceMailbox when
' myServiceService is Nothing, and rethrows caught errors as a plain Exception holding only the
' message.
Imports Independentsoft.Exchange
Imports System.Xml
Imports System.Net

Partial Public Class clsWebService

#Region "Class Events"

#End Region

#Region "Functions & Methods"

#Region "Groups"
    ''' <summary>
    ''' Returns the groups parsed from the group marker contact's body. If nothing matches, the
    ''' empty list created below is returned.
    ''' </summary>
    Public Function Service_Group_Read_All() As List(Of GroupInfo)

        If myServiceService Is Nothing Then InitServiceMailbox()

        Dim SharedMailbox = New Mailbox(cSettings.EWSMail)
        Dim SharedMailboxFolderId = New StandardFolderId(StandardFolder.Contacts, SharedMailbox)


        Dim Groups As New List(Of GroupInfo)
        Dim strGroup As String = "_ci-oof-groups@defaultdomain.com"
        ' Matching is on Email1Address alone, so any contact in the shared Contacts folder that
        ' carries this address is treated as the group store.
        Dim RstFindGroup As IsEqualTo = New IsEqualTo(ContactPropertyPath.Email1Address, strGroup)

        Try
            ' No page view is passed here, so only the items returned by this one call are
            ' checked.
            Dim myFolder As FindItemResponse = myServiceService.FindItem( _
               SharedMailboxFolderId, _
               ContactPropertyPath.AllPropertyPaths, _
               RstFindGroup)

            For i = 0 To myFolder.Items.Count - 1


                If TypeOf (myFolder.Items.Item(i)) Is Contact Then

                    Dim GroupItem As Contact
                    ' The item is fetched again by its id, and the body is then read from that
                    ' fetched contact.
                    GroupItem = myServiceService.GetContact(myFolder.Items.Item(i).ItemId)

                    ' Groups is replaced rather than appended to. If several contacts match, the
                    ' list parsed from the last one is returned.
                    Groups = xmlService_XmlToGroups(GroupItem.BodyPlainText)

                End If

            Next

            Return Groups

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            ' These errors are rethrown as a plain Exception carrying only the message.
            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            Console.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)

        End Try

    End Function
    ''' <summary>
    ''' Hard-deletes every contact matching the group marker. Matches are read in pages of 100, and
    ''' BgwInfo reports progress after each page that is not the last.
    ''' </summary>
    Private Sub Service_Group_Delete()

        Try
            If myServiceService Is Nothing Then InitServiceMailbox()

            Dim SharedMailbox = New Mailbox(cSettings.EWSMail)
            Dim SharedMailboxFolderId = New StandardFolderId(StandardFolder.Contacts, SharedMailbox)


            Dim strGroup As String = "_ci-oof-groups@defaultdomain.com"
            Dim RstFindGroup As IsEqualTo = New IsEqualTo(ContactPropertyPath.Email1Address, strGroup)

            If DebugMode Then TraceUtils.WriteLine("ServiceAppointmentDeleteGroup")
            Dim Index As Integer = 0
            While (True)

                Dim myFolder As FindItemResponse = myServiceService.FindItem( _
                   SharedMailboxFolderId, _
                   AppointmentPropertyPath.AllPropertyPaths, _
                   RstFindGroup, _
                   New IndexedPageView(Index, IndexBasePoint.Beginning, 100))

                ' Deleted items no longer hold positions in the view. The next offset is pulled
                ' back by this count so that later items are not skipped.
                Dim Deleted As Integer = 0
                For i = 0 To myFolder.Items.Count - 1

                   If TypeOf (myFolder.Items.Item(i)) Is Contact Then

                      Dim Delete As Response = myServiceService.DeleteItem(myFolder.Items.Item(i).ItemId, DeleteType.HardDelete)
                      Deleted += 1

                   End If

                Next

               ' The loop ends once the returned offset reaches the total in view. For example, an
               ' offset of 100 with 250 in view starts the next request at 100 less the items
               ' deleted and reports 100 of 250. The last page raises no progress event.
               If myFolder.IndexedPagingOffset < myFolder.TotalItemsInView Then
                  Index = myFolder.IndexedPagingOffset - Deleted
                  RaiseEvent BgwInfo(myFolder.IndexedPagingOffset, myFolder.TotalItemsInView) 'raise the progress event.
                  Continue While
               Else : Exit While
               End If

            End While

            Exit Try

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New System.Exception(ex.Message.ToString)

        Catch ex As Exception
            ' This also catches non-Exchange failures such as web errors. Each is rethrown with
            ' its message only, so the original exception type is lost.
            Throw New System.Exception(ex.Message.ToString)

        End Try

    End Sub

#End Region

#Region "Users"
    ''' <summary>
    ''' Replaces the stored users table. Existing users marker contacts are removed, then one
    ''' contact is created whose body holds the XML made from users. It returns False only when the
    ''' delete step fails. Exchange and web errors raised after that are rethrown, not returned as
    ''' False.
    ''' </summary>
    Public Function Service_UsersTable_Create(ByVal users As List(Of UsersTableReader)) As Boolean

        Try
            ' Service_UsersTable_Delete rethrows every error as an Exception. Any failure there
            ' returns False before a new contact is written, so the old data is not duplicated.
            Service_UsersTable_Delete()
        Catch ex As Exception
            Return False
        End Try

        Try
            If myServiceService Is Nothing Then InitServiceMailbox()

            Dim SharedMailbox = New Mailbox(cSettings.EWSMail)
            Dim SharedMailboxFolderId = New StandardFolderId(StandardFolder.Contacts, SharedMailbox)

            Dim strUsers As String = "_ci-oof-users@defaultdomain.com"
            Dim RstFindAppt As IsEqualTo = New IsEqualTo(ContactPropertyPath.Email1Address, strUsers)

            Dim Index As Integer = 0
            While (True)

                Dim myFolder As FindItemResponse = myServiceService.FindItem( _
                   SharedMailboxFolderId, _
                   AppointmentPropertyPath.AllPropertyPaths, _
                   RstFindAppt, _
                   New IndexedPageView(Index, IndexBasePoint.Beginning, 100))

                For i = 0 To myFolder.Items.Count - 1

                    If TypeOf (myFolder.Items.Item(i)) Is Contact Then

                    End If

                Next

                If myFolder.IndexedPagingOffset < myFolder.TotalItemsInView Then
                    Index = myFolder.IndexedPagingOffset
                    RaiseEvent BgwInfo(myFolder.IndexedPagingOffset, myFolder.TotalItemsInView) 'raise the progress event.
                    Continue While
                Else : Exit While
                End If

            End While

            'create user contact
            Dim myContact As Contact = New Contact
            ' This address is what Service_UsersTable_Read_All and Service_UsersTable_Delete
            ' filter on. It must stay identical to strUsers in those methods, or the contact will
            ' not be found or removed.
            myContact.Email1Address = strUsers
            myContact.Subject = strUsers
            myContact.Surname = strUsers
            ' The contact is filed under its Surname, which is also the marker string.
            myContact.FileAsMapping = FileAsMapping.Surname
            myContact.Email1Type = "SMTP"

            Dim strUsersXML As String = xmlService_OofUsersToXml(users)
            ' The XML goes into a text-type body. Service_UsersTable_Read_All later reads it back
            ' through BodyPlainText and parses it with xmlService_XmlToOofUsers.
            myContact.Body = New Body(strUsersXML)
            myContact.Body.Type = BodyType.Text

            Dim strUsersId As ItemId = myServiceService.CreateItem _
                (myContact, _
                 SharedMailboxFolderId)

            Return True

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            Console.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)

        End Try

    End Function
    ''' <summary>
    ''' Mirrors Service_Group_Read_All for the users marker. It parses the body of the last matching
    ''' contact, or returns an empty list when none matches.
    ''' </summary>
    Public Function Service_UsersTable_Read_All() As List(Of UsersTableReader)

        If myServiceService Is Nothing Then InitServiceMailbox()

        Dim SharedMailbox = New Mailbox(cSettings.EWSMail)
        Dim SharedMailboxFolderId = New StandardFolderId(StandardFolder.Contacts, SharedMailbox)


        Dim Users As New List(Of UsersTableReader)
        Dim strUsers As String = "_ci-oof-users@defaultdomain.com"
        Dim RstFindGroup As IsEqualTo = New IsEqualTo(ContactPropertyPath.Email1Address, strUsers)

        Try
            Dim myFolder As FindItemResponse = myServiceService.FindItem( _
               SharedMailboxFolderId, _
               ContactPropertyPath.AllPropertyPaths, _
               RstFindGroup)

            For i = 0 To myFolder.Items.Count - 1


                If TypeOf (myFolder.Items.Item(i)) Is Contact Then

                    Dim UsersItem As Contact
                    UsersItem = myServiceService.GetContact(myFolder.Items.Item(i).ItemId)

                    Users = xmlService_XmlToOofUsers(UsersItem.BodyPlainText)

                End If

            Next

            Return Users

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            ' These errors are rethrown as a plain Exception carrying only the message.
            Throw New System.Exception(ex.Message.ToString)

        Catch ex As System.Net.WebException
            Console.WriteLine("Error: " & ex.Message)
            Throw New System.Exception(ex.Message.ToString)

        End Try

    End Function
    ''' <summary>
    ''' Removes every contact carrying the users marker so that Service_UsersTable_Create can write
    ''' a single fresh one. Paging, deletion and progress work as in Service_Group_Delete. The debug
    ''' trace text is the same as in the group version.
    ''' </summary>
    Private Sub Service_UsersTable_Delete()

        Try
            If myServiceService Is Nothing Then InitServiceMailbox()

            Dim SharedMailbox = New Mailbox(cSettings.EWSMail)
            Dim SharedMailboxFolderId = New StandardFolderId(StandardFolder.Contacts, SharedMailbox)


            Dim strGroup As String = "_ci-oof-users@defaultdomain.com"
            Dim RstFindGroup As IsEqualTo = New IsEqualTo(ContactPropertyPath.Email1Address, strGroup)

            If DebugMode Then TraceUtils.WriteLine("ServiceAppointmentDeleteGroup")
            Dim Index As Integer = 0
            While (True)

                Dim myFolder As FindItemResponse = myServiceService.FindItem( _
                   SharedMailboxFolderId, _
                   AppointmentPropertyPath.AllPropertyPaths, _
                   RstFindGroup, _
                   New IndexedPageView(Index, IndexBasePoint.Beginning, 100))

                Dim Deleted As Integer = 0
                For i = 0 To myFolder.Items.Count - 1

                    If TypeOf (myFolder.Items.Item(i)) Is Contact Then

                        Dim Delete As Response = myServiceService.DeleteItem(myFolder.Items.Item(i).ItemId, DeleteType.HardDelete)
                        Deleted += 1

                    End If

                Next

                If myFolder.IndexedPagingOffset < myFolder.TotalItemsInView Then
                    ' For example, when all 100 items on a page are deleted and the server reports
                    ' an offset of 100, the next request starts at 0, because the remaining
                    ' matches have moved up into those positions.
                    Index = myFolder.IndexedPagingOffset - Deleted
                    RaiseEvent BgwInfo(myFolder.IndexedPagingOffset, myFolder.TotalItemsInView) 'raise the progress event.
                    Continue While
                Else : Exit While
                End If

            End While

            Exit Try

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New System.Exception(ex.Message.ToString)

        Catch ex As Exception
            Throw New System.Exception(ex.Message.ToString)

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Returns the inner text of the first node matching xPath. When no node matches,
    ''' SelectSingleNode yields Nothing and reading InnerText fails. Any such failure is traced, and
    ''' an empty string is returned instead of an exception.
    ''' </summary>
    Private Function xmlService_ReadXmlSingleNodeInnerText(ByRef xDoc As XmlDocument, ByVal xPath As String) As String
        Dim sVal As String = ""

        Try
            sVal = xDoc.SelectSingleNode(xPath).InnerText
        Catch ex As Exception
            TraceUtils.WriteLine("Error: xmlServicexmlServiceReadXmlSingleNodeInnerText - Error reading XML Node -- " & _
                                 "XPath: " & xPath & " -- in xDoc: " & xDoc.DocumentElement.LocalName & " -- " & ex.Message)
        End Try

        Return sVal

    End Function

#End Region

End Class
