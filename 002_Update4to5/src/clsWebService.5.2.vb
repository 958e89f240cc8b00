' Stores a user's directory attributes in Exchange as a contact, looked up by primary e-mail
' address in the Contacts folder of the mailbox named in cSettings.EWSMail, and reads them back.
' The full User record travels in the contact's plain-text body as an encrypted XML string made by
' xmlService_UserToXml and parsed by xmlService_XmlToUser; only a few attributes are also copied
' into visible contact fields. Matching writer and reader pairs do the same for group lists and
' out-of-office user lists: each writer emits a root element with a ServiceVersion attribute, and
' each reader accepts only "1.0". Both contact methods share the lazily created myServiceService
' connection. Exchange request and web errors, and any error inside the XML helpers, are logged
' and rethrown as a plain System.Exception that carries only the original message.
Imports System.Text
Imports System.Net
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography

Imports Independentsoft.Exchange

Imports System.DirectoryServices

Imports Update4to5.TraceUtils
Imports Update4to5.modConvert4to5
Imports Update4to5.modHelperAddDelMbx
Imports Update4to5.modHelperSQL

Partial Public Class clsWebService

#Region "Public Fields"
#End Region
    
#Region "Service"

    ''' <summary>
    ''' create contact in mailbox or update it
    ''' </summary>
    Public Function Service_Contact_Create(ByVal user As User) As Boolean
     
        ' The whole lookup-and-write sequence sits in one Try, so request and web errors from
        ' connection setup, search, update or create all reach the same handlers. Other exception
        ' types pass through unchanged, including the System.Exception thrown by
        ' xmlService_UserToXml.
        Try
            ' The connection is created on first use and then reused by both contact methods;
            ' FindItem below needs it to exist.
            If myServiceService Is Nothing Then
                Call InitServiceMailbox()
            End If

            ' All users' contacts go into this one mailbox, not into the mailbox of the user being
            ' stored.
            Dim mbx As Independentsoft.Exchange.Mailbox = New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
            Dim folderid As FolderId = New StandardFolderId(StandardFolder.Contacts, mbx)

            ' The mail address is the only key. If a user's mail changes, the old contact is not
            ' found and a new one is created.
            Dim restriction As Restriction = New IsEqualTo(ContactPropertyPath.Email1Address, user.Mail)

            ' Zero-based item offset at which the next page starts.
            Dim position As Integer = 0

            ' Stays Nothing unless some page returns a Contact item, and that Nothing is what
            ' selects creation over update.
            Dim myContact As Independentsoft.Exchange.Contact = Nothing
            
            ' Pages through every match 100 items at a time, using the response's
            ' IndexedPagingOffset as the start of the next page. With 250 matches, requests start
            ' at 0, 100 and 200; the third reports offset 250, which reaches the total of 250 and
            ' ends the loop.
            While (True)
                ' Page of at most 100 items, counted from the beginning of the result set at the
                ' current position.
                Dim page As IndexedPageView = New IndexedPageView(position, IndexBasePoint.Beginning, 100)

                Dim findContacts As Independentsoft.Exchange.FindItemResponse = myServiceService.FindItem(folderid, AppointmentPropertyPath.AllPropertyPaths, restriction, page)

                ' Each Contact on the page overwrites myContact. With duplicate matches, only the
                ' last contact on the last page is updated, and earlier duplicates stay as they
                ' are.
                For index As Integer = 0 To findContacts.Items.Count - 1
                    
                    If TypeOf findContacts.Items(index) Is Independentsoft.Exchange.Contact Then
                        ' Re-reads the item by ItemId to get a full Contact object; that ItemId is
                        ' what UpdateItem later targets.
                        myContact = myServiceService.GetContact(findContacts.Items(index).ItemId)
                    End If
                    
                Next index

                ' Ends once the next offset has reached the total reported for the view; with no
                ' matches, a total of zero ends the loop after the first request.
                If (findContacts.IndexedPagingOffset >= findContacts.TotalItemsInView) Then
                    Exit While
                End If
                ' The next request starts where this page ended.
                position = findContacts.IndexedPagingOffset
                ' Reports progress as (items passed, total). It is raised only between pages, so
                ' the last page, and any search that fits on one page, raises no event.
                RaiseEvent BgwInfo(findContacts.IndexedPagingOffset, findContacts.TotalItemsInView)
            End While

            ' The body is built before choosing between update and create, so both paths store the
            ' same encrypted XML. A serialization failure throws here, before Exchange is changed.
            Dim XmlString As String = xmlService_UserToXml(user)

            If myContact IsNot Nothing Then
                
                ' Console output is diagnostic only and shows the contact as found, before it is
                ' changed.
                System.Console.WriteLine(String.Format("GivenName = {0}", myContact.GivenName))
                System.Console.WriteLine(String.Format("Surname = {0}", myContact.Surname))
                System.Console.WriteLine(String.Format("Email1Address = {0}", myContact.Email1Address))
                Console.WriteLine("----------------------------------------------------------------")

                ' Carries the same values the creation branch sets, so an updated contact matches
                ' a new one in these fields. FileAsMapping and Email1Type are not included, so an
                ' existing contact keeps its own values for them.
                Dim properties As List(Of Independentsoft.Exchange.Property) = New List(Of Independentsoft.Exchange.Property)()

                Dim mailProp As Independentsoft.Exchange.Property = New Independentsoft.Exchange.Property(ContactPropertyPath.Email1Address, user.Mail)
                ' Subject mirrors the mail address in both branches.
                Dim subjectProp As Independentsoft.Exchange.Property = New Independentsoft.Exchange.Property(ItemPropertyPath.Subject, user.Mail)
                Dim setgn As Independentsoft.Exchange.Property = New Independentsoft.Exchange.Property(ContactPropertyPath.GivenName, user.givenName)
                Dim setsn As Independentsoft.Exchange.Property = New Independentsoft.Exchange.Property(ContactPropertyPath.Surname, user.sn)

                Dim setcn As Independentsoft.Exchange.Property = New Independentsoft.Exchange.Property(ContactPropertyPath.CompanyName, user.company)
                Dim tel1 As Independentsoft.Exchange.Property = New Independentsoft.Exchange.Property(ContactPropertyPath.BusinessPhone, user.TelephoneNumber)
                Dim email1 As Independentsoft.Exchange.Property = New Independentsoft.Exchange.Property(ContactPropertyPath.Email1DisplayName, user.DisplayName)
                Dim email1dn As Independentsoft.Exchange.Property = New Independentsoft.Exchange.Property(ContactPropertyPath.Email1DisplayAs, user.DisplayName)

                ' Replaces the plain-text body with the encrypted XML; Service_Contact_Read
                ' decodes exactly this text.
                Dim xmlStr As Independentsoft.Exchange.Property = New Independentsoft.Exchange.Property(ItemPropertyPath.BodyPlainText, XmlString)

                properties.Add(mailProp)
                properties.Add(subjectProp)
                properties.Add(setgn)
                properties.Add(setsn)
                properties.Add(setcn)
                properties.Add(tel1)
                properties.Add(email1)
                properties.Add(email1dn)
                properties.Add(xmlStr)

                ' One request writes all nine properties to the contact found above.
                myServiceService.UpdateItem(myContact.ItemId, properties)

                Return True
            Else

                ' Same field mapping as the update branch, plus FileAsMapping and an Email1Type of
                ' "SMTP", which are set only here.
                Dim newContact As Independentsoft.Exchange.Contact = New Independentsoft.Exchange.Contact()
                newContact.Email1Address = user.Mail
                newContact.Subject = user.Mail
                newContact.GivenName = user.givenName
                newContact.Surname = user.sn
                newContact.FileAsMapping = CType(11, Independentsoft.Exchange.FileAsMapping)
                newContact.CompanyName = user.company
                newContact.BusinessPhone = user.TelephoneNumber
                newContact.Email1DisplayName = user.DisplayName
                newContact.Email1DisplayAs = user.DisplayName
                newContact.Email1Type = "SMTP"
                
                ' The body is marked as plain text so it holds the encrypted string as text, which
                ' Service_Contact_Read passes to xmlService_XmlToUser.
                newContact.Body = New Body(XmlString)
                newContact.Body.Type = Independentsoft.Exchange.BodyType.PlainText
                ' Created in the shared Contacts folder searched above; the next call for the same
                ' mail will find it and update it.
                myServiceService.CreateItem(newContact, folderid)

                Return True
            End If

        Catch eex As Independentsoft.Exchange.ServiceRequestException
            ' The service's XML error detail goes only to the console; callers receive just the
            ' message text.
            Console.WriteLine("Error: " + eex.Message)
            Console.WriteLine("Error: " + eex.XmlMessage)

            ' Rethrown as a plain Exception, so the original type and stack trace are lost and
            ' callers cannot tell request failures from network failures.
            Throw New System.Exception(eex.Message.ToString)

        Catch wex As System.Net.WebException
            ' Connection and HTTP-level failures get the same log-and-rethrow treatment.
            Console.WriteLine("Error: " + wex.Message)

            Throw New System.Exception(wex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' read contact from mailbox
    ''' </summary>
    ''' <param name="sUserMail"></param>
    Public Function Service_Contact_Read(ByVal sUserMail As String) As User

        ' Same lazy initialisation as in Service_Contact_Create, but outside the Try, so failures
        ' here reach the caller in their original type.
        If myServiceService Is Nothing Then
            Call InitServiceMailbox()
        End If

        ' Same mailbox and folder that Service_Contact_Create writes to.
        Dim mbx As Independentsoft.Exchange.Mailbox = New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
        Dim folderid As FolderId = New StandardFolderId(StandardFolder.Contacts, mbx)

        ' Returned as Nothing when no matching Contact is found.
        Dim contactUser As User = Nothing

        Try
            Dim f1 As Restriction = New IsEqualTo(ContactPropertyPath.Email1Address, sUserMail)
            ' A single FindItem without a page view, unlike the creation method, so this method
            ' raises no progress events.
            Dim findContacts As FindItemResponse = myServiceService.FindItem(folderid, ContactPropertyPath.AllPropertyPaths, f1)

            ' Every matching contact is decoded and each one overwrites the last, so with
            ' duplicates the result comes from the last contact returned.
            For index As Integer = 0 To findContacts.Items.Count - 1
                If TypeOf findContacts.Items(index) Is Contact Then
                    Dim myContact As Contact = myServiceService.GetContact(findContacts.Items(index).ItemId)
                    System.Console.WriteLine("GivenName = " + myContact.GivenName)
                    System.Console.WriteLine("Surname = " + myContact.Surname)
                    System.Console.WriteLine(String.Format("CompanyName = {0}", myContact.CompanyName))
                    System.Console.WriteLine(String.Format("BusinessAddress = {0}", myContact.BusinessAddress))
                    System.Console.WriteLine(String.Format("BusinessPhone = {0}", myContact.BusinessPhone))
                    System.Console.WriteLine(String.Format("Email1DisplayName = {0}", myContact.Email1DisplayName))
                    System.Console.WriteLine(String.Format("Email1Address = {0}", myContact.Email1Address))
                    
                    System.Console.WriteLine("----------------------------------------------------------------")

                    ' Decrypts and parses the body. If it cannot be decoded or its ServiceVersion
                    ' is not "1.0", xmlService_XmlToUser throws a plain System.Exception, which
                    ' the handlers below do not catch.
                    contactUser = xmlService_XmlToUser(myContact.BodyPlainText)
                    ' The Exchange item id is not part of the stored XML; it is attached here so
                    ' the caller can refer back to the contact.
                    contactUser.ExchangeID = myContact.ItemId.Id

                End If
            Next index

            Return contactUser

        Catch eex As Independentsoft.Exchange.ServiceRequestException
            ' Failures are written to the console and rethrown as a plain System.Exception. A
            ' Nothing result therefore means only that no contact matched.
            Console.WriteLine("Error: " + eex.Message)
            Console.WriteLine("Error: " + eex.XmlMessage)
            Throw New System.Exception(eex.Message.ToString)

        Catch wex As System.Net.WebException
            Console.WriteLine("Error: " + wex.Message)
            Throw New System.Exception(wex.Message.ToString)
        End Try

        Return Nothing
    End Function

#End Region

#Region "Service Methods for XML-Strings"

    ''' <summary>
    ''' Writes one cioofGroups document with a group element per entry and six child elements each,
    ''' then encrypts it. xmlService_XmlToGroups looks up these same element names, so renaming one
    ''' side breaks the round trip.
    ''' </summary>
    Private Function xmlService_GroupsToXml(ByVal groups As List(Of GroupInfo)) As String
        ' --------------------------------------------------------------------------------------------------------
        ' Datum      : 10.01.2012
        ' Beschreibung: Kapselt die Ergebnistabellen (List<GroupInfo>) in ein XML-Format und crypt den String
        ' --------------------------------------------------------------------------------------------------------

        ' Set Encoding and Formatting Options
        Dim sw As StringWriter = New StringWriter()
        Dim xmlString As String
        Try
            ' Instantiate an XmlTextWriter to create the XML document
            ' The StringWriter holds the output in memory
            Dim writer As XmlTextWriter = New XmlTextWriter(sw)
            ' All writers in this file share the xmlFormattingExchange formatting setting.
            writer.Formatting = xmlFormattingExchange

            ' Write the XML declaration
            writer.WriteStartDocument()

            ' Write the root element
            writer.WriteStartElement("cioofGroups")

            ' Write xml Version Number
            writer.WriteAttributeString("ServiceVersion", xmlServiceVersion)
            ' -------------------------------------------------------------------------------------

            For i As Integer = 0 To groups.Count - 1

                writer.WriteStartElement("group")

                writer.WriteElementString("Id", groups(i).Id)
                writer.WriteElementString("Groupname", groups(i).Groupname)
                writer.WriteElementString("OOFTemplate", groups(i).OOFTemplate)
                ' Written as decimal text, which the reader parses with Convert.ToInt32.
                writer.WriteElementString("Priority", groups(i).Priority.ToString)
                writer.WriteElementString("PublicFolder", groups(i).PublicFolder)
                ' Written with ToString and read back with Convert.ToBoolean, so the text must
                ' stay "True" or "False" to round-trip.
                writer.WriteElementString("PublicFolderIsRessourceMailbox", groups(i).PublicFolderIsRessourceMailbox.ToString)

                ' outer group-element
                writer.WriteEndElement()

            Next i

            ' close cioofGroups-element
            writer.WriteEndElement()
            ' Flushing pushes the writer's buffered output into the StringWriter before it is
            ' read; without it the string could be cut short.
            writer.Flush()
            xmlString = sw.ToString
            ' Only the encrypted form leaves this method, never the plain XML.
            xmlString = xmlService_CreateCryptedString(xmlString)
            writer = Nothing
            Return xmlString

        Catch ex As Exception
            ' Logged through the trace WriteLine and rethrown as a plain Exception carrying only
            ' the message; every XML helper below handles errors the same way.
            WriteLine("Error: xmlServiceGroupsToXml - " + ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function

    Private Function xmlService_XmlToGroups(ByVal xmlString As String) As List(Of GroupInfo)
        ' --------------------------------------------------------------------------------------------------------
        ' Datum      : 10.01.2012
        ' Beschreibung: Entkapselt einen XML-String und wandelt Ihn in eine List<GroupInfo> um
        ' --------------------------------------------------------------------------------------------------------
        Dim groupList As New List(Of GroupInfo)
        ' With XmlResolver set to Nothing, no external resources such as DTDs are fetched while
        ' the document loads.
        Dim xDoc As New System.Xml.XmlDocument With {.XmlResolver = Nothing}
        Try
            ' Decryption comes first; LoadXml then parses the plain XML it returns.
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)
            ' check if Version of xmlString fits to Version of Service
            xDoc.LoadXml(xmlString)
            ' Only the literal version "1.0" is accepted. A missing root or attribute makes
            ' SelectSingleNode return Nothing, and reading Value then throws, which the catch
            ' below rethrows as a plain Exception.
            If xDoc.SelectSingleNode("/cioofGroups/@ServiceVersion").Value = "1.0" Then
                ' Groups are returned in document order.
                Dim xVer1GroupNodeList As XmlNodeList = xDoc.SelectNodes("/cioofGroups/group")
                Dim xVer1GroupNode As XmlNode
                Dim groupInfoEntry As GroupInfo
                For Each xVer1GroupNode In xVer1GroupNodeList
                    groupInfoEntry = New GroupInfo()
                    ' Every child element must be present, because a missing one throws on
                    ' InnerText. The whole call then fails and no partial list is returned.
                    groupInfoEntry.Id = xVer1GroupNode.SelectSingleNode("Id").InnerText
                    groupInfoEntry.Groupname = xVer1GroupNode.SelectSingleNode("Groupname").InnerText
                    groupInfoEntry.OOFTemplate = xVer1GroupNode.SelectSingleNode("OOFTemplate").InnerText
                    ' Text that is not an integer throws FormatException, and a value out of Int32
                    ' range throws OverflowException.
                    groupInfoEntry.Priority = Convert.ToInt32(xVer1GroupNode.SelectSingleNode("Priority").InnerText)
                    groupInfoEntry.PublicFolder = xVer1GroupNode.SelectSingleNode("PublicFolder").InnerText
                    groupInfoEntry.PublicFolderIsRessourceMailbox = Convert.ToBoolean(xVer1GroupNode.SelectSingleNode("PublicFolderIsRessourceMailbox").InnerText)

                    groupList.Add(groupInfoEntry)
                Next
            Else
                ' This message is logged here and again by the catch below, with the method prefix
                ' added a second time.
                Dim errMsg As String = "Error: xmlServiceXmlToGroups - Service Version unknown"
                WriteLine(errMsg)
                Throw New Exception(errMsg)
            End If

        Catch ex As Exception
            WriteLine("Error: xmlServiceXmlToGroups - " + ex.Message)
            Throw New Exception(ex.Message.ToString)

        End Try
        ' Reached only when no exception occurred; a document with no group elements yields an
        ' empty list.
        Return groupList

    End Function

    ' new Service XML-Crypter/Protocoll-Strings
    Private Function xmlService_UserToXml(ByVal User As User) As String
        ' --------------------------------------------------------------------------------------------------------
        ' Datum      : 2011
        ' Beschreibung: Kapselt alle Attribute des User für die Verwendung mit dem Exchange-Service-Account
        '
        ' Aenderung  : 20110317 - new Entwurf der XML-Strucktur und Attributes
        ' --------------------------------------------------------------------------------------------------------

        ' Set Encoding and Formatting Options
        Dim sw As StringWriter = New StringWriter
        Dim xmlString As String
        ' Serialises every User attribute into a cioofUser document and returns it encrypted. The
        ' element names, not the property names, are the contract with xmlService_XmlToUser, so
        ' both methods must change together.
        Try
            ' Instantiate an XmlTextWriter to create the XML document
            ' The StringWriter holds the output in memory
            Dim writer As XmlTextWriter = New XmlTextWriter(sw)
            writer.Formatting = xmlFormattingExchange

            ' Write the XML declaration
            writer.WriteStartDocument()

            ' Write the root element
            writer.WriteStartElement("cioofUser")

            ' Write xml Version Number
            writer.WriteAttributeString("ServiceVersion", xmlServiceVersion)
            ' -------------------------------------------------------------------------------------

            writer.WriteElementString("sAMAccountName", User.Login)
            ' Booleans are written with ToString and read back with Convert.ToBoolean.
            writer.WriteElementString("msExchHideFromAddressLists", User.HideFromAddressLists.ToString)
            writer.WriteElementString("displayName", User.DisplayName)
            writer.WriteElementString("mail", User.Mail)
            writer.WriteElementString("altRecipient", User.AltRecipient)
            writer.WriteElementString("givenName", User.givenName)
            writer.WriteElementString("sn", User.sn)
            writer.WriteElementString("initials", User.initials)
            writer.WriteElementString("description", User.Description)
            writer.WriteElementString("PhysicalDeliveryOfficeName", User.PhysicalDeliveryOfficeName)
            writer.WriteElementString("telephoneNumber", User.TelephoneNumber)
            writer.WriteElementString("otherTelephone", User.otherTelephone)
            writer.WriteElementString("mailNickname", User.MailNickName)
            writer.WriteElementString("wWWHomepage", User.wWWHomepage)
            writer.WriteElementString("url", User.url)
            ' Property streetAdress is stored under the element name streetAddress, and the reader
            ' maps it back the same way.
            writer.WriteElementString("streetAddress", User.streetAdress)
            writer.WriteElementString("postOfficeBox", User.postOfficeBox)
            writer.WriteElementString("l", User.l)
            writer.WriteElementString("st", User.st)
            writer.WriteElementString("postalCode", User.postalCode)
            writer.WriteElementString("CO", User.CO)
            writer.WriteElementString("UserPrincipalName", User.UserPrincipalName)
            writer.WriteElementString("logonWorkstations", User.logonWorkstations)
            writer.WriteElementString("profilePath", User.profilePath)
            writer.WriteElementString("scriptPath", User.scriptPath)
            writer.WriteElementString("homeDirectory", User.homeDirectory)
            writer.WriteElementString("homeDrive", User.homeDrive)
            writer.WriteElementString("homePhone", User.homePhone)
            writer.WriteElementString("otherHomePhone", User.otherHomePhone)
            writer.WriteElementString("pager", User.pager)
            writer.WriteElementString("otherPager", User.otherPager)
            writer.WriteElementString("mobile", User.mobile)
            writer.WriteElementString("otherMobile", User.otherMobile)
            ' The element name starts lower-case while the property does not; the reader uses the
            ' same lower-case name.
            writer.WriteElementString("facsimileTelephoneNumber", User.FacsimileTelephoneNumber)
            writer.WriteElementString("otherFacsimileTelephoneNumber", User.otherFacsimileTelephoneNumber)
            writer.WriteElementString("ipPhone", User.ipPhone)
            writer.WriteElementString("otherIpPhone", User.otherIpPhone)
            writer.WriteElementString("info", User.info)
            writer.WriteElementString("title", User.title)
            writer.WriteElementString("department", User.department)
            writer.WriteElementString("company", User.company)
            writer.WriteElementString("manager", User.manager)
            writer.WriteElementString("distinguishedName", User.DistinguishedName)
            writer.WriteElementString("personalTitle", User.personalTitle)
            writer.WriteElementString("extensionName", User.extensionName)
            writer.WriteElementString("OurDisplayName", User.OurDisplayName)
            writer.WriteElementString("deliverAndRedirect", User.DeliverAndRedirect.ToString)

            ' Writes extensionAttribute1 through extensionAttribute15 from xData(1) to xData(15),
            ' so xData must allow index 15; index 0 is not written.
            For i As Integer = 1 To 15
                writer.WriteElementString("extensionAttribute" & i.ToString, User.xData(i))
            Next

            'Membership
            writer.WriteStartElement("memberOf")
            ' Writes one Group element per MemberOf entry. An empty array gives an empty memberOf
            ' element, while a MemberOf of Nothing throws and is rethrown below.
            For i As Integer = 0 To User.MemberOf.Length - 1
                writer.WriteElementString("Group", User.MemberOf(i))
            Next

            ' outer memberOf-element
            writer.WriteEndElement()


            ' close cioofUser-element
            writer.WriteEndElement()

            ' Flush before reading the StringWriter, then encrypt, as in the group writer.
            writer.Flush()
            xmlString = sw.ToString
            xmlString = xmlService_CreateCryptedString(xmlString)
            writer = Nothing
            Return xmlString

        Catch ex As Exception
            WriteLine("Error: UserToXml - " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Reverses xmlService_UserToXml: decrypts, checks the version, then copies each element back
    ''' into a new User.
    ''' </summary>
    Private Function xmlService_XmlToUser(ByVal xmlString As String) As User
        ' --------------------------------------------------------------------------------------------------------
        ' Datum      : 2011
        ' Beschreibung: Entkapselt einen XML-String und wandelt Ihn in einen User
        '
        ' Aenderung  : 20110317 - new Entwurf der XML-Strucktur und Attributes
        '            : 20120110 - entfernt und neu erstellt
        ' --------------------------------------------------------------------------------------------------------

        Dim readUser As User
        ' No external resources are resolved while the document loads.
        Dim xDoc As New System.Xml.XmlDocument With {.XmlResolver = Nothing}
        Try
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)

            ' check if Version of xmlString fits to Version of Service
            xDoc.LoadXml(xmlString)
            ' Only version "1.0" is decoded; any other value, or a missing attribute, ends in an
            ' exception.
            If xDoc.SelectSingleNode("/cioofUser/@ServiceVersion").Value = "1.0" Then

                ' The account name is read first because the User constructor takes it.
                Dim sam As String = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/sAMAccountName")
                readUser = New User(sam)
                readUser.HideFromAddressLists = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/msExchHideFromAddressLists"))
                readUser.DisplayName = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/displayName")
                readUser.Mail = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/mail")
                readUser.AltRecipient = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/altRecipient")
                readUser.givenName = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/givenName")
                readUser.sn = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/sn")
                readUser.initials = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/initials")
                readUser.Description = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/description")
                readUser.PhysicalDeliveryOfficeName = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/PhysicalDeliveryOfficeName")
                readUser.TelephoneNumber = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/telephoneNumber")
                readUser.otherTelephone = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/otherTelephone")
                readUser.MailNickName = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/mailNickname")
                readUser.wWWHomepage = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/wWWHomepage")
                readUser.url = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/url")
                ' The element streetAddress maps back to the property spelled streetAdress.
                readUser.streetAdress = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/streetAddress")
                readUser.postOfficeBox = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/postOfficeBox")
                readUser.l = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/l")
                readUser.st = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/st")
                readUser.postalCode = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/postalCode")
                readUser.CO = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/CO")

                readUser.UserPrincipalName = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/UserPrincipalName")
                readUser.logonWorkstations = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/logonWorkstations")
                readUser.profilePath = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/profilePath")
                readUser.scriptPath = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/scriptPath")
                readUser.homeDirectory = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/homeDirectory")
                readUser.homeDrive = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/homeDrive")
                readUser.homePhone = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/homePhone")
                readUser.otherHomePhone = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/otherHomePhone")
                readUser.pager = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/pager")
                readUser.otherPager = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/otherPager")
                readUser.mobile = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/mobile")
                readUser.otherMobile = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/otherMobile")
                readUser.FacsimileTelephoneNumber = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/facsimileTelephoneNumber")
                readUser.otherFacsimileTelephoneNumber = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/otherFacsimileTelephoneNumber")
                readUser.ipPhone = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/ipPhone")
                readUser.otherIpPhone = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/otherIpPhone")
                readUser.info = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/info")
                readUser.title = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/title")
                readUser.department = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/department")
                readUser.company = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/company")
                readUser.manager = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/manager")
                readUser.DistinguishedName = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/distinguishedName")
                ' new Attributes with Exchange 2010
                readUser.personalTitle = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/personalTitle")
                readUser.extensionName = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/extensionName")
                readUser.OurDisplayName = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/OurDisplayName")
                ' Convert.ToBoolean here reads back the text that the writer produced with
                ' ToString.
                readUser.DeliverAndRedirect = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/deliverAndRedirect"))

                ' Fills the same xData slots 1 to 15 that the writer used.
                For i As Integer = 1 To 15
                    readUser.xData(i) = xmlService_ReadXmlSingleNodeInnerText(xDoc, "/cioofUser/extensionAttribute" & i.ToString())
                Next

                ' get MemberOfs
                Dim listMemberOf As List(Of String) = New List(Of String)()
                ' Group elements are taken in document order. With none present, MemberOf becomes
                ' an empty array rather than Nothing.
                Dim xMemberOfNodeList As XmlNodeList = xDoc.SelectNodes("/cioofUser/memberOf/Group")
                For Each xMemberOfNode As XmlNode In xMemberOfNodeList
                    listMemberOf.Add(xMemberOfNode.InnerText)
                Next
                readUser.MemberOf = listMemberOf.ToArray

            Else
                Dim errMsg As String = "Error: XmlToUser - Service Version unknown"
                WriteLine(errMsg)
                Throw New Exception(errMsg)
            End If

        Catch ex As Exception
            WriteLine("Error: XmlToUser - " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
        ' readUser is assigned only in the version branch and the other branch throws, so this
        ' line returns a built User.
        Return readUser
    End Function

    ''' <summary>
    ''' Writes one cioofOofUsers document with an oofUser element per entry, then encrypts it.
    ''' xmlService_XmlToOofUsers reads the same element names.
    ''' </summary>
    Private Function xmlService_OofUsersToXml(ByVal users As List(Of UsersTableReader)) As String
        ' --------------------------------------------------------------------------------------------------------
        ' Datum      : 10.01.2012
        ' Beschreibung: Kapselt die Ergebnistabellen (List<UsersTableReader>) in ein XML-Format und crypt den String
        ' --------------------------------------------------------------------------------------------------------
        
        ' Set Encoding and Formatting Options
        Dim sw As StringWriter = New StringWriter()
        Dim xmlString As String
        Try
            ' Instantiate an XmlTextWriter to create the XML document
            ' The StringWriter holds the output in memory
            Dim writer As XmlTextWriter = New XmlTextWriter(sw)
            writer.Formatting = xmlFormattingExchange

            ' Write the XML declaration
            writer.WriteStartDocument()

            ' Write the root element
            writer.WriteStartElement("cioofOofUsers")

            ' Write xml Version Number
            writer.WriteAttributeString("ServiceVersion", xmlServiceVersion)
            ' -------------------------------------------------------------------------------------

            For i As Integer = 0 To users.Count - 1

                writer.WriteStartElement("oofUser")

                ' The id is written as text and read back below without explicit conversion.
                writer.WriteElementString("Usr_id", users(i).Usr_id.ToString)
                writer.WriteElementString("Username", users(i).Username)
                writer.WriteElementString("Language", users(i).Language)
                ' The three flags are written with ToString and parsed with Convert.ToBoolean by
                ' the reader.
                writer.WriteElementString("ShowForwardPanel", users(i).ShowForwardPanel.ToString)
                writer.WriteElementString("ShowDateButton", users(i).ShowDateButton.ToString)
                writer.WriteElementString("ShowHideGrpMnu", users(i).ShowHideGrpMnu.ToString)
                writer.WriteElementString("ShowOnlyThisGrp", users(i).ShowOnlyThisGrp)

                ' outer user-element
                writer.WriteEndElement()

            Next i

            ' close cioofOofUsers-element
            writer.WriteEndElement()
            writer.Flush()
            xmlString = sw.ToString
            ' Only the encrypted string is returned.
            xmlString = xmlService_CreateCryptedString(xmlString)
            writer = Nothing
            Return xmlString

        Catch ex As Exception
            WriteLine("Error: xmlServiceGroupsToXml - " + ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Reverses xmlService_OofUsersToXml under the same decrypt, version-check and rethrow rules as
    ''' the group reader.
    ''' </summary>
    Private Function xmlService_XmlToOofUsers(ByVal xmlString As String) As List(Of UsersTableReader)
        ' --------------------------------------------------------------------------------------------------------
        ' Datum      : 10.01.2012
        ' Beschreibung: Entkapselt einen XML-String und wandelt Ihn in eine List<UsersTableReader> um
        ' --------------------------------------------------------------------------------------------------------
        Dim userList As New List(Of UsersTableReader)
        Dim xDoc As New System.Xml.XmlDocument With {.XmlResolver = Nothing}
        Try
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)
            ' check if Version of xmlString fits to Version of Service
            xDoc.LoadXml(xmlString)
            ' Only version "1.0" is accepted; a missing attribute throws and is rethrown as a
            ' plain Exception.
            If xDoc.SelectSingleNode("/cioofOofUsers/@ServiceVersion").Value = "1.0" Then
                Dim xVer1UserNodeList As XmlNodeList = xDoc.SelectNodes("/cioofOofUsers/oofUser")
                Dim xVer1UserNode As XmlNode
                Dim usr As UsersTableReader
                For Each xVer1UserNode In xVer1UserNodeList
                    usr = New UsersTableReader()
                    ' Every child element must be present; a missing one throws and the whole list
                    ' is discarded.
                    usr.Usr_id = xVer1UserNode.SelectSingleNode("Usr_id").InnerText
                    usr.Username = xVer1UserNode.SelectSingleNode("Username").InnerText
                    usr.Language = xVer1UserNode.SelectSingleNode("Language").InnerText
                    ' Text other than "True" or "False", in any letter case, throws
                    ' FormatException.
                    usr.ShowForwardPanel = Convert.ToBoolean(xVer1UserNode.SelectSingleNode("ShowForwardPanel").InnerText)
                    usr.ShowDateButton = Convert.ToBoolean(xVer1UserNode.SelectSingleNode("ShowDateButton").InnerText)
                    usr.ShowHideGrpMnu = Convert.ToBoolean(xVer1UserNode.SelectSingleNode("ShowHideGrpMnu").InnerText)
                    usr.ShowOnlyThisGrp = xVer1UserNode.SelectSingleNode("ShowOnlyThisGrp").InnerText
                    userList.Add(usr)
                Next
            Else
                Dim errMsg As String = "Error: xmlService_XmlToOofUsers - Service Version unknown"
                WriteLine(errMsg)
                Throw New Exception(errMsg)
            End If

        Catch ex As Exception
            WriteLine("Error: xmlService_XmlToOofUsers - " + ex.Message)
            Throw New Exception(ex.Message.ToString)

        End Try
        ' An empty list is returned when the document holds no oofUser elements.
        Return userList
    End Function

#End Region

End Class
