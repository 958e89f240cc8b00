' Converts user, group and out-of-office user records to and from version-tagged XML, encrypting
' the XML before it is returned and decrypting it before it is parsed, and rebuilds a User from an
' Exchange contact. Each writer builds its document with an XmlTextWriter over a StringWriter,
' stamps the root with the class's xmlServiceVersion and passes the text through
' xmlService_CreateCryptedString. Each reader reverses this with
' xmlService_GetXmlFromCryptedString, loads the XML with no resolver and accepts only
' ServiceVersion "1.0". Service_Contact_Read finds contacts by e-mail address and hands the
' contact body to xmlService_XmlToUser. Errors caught here are rethrown as a plain
' System.Exception that carries only the original message, so callers lose the original exception
' type.
Imports System.Security.Cryptography
Imports System.Web
Imports System.IO
Imports System.Xml
Imports Update4to5.clsMOSSService
Imports Independentsoft.Exchange

Partial Public Class clsWebService

#Region "Web Service read"


    ''' <summary>
    ''' Looks up the contact whose first e-mail address equals sUserMail and rebuilds the User from
    ''' the encrypted XML in its plain-text body. When several contacts match, each overwrites the
    ''' previous one, so the last Contact in the result list wins. With no match the function
    ''' returns Nothing; a ServiceRequestException or WebException is rethrown as an Exception.
    ''' </summary>
    Public Function Service_Contact_Read(ByVal sUserMail As String) As User

        Dim myUser As User
        Dim myMailbox As Mailbox
        Dim myFolderId As StandardFolderId
        Dim myFindItemResponse As FindItemResponse

        ' The shared service object is created only on first use and is reused by later calls, so
        ' InitServiceMailbox must leave myServiceService set or the FindItem call below fails.
        If myServiceService Is Nothing = True Then InitServiceMailbox()
        ' The search runs in the Contacts folder of the mailbox named by cSettings.EWSMail, not in
        ' a mailbox belonging to sUserMail.
        myMailbox = New Mailbox(cSettings.EWSMail)
        myFolderId = New StandardFolderId(StandardFolder.Contacts, myMailbox)

        Try
            ' Matches only the contact's first e-mail slot; an address stored in a contact's
            ' second or third e-mail field is not found.
            Dim myCriteria As IsEqualTo = New IsEqualTo(ContactPropertyPath.Email1Address, sUserMail)
            ' The found items are not used directly; each match is fetched again below.
            myFindItemResponse = myServiceService.FindItem(myFolderId, ContactPropertyPath.AllPropertyPaths, myCriteria)
            For i As Integer = 0 To myFindItemResponse.Items.Count - 1
                ' The folder can hold items that are not Contact objects, and those are skipped,
                ' so a result made up only of such items also yields no User.
                If TypeOf myFindItemResponse.Items(i) Is Contact Then
                    ' A second round trip loads the full contact, including its plain-text body,
                    ' by the item id from the search result.
                    Dim myContact As Contact = myServiceService.GetContact(myFindItemResponse.Items(i).ItemId)
                    Console.WriteLine("GivenName = " + myContact.GivenName)
                    Console.WriteLine("Surname = " + myContact.Surname)
                    Console.WriteLine("CompanyName = " + myContact.CompanyName)
                    Console.WriteLine("BusinessAddress = " + myContact.BusinessAddress)
                    Console.WriteLine("BusinessPhone = " + myContact.BusinessPhone)
                    Console.WriteLine("Email1DisplayName = " + myContact.Email1DisplayName)
                    Console.WriteLine("Email1Address = " + myContact.Email1Address)
                    Console.WriteLine("----------------------------------------------------------------")
                    ' ---------------- MOSS ------------------------------------------------------
                    myUser = xmlService_XmlToUser(myContact.BodyPlainText)
                    ' The Exchange item id is copied onto the User so that the contact the record
                    ' came from stays identifiable after parsing.
                    myUser.ExchangeID = myContact.ItemId.Id

                End If
            Next
            Return myUser
        Catch ex As ServiceRequestException
            Console.WriteLine("Error: " + ex.Message)
            ' XmlMessage carries the server's XML error detail, which is printed only to the
            ' console; the rethrown exception keeps just Message.
            Console.WriteLine("Error: " + ex.XmlMessage)
            Throw New System.Exception(ex.Message.ToString)
        Catch ex As System.Net.WebException
            Console.WriteLine("Error: " + ex.Message)
            ' Network failures are rethrown the same way, so callers cannot tell a transport error
            ' from a service error by exception type.
            Throw New System.Exception(ex.Message.ToString)
        End Try
    End Function
#End Region

#Region "Service Convert Methods"

    ''' <summary>
    ''' Writes one group element per list entry, in list order, under a cioofGroups root; an empty
    ''' list gives a root with no children, and a Nothing list throws inside the Try and is
    ''' rethrown.
    ''' </summary>
    Private Function xmlService_GroupsToXml(ByVal groups As List(Of GroupInfo)) As String
        Dim stringWriter As New StringWriter()
        Try
            Dim xmlWriter As New Xml.XmlTextWriter(stringWriter)
            With xmlWriter
                ' Indentation follows the class-level xmlFormattingExchange setting, which the
                ' reader ignores because it selects nodes by path.
                .Formatting = xmlFormattingExchange
                ' Over a StringWriter the declaration names utf-16, the encoding that StringWriter
                ' reports.
                .WriteStartDocument()
                .WriteStartElement("cioofGroups")
                ' The reader below accepts only "1.0", so a round trip works only while the
                ' xmlServiceVersion field holds that value.
                .WriteAttributeString("ServiceVersion", xmlServiceVersion)
                For i As Integer = 0 To groups.Count - 1
                    .WriteStartElement("group")
                    .WriteElementString("Id", groups(i).Id)
                    .WriteElementString("Groupname", groups(i).Groupname)
                    .WriteElementString("OOFTemplate", groups(i).OOFTemplate)
                    ' Priority is written as decimal text so that Convert.ToInt32 in
                    ' xmlService_XmlToGroups can parse it back; for example, 3 is written as "3".
                    .WriteElementString("Priority", groups(i).Priority.ToString)
                    .WriteElementString("PublicFolder", groups(i).PublicFolder)
                    ' Boolean.ToString gives "True" or "False", which Convert.ToBoolean reads back
                    ' without regard to case.
                    .WriteElementString("PublicFolderIsRessourceMailbox", groups(i).PublicFolderIsRessourceMailbox.ToString)
                    .WriteEndElement()
                Next
                .WriteEndElement() ' </cioofGroups>
                ' Flush pushes any buffered output into the StringWriter before its text is taken;
                ' without it the string could be cut short.
                .Flush()
                xmlService_GroupsToXml = stringWriter.ToString
                ' ---- MOSS
                xmlService_GroupsToXml = xmlService_CreateCryptedString(xmlService_GroupsToXml)

            End With
        Catch Ex As System.Exception
            TraceUtils.WriteLine("Error: xmlServiceGroupsToXml - " & Ex.Message)
            Throw New System.Exception(Ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Mirror of xmlService_GroupsToXml: it expects the encrypted text that function produced and
    ''' returns groups in document order.
    ''' </summary>
    Private Function xmlService_XmlToGroups(ByVal xmlString As String) As List(Of GroupInfo)
        Dim myGroupInfoList As List(Of GroupInfo) = New List(Of GroupInfo)
        Dim xmlDocument As New XmlDocument
        Try
            ' ----- MOSS
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)
            ' With no resolver, the document does not try to resolve external DTDs or entities
            ' while loading.
            xmlDocument.XmlResolver = Nothing
            xmlDocument.LoadXml(xmlString)
            ' Check ServiceVersion
            Dim xmlServiceVersion As String = xmlDocument.SelectSingleNode("/cioofGroups/@ServiceVersion").Value
            If xmlServiceVersion = "1.0" Then
                ' Each child lookup below expects the element to exist; a missing one gives
                ' Nothing, its InnerText throws, and the whole list is discarded rather than
                ' partly returned.
                Dim groupNodes As XmlNodeList = xmlDocument.SelectNodes("/cioofGroups/group")
                For Each groupNode As XmlNode In groupNodes
                    Dim myGroupInfo As New GroupInfo
                    myGroupInfo.Id = groupNode.SelectSingleNode("Id").InnerText
                    myGroupInfo.Groupname = groupNode.SelectSingleNode("Groupname").InnerText
                    myGroupInfo.OOFTemplate = groupNode.SelectSingleNode("OOFTemplate").InnerText
                    ' A non-numeric Priority, for example "high", makes Convert.ToInt32 throw
                    ' FormatException, which aborts the whole read.
                    myGroupInfo.Priority = Convert.ToInt32(groupNode.SelectSingleNode("Priority").InnerText)
                    myGroupInfo.PublicFolder = groupNode.SelectSingleNode("PublicFolder").InnerText
                    myGroupInfo.PublicFolderIsRessourceMailbox = Convert.ToBoolean(groupNode.SelectSingleNode("PublicFolderIsRessourceMailbox").InnerText)
                    myGroupInfoList.Add(myGroupInfo)
                Next
                'Add group info to list
            Else
                Dim errorString As String = "Error: xmlServiceXmlToGroups - Service Version unknown"
                TraceUtils.WriteLine(errorString)
                ' This exception is thrown inside the Try, so the Catch below traces the message a
                ' second time and wraps it again.
                Throw New System.Exception(errorString)
            End If
        Catch Ex As System.Exception
            TraceUtils.WriteLine("Error: xmlServiceXmlToGroups - " & Ex.Message)
            Throw New System.Exception(Ex.Message.ToString)
        End Try
        ' Reached only when every group parsed; an empty cioofGroups root gives an empty list, not
        ' Nothing.
        Return myGroupInfoList
    End Function

    ''' <summary>
    ''' Element names follow directory attribute names and must match the paths that
    ''' xmlService_XmlToUser reads, because any renamed element is read back through a path that no
    ''' longer matches.
    ''' </summary>
    Private Function xmlService_UserToXml(ByVal User As User) As String
        Dim myStringWriter As New StringWriter()
        Try
            Dim myWriter As New XmlTextWriter(myStringWriter)
            With myWriter
                .Formatting = xmlFormattingExchange
                .WriteStartDocument()
                .WriteStartElement("cioofUser")
                .WriteAttributeString("ServiceVersion", xmlServiceVersion)
                .WriteElementString("sAMAccountName", User.Login)
                ' Written with Boolean.ToString so that Convert.ToBoolean in the reader can parse
                ' it.
                .WriteElementString("msExchHideFromAddressLists", User.HideFromAddressLists.ToString)
                .WriteElementString("displayName", User.DisplayName)
                .WriteElementString("mail", User.Mail)
                .WriteElementString("altRecipient", User.AltRecipient)
                .WriteElementString("givenName", User.givenName)
                .WriteElementString("sn", User.sn)
                .WriteElementString("initials", User.initials)
                .WriteElementString("description", User.Description)
                .WriteElementString("PhysicalDeliveryOfficeName", User.PhysicalDeliveryOfficeName)
                .WriteElementString("telephoneNumber", User.TelephoneNumber)
                .WriteElementString("otherTelephone", User.otherTelephone)
                .WriteElementString("mailNickname", User.MailNickName)
                .WriteElementString("wWWHomepage", User.wWWHomepage)
                .WriteElementString("url", User.url)
                .WriteElementString("streetAddress", User.streetAdress)
                .WriteElementString("postOfficeBox", User.postOfficeBox)
                .WriteElementString("l", User.l)
                .WriteElementString("st", User.st)
                .WriteElementString("postalCode", User.postalCode)
                .WriteElementString("CO", User.CO)
                .WriteElementString("UserPrincipalName", User.userPrincipalName)
                .WriteElementString("logonWorkstations", User.logonWorkstations)
                .WriteElementString("profilePath", User.profilePath)
                .WriteElementString("scriptPath", User.scriptPath)
                .WriteElementString("homeDirectory", User.homeDirectory)
                .WriteElementString("homeDrive", User.homeDrive)
                .WriteElementString("homePhone", User.homePhone)
                .WriteElementString("otherHomePhone", User.otherHomePhone)
                .WriteElementString("pager", User.pager)
                .WriteElementString("otherPager", User.otherPager)
                .WriteElementString("mobile", User.mobile)
                .WriteElementString("otherMobile", User.otherMobile)
                .WriteElementString("facsimileTelephoneNumber", User.FacsimileTelephoneNumber)
                .WriteElementString("otherFacsimileTelephoneNumber", User.otherFacsimileTelephoneNumber)
                .WriteElementString("ipPhone", User.ipPhone)
                .WriteElementString("otherIpPhone", User.otherIpPhone)
                .WriteElementString("info", User.info)
                .WriteElementString("title", User.title)
                .WriteElementString("department", User.department)
                .WriteElementString("company", User.company)
                .WriteElementString("manager", User.manager)
                .WriteElementString("distinguishedName", User.DistinguishedName)
                .WriteElementString("personalTitle", User.personalTitle)
                .WriteElementString("extensionName", User.extensionName)
                .WriteElementString("OurDisplayName", User.OurDisplayName)
                .WriteElementString("deliverAndRedirect", User.DeliverAndRedirect.ToString)
                ' Writes extensionAttribute1 through extensionAttribute15 from xData indexes 1 to
                ' 15, so xData must accept index 15; index 0 is never written.
                For i As Integer = 1 To 15
                    .WriteElementString("extensionAttribute" & i.ToString, User.xData(i))
                Next
                .WriteStartElement("memberOf")
                ' MemberOf is read for its Length, so a Nothing array throws here and the Catch
                ' rethrows; an empty array gives an empty memberOf element.
                For i As Integer = 0 To User.MemberOf.Length - 1
                    .WriteElementString("Group", User.MemberOf(i))
                Next
                .WriteEndElement() ' </memberOf>
                .WriteEndElement() ' </cioofUser>
                ' Flushing before the StringWriter is read makes sure the closing tags are
                ' included in the text.
                .Flush()
                xmlService_UserToXml = myStringWriter.ToString
                ' ---- MOSS
                xmlService_UserToXml = xmlService_CreateCryptedString(xmlService_UserToXml)
            End With
        Catch ex As System.Exception
            ' This function traces through Trace rather than TraceUtils, unlike the group and
            ' oof-user converters.
            Trace.WriteLine("Error: UserToXml - " & ex.Message)

            Throw New System.Exception(ex.Message.ToString)
        End Try
    End Function


    ''' <summary>
    ''' Mirror of xmlService_UserToXml: every path read here has to match an element name written
    ''' there, or that field comes back from the helper rather than from the XML.
    ''' </summary>
    Private Function xmlService_XmlToUser(ByVal xmlString As String) As User
        Dim myReturn As User
        Dim xmlDocument As New XmlDocument()
        ' ----- MOSS
        xmlString = xmlService_GetXmlFromCryptedString(xmlString)
        Try
            xmlDocument.XmlResolver = Nothing
            xmlDocument.LoadXml(xmlString)
            ' Check ServiceVersion
            Dim xmlServiceVersion As String = xmlDocument.SelectSingleNode("/cioofUser/@ServiceVersion").Value
            If xmlServiceVersion = "1.0" Then
                ' The login is read first because the User constructor takes it; every other field
                ' is assigned after construction.
                Dim Login As String = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/sAMAccountName")
                myReturn = New User(Login)
                ' Convert.ToBoolean throws on text other than "True" or "False" in any case, and
                ' the Catch rethrows that as a plain Exception.
                myReturn.HideFromAddressLists = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/msExchHideFromAddressLists"))
                myReturn.DisplayName = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/displayName")
                myReturn.Mail = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/mail")
                myReturn.AltRecipient = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/altRecipient")
                myReturn.givenName = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/givenName")
                myReturn.sn = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/sn")
                myReturn.initials = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/initials")
                myReturn.Description = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/description")
                myReturn.PhysicalDeliveryOfficeName = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/PhysicalDeliveryOfficeName")
                myReturn.TelephoneNumber = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/telephoneNumber")
                myReturn.otherTelephone = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/otherTelephone")
                myReturn.MailNickName = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/mailNickname")
                myReturn.wWWHomepage = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/wWWHomepage")
                myReturn.url = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/url")
                myReturn.streetAdress = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/streetAddress")
                myReturn.postOfficeBox = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/postOfficeBox")
                myReturn.l = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/l")
                myReturn.st = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/st")
                myReturn.postalCode = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/postalCode")
                myReturn.CO = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/CO")
                myReturn.UserPrincipalName = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/UserPrincipalName")
                myReturn.logonWorkstations = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/logonWorkstations")
                myReturn.profilePath = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/profilePath")
                myReturn.scriptPath = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/scriptPath")
                myReturn.homeDirectory = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/homeDirectory")
                myReturn.homeDrive = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/homeDrive")
                myReturn.homePhone = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/homePhone")
                myReturn.otherHomePhone = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/otherHomePhone")
                myReturn.pager = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/pager")
                myReturn.otherPager = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/otherPager")
                myReturn.mobile = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/mobile")
                myReturn.otherMobile = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/otherMobile")
                myReturn.FacsimileTelephoneNumber = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/facsimileTelephoneNumber")
                myReturn.otherFacsimileTelephoneNumber = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/otherFacsimileTelephoneNumber")
                myReturn.ipPhone = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/ipPhone")
                myReturn.otherIpPhone = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/otherIpPhone")
                myReturn.info = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/info")
                myReturn.title = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/title")
                myReturn.department = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/department")
                myReturn.company = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/company")
                myReturn.manager = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/manager")
                myReturn.DistinguishedName = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/distinguishedName")
                myReturn.personalTitle = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/personalTitle")
                myReturn.extensionName = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/extensionName")
                myReturn.OurDisplayName = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/OurDisplayName")
                myReturn.DeliverAndRedirect = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/deliverAndRedirect"))
                ' Reads extensionAttribute1 through extensionAttribute15 back into xData indexes 1
                ' to 15, matching what the writer emits.
                For i As Integer = 1 To 15
                    myReturn.xData(i) = xmlService_ReadXmlSingleNodeInnerText(xmlDocument, "/cioofUser/extensionAttribute" & i.ToString)
                Next
                Dim listMembers As New List(Of String)
                ' A memberOf element with no Group children, or none at all, yields an empty array
                ' rather than Nothing.
                Dim groupNodes As XmlNodeList = xmlDocument.SelectNodes("/cioofUser/memberOf/Group")
                For Each groupNode As XmlNode In groupNodes
                    listMembers.Add(groupNode.InnerText)
                Next
                ' Group names keep document order, which is the order the writer took from the
                ' original MemberOf array.
                myReturn.MemberOf = listMembers.ToArray
            Else
                Dim errorString As String = "Error: XmlToUser - Service Version unknown"
                Trace.WriteLine(errorString)
                ' Thrown inside the Try, so the Catch below traces it again and rewraps it.
                Throw New System.Exception(errorString)
            End If
        Catch Ex As System.Exception
            Trace.WriteLine("Error: XmlToUser - " & Ex.Message)
            Throw New System.Exception(Ex.Message.ToString)
        End Try
        Return myReturn
    End Function

    ''' <summary>
    ''' Writes one oofUser element per list entry under a cioofOofUsers root, then encrypts the
    ''' whole document like the other writers.
    ''' </summary>
    Private Function xmlService_OofUsersToXml(ByVal users As List(Of UsersTableReader)) As String
        Dim stringWriter As New StringWriter()
        Try
            Dim xmlWriter As New Xml.XmlTextWriter(stringWriter)
            With xmlWriter
                .Formatting = xmlFormattingExchange
                .WriteStartDocument()
                .WriteStartElement("cioofOofUsers")
                .WriteAttributeString("ServiceVersion", xmlServiceVersion)
                For i As Integer = 0 To users.Count - 1
                    .WriteStartElement("oofUser")
                    ' Usr_id is written with ToString so that it can travel as element text, and
                    ' the reader assigns that text back to Usr_id.
                    .WriteElementString("Usr_id", users(i).Usr_id.ToString)
                    .WriteElementString("Username", users(i).Username)
                    .WriteElementString("Language", users(i).Language)
                    .WriteElementString("ShowForwardPanel", users(i).ShowForwardPanel.ToString)
                    .WriteElementString("ShowDateButton", users(i).ShowDateButton.ToString)
                    .WriteElementString("ShowHideGrpMnu", users(i).ShowHideGrpMnu.ToString)
                    ' ShowOnlyThisGrp is written as it is, without ToString, and the reader copies
                    ' it back as raw text rather than converting it.
                    .WriteElementString("ShowOnlyThisGrp", users(i).ShowOnlyThisGrp)
                    .WriteEndElement()
                Next
                .WriteEndElement() ' </cioofOofUsers>
                .Flush()
                ' The string is taken only after Flush, so it holds the complete document before
                ' encryption.
                xmlService_OofUsersToXml = stringWriter.ToString
                ' ---- MOSS
                xmlService_OofUsersToXml = xmlService_CreateCryptedString(xmlService_OofUsersToXml)
            End With
        Catch Ex As System.Exception
            TraceUtils.WriteLine("Error: xmlServiceGroupsToXml - " & Ex.Message)
            Throw New System.Exception(Ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Mirror of xmlService_OofUsersToXml; any missing element or unparsable boolean aborts the
    ''' whole read instead of skipping that user.
    ''' </summary>
    Private Function xmlService_XmlToOofUsers(ByVal xmlString As String) As List(Of UsersTableReader)
        Dim usersList As List(Of UsersTableReader) = New List(Of UsersTableReader)
        Dim xmlDocument As New XmlDocument
        Try
            ' ----- MOSS
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)
            xmlDocument.XmlResolver = Nothing
            xmlDocument.LoadXml(xmlString)
            ' Check ServiceVersion
            Dim xmlServiceVersion As String = xmlDocument.SelectSingleNode("/cioofOofUsers/@ServiceVersion").Value
            If xmlServiceVersion = "1.0" Then
                Dim oofUserNodes As XmlNodeList = xmlDocument.SelectNodes("/cioofOofUsers/oofUser")
                For Each oofUserNode As XmlNode In oofUserNodes
                    Dim myOofUserInfo As New UsersTableReader
                    myOofUserInfo.Usr_id = oofUserNode.SelectSingleNode("Usr_id").InnerText
                    myOofUserInfo.Username = oofUserNode.SelectSingleNode("Username").InnerText
                    myOofUserInfo.Language = oofUserNode.SelectSingleNode("Language").InnerText
                    ' These three flags must be "True" or "False" text, as written by
                    ' Boolean.ToString in the writer.
                    myOofUserInfo.ShowForwardPanel = Convert.ToBoolean(oofUserNode.SelectSingleNode("ShowForwardPanel").InnerText)
                    myOofUserInfo.ShowDateButton = Convert.ToBoolean(oofUserNode.SelectSingleNode("ShowDateButton").InnerText)
                    myOofUserInfo.ShowHideGrpMnu = Convert.ToBoolean(oofUserNode.SelectSingleNode("ShowHideGrpMnu").InnerText)
                    myOofUserInfo.ShowOnlyThisGrp = oofUserNode.SelectSingleNode("ShowOnlyThisGrp").InnerText
                    usersList.Add(myOofUserInfo)
                Next
                'Add group info to list
            Else
                Dim errorString As String = "Error: xmlService_XmlToOofUsers - Service Version unknown"
                TraceUtils.WriteLine(errorString)
                ' Thrown inside the Try, so this message is traced twice before it reaches the
                ' caller.
                Throw New System.Exception(errorString)
            End If
        Catch Ex As System.Exception
            TraceUtils.WriteLine("Error: xmlService_XmlToOofUsers - " & Ex.Message)
            Throw New System.Exception(Ex.Message.ToString)
        End Try
        ' Reached only when every oofUser element parsed; a root with no children returns an empty
        ' list.
        Return usersList
    End Function

#End Region

End Class
