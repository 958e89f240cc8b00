' Converts the service's main settings between the shared cSettings object and an XML document,
' and creates or updates an Exchange contact that carries a user's XML.
' xmlService_MainSettingsToXml writes the settings under a cioofSettings root tagged with a
' ServiceVersion attribute, then passes the text through xmlService_CreateCryptedString.
' xmlService_XmlToMainSettings first passes its input through xmlService_GetXmlFromCryptedString
' and then reads the same element names back by XPath, so the names on both sides must stay in
' step. The password fields go through a CryptEncrypt instance on both paths.
' Service_Contact_Create logs on lazily and looks up a contact by e-mail address in the Contacts
' folder of cSettings.EWSMail, then either updates that contact or creates a new one in the same
' folder.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Xml

Imports Independentsoft.Webdav.Exchange


Partial Public Class clsWebService

    ''' <summary>
    ''' Fills cSettings from settings XML and returns True. It never returns False, because every
    ''' failure ends in a thrown exception. Fields are assigned one at a time, so an exception part
    ''' way through leaves the earlier fields overwritten and the later ones at their old values.
    ''' </summary>
    Private Function xmlService_XmlToMainSettings(ByVal xmlString As String) As Boolean
        Try
            'CryptedString?
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)


            Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
            ' LoadXml throws XmlException on malformed text, and the outer Catch turns it into a
            ' plain Exception with the ReadMainSettingsFromXml prefix.
            xmlDoc.LoadXml(xmlString)


            Dim serviceVersion As String
            ' If the root or its ServiceVersion attribute is absent, SelectSingleNode returns
            ' Nothing and reading .Value throws NullReferenceException. The outer Catch reports
            ' that like any other error.
            serviceVersion = xmlDoc.SelectSingleNode("/cioofSettings/@ServiceVersion").Value

            ' Only version "1.0" is understood. xmlService_MainSettingsToXml writes
            ' xmlServiceVersion into this attribute, so a save and reload works only while that
            ' value is "1.0".
            If serviceVersion = "1.0" Then
                With cSettings

                    ' One CryptEncrypt instance serves the three password fields read below
                    ' (Adminpass, Password, MailPass). Each is passed through PassWord_EnCrypt
                    ' before it is stored, while the writer applies PassWord_Crypt to the same
                    ' fields.
                    Dim c As New CryptEncrypt

                    Dim EmailPass As String
                    EmailPass = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/Adminpass"))

                    .AdminPass = c.PassWord_EnCrypt(EmailPass)
                    .Name = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/Name"))
                    .EMail = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/EMail"))
                    ' ResetAccount, Fontface and Fontsize each have their own Try. A failure on
                    ' one of them shows a message box and reading continues, whereas an error on
                    ' any other field aborts the whole method.
                    Try
                        .ResetAccount = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/ResetAccount"))
                        ' An empty reset account falls back to "Administrator".
                        If .ResetAccount = "" Then .ResetAccount = "Administrator"
                    Catch ex As Exception
                        MessageBox.Show("ResetAccount: " & ex.ToString)
                    End Try
                    Try
                        .FontFace = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/Fontface"))
                    Catch ex As Exception
                        MessageBox.Show("Fontface: " & ex.ToString)
                    End Try
                    Try
                        .FontSize = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/Fontsize"))
                    Catch ex As Exception
                        MessageBox.Show("Fontsize: " & ex.ToString)
                    End Try
                    ' The class-level font values are overwritten only by non-empty settings, so a
                    ' missing Fontface or Fontsize keeps whatever myFontFace and myFontSize held
                    ' before.
                    If Not String.IsNullOrEmpty(.FontFace) Then myFontFace = .FontFace
                    If Not String.IsNullOrEmpty(.FontSize) Then myFontSize = .FontSize
                    ' Convert.ToBoolean accepts "True" or "False" in any letter case, which is
                    ' what the writer's Boolean.ToString produces. Other text such as "yes" or "1"
                    ' throws FormatException and aborts the rest of the load.
                    .chkForceIntExtAtreset = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/chkForceIntExtAtreset"))
                    .AllowTimeLine = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/AllowTimeline"))
                    .SubjectOnlyFromList = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/SubjectOnlyFromList"))
                    .ExchangeServer = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/ExchangeServer"))
                    .User = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/ExchangeUser"))
                    .Password = c.PassWord_EnCrypt(auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/Password")))
                    .Domain = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/Domain"))
                    .UseFBA2010 = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/useEx2010FBA"))
                    .UseSSL2010 = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/useEx2010SSL"))
                    .HideCategoryMail = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/HideCategoryMail"))
                    .AllowDelegateAccess = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/AllowDelegateAccess"))
                    .GroupDelegate = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/GroupDelegate"))
                    .DelegateConfig = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/DelegateConfig"))
                    .DelayTime = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/DelayTime"))
                    .ExchangeSrvVersion = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/ExServerversion"))
                    ' An empty server version defaults to "2003".
                    If .ExchangeSrvVersion = "" Then .ExchangeSrvVersion = "2003"
                    .INI_Username = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/Username"))
                    .INI_Quantity = ZahlAuslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/Quantity"))
                    ' Zero is treated as unset, so a Quantity of 0 becomes 10 and a stored 0 does
                    ' not survive a save and reload.
                    If .INI_Quantity = 0 Then .INI_Quantity = 10
                    .INI_MaintenanceDate = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/MDate"))
                    .INI_MaintenanceDuration = ZahlAuslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/Maintenance"))
                    ' In the same way, a Maintenance duration of 0 becomes 1.
                    If .INI_MaintenanceDuration = 0 Then .INI_MaintenanceDuration = 1
                    .INI_Serial = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/Serial"))
                    .Dayfinder = ZahlAuslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/Dayfinder"))
                    .StartDayOfWeek = ZahlAuslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/StartDayOfWeek"))
                    .DaysOfWeek = ZahlAuslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/DaysOfWeek"))
                    .SetOnly = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/SetOnly"))
                    .SetPublic = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/SetPublic"))
                    .SetLocal = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/SetLocal"))
                    .MultiServer = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/Multiserver"))
                    .DateFormatString = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/DFormatStr"))

                    .PublicFolder = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/Publicfolder"))
                    .PublicText = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/PublicText"))
                    .AllowEMailAccess = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/AllowEMailAccess"))
                    .AllowEMailAccessGroup = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/AllowEMailAccessGroup"))

                    .ShowCalendarOptions = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/chkShowCalendarOptions"))
                    .SendDelegateReport = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/chkSendDelegateReport"))

                    .AllowTask = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/chkAllowTask"))

                    .AllowCalendar = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/chkAllowCalendar"))

                    .ShowADPickerBn = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/chkShowADPickerBn"))
                    .ShowCNOUSelector = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/chkShowCNOUSelector"))
                    .ShowADGroupSelector = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/chkShowADGroupSelector"))
                    .ShowOUSelector = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/chkShowOUSelector"))

                    .UseHTMFormat = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/chkUseHTMFormat"))
                    .LowerCaseMail = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/LowerCaseMail"))
                    .chkResetOofRules = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/chkResetOofRules"))
                    .ResetOnResetAccount = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/ResetOnResetAccount"))
                    .SaveOOFState = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/SaveOOFState"))
                    .HideUserPreview = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/HideUserPreview"))
                    ' The class-level SaveOOFState is kept in step with the loaded setting, so
                    ' code that reads the field sees the new value.
                    SaveOOFState = .SaveOOFState
                    .TemplateDir = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/TemplateDir"))

                    .MailLogsOverMail = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/MailLogsOverMail"))
                    .MailServer = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/MailServer"))
                    .MailUser = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/MailUser"))
                    Dim MailPass As String = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/MailPass"))
                    .MailPass = c.PassWord_EnCrypt(MailPass)
                    .MailTo = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/MailTo"))
                    .MailFrom = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/MailFrom"))
                    .MailSubject = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/MailSubject"))

                    .AllowScheduled = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/AllowScheduled"))
                    .AllowDateTemplate = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/AllowDateTemplate"))
                    .PublicFolderIsRessourceMailbox = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/PublicFolderIsRessourceMailbox"))
                    .xtensionAttribut = auslesen(xmlService_ReadXmlSingleNodeInnerText(xmlDoc, "/cioofSettings/xtensionAttribut"))

                    Try
                        ' Passes the value through CInt to normalise it. For example, "07" becomes
                        ' "7", while text that CInt cannot convert, such as "abc", falls into the
                        ' Catch and becomes "15".
                        .xtensionAttribut = CInt(.xtensionAttribut).ToString()
                    Catch ex As Exception
                        .xtensionAttribut = "15"
                    End Try

                    'get Subject
                    Dim DEFSubjects_DE_List As New List(Of String)

                    ' SelectNodes returns an empty list, not Nothing, when no DEFSubject_DE
                    ' elements exist. An absent section therefore yields an empty list rather than
                    ' an error, and subjects keep their document order.
                    Dim _xmlNL = xmlDoc.SelectNodes("/cioofSettings/DEFSubjects_DE/DEFSubject_DE")
                    For Each _XmlNode As XmlNode In _xmlNL
                        DEFSubjects_DE_List.Add(_XmlNode.InnerText)
                    Next
                    ' The existing subject list is replaced, not merged, so any subject that is
                    ' not in the XML is dropped.
                    .DEFSubject_DE = DEFSubjects_DE_List

                    Dim DEFSubjects_EN_List As New List(Of String)

                    ' The English subjects are read the same way from DEFSubjects_EN and also
                    ' replace the old list.
                    Dim _xmlNL2 = xmlDoc.SelectNodes("/cioofSettings/DEFSubjects_EN/DEFSubject_EN")
                    For Each _XmlNode As XmlNode In _xmlNL2
                        DEFSubjects_EN_List.Add(_XmlNode.InnerText)
                    Next
                    .DEFSubject_EN = DEFSubjects_EN_List
                End With

            Else
                Dim strError As String
                ' This exception is caught by the outer Catch of this same method. It is therefore
                ' traced a second time and rethrown with the prefix added again, giving "Error:
                ' ReadMainSettingsFromXml - Error: ReadMainSettingsFromXml - Service Version
                ' unknown".
                strError = "Error: ReadMainSettingsFromXml - Service Version unknown"
                TraceUtils.WriteLine(strError)
                Throw New System.Exception(strError)
            End If

            Return True

        Catch ex As Exception
            TraceUtils.WriteLine("Error: ReadMainSettingsFromXml - " & ex.Message.ToString())
            ' Every failure leaves the method as a plain System.Exception carrying only message
            ' text, so callers cannot tell XML, conversion and version errors apart by type.
            Throw New System.Exception("Error: ReadMainSettingsFromXml - " & ex.Message.ToString())
        End Try

    End Function

    ''' <summary>
    ''' Serialises cSettings into the XML layout that xmlService_XmlToMainSettings reads, and
    ''' returns it after xmlService_CreateCryptedString. The element order here differs from the
    ''' reader's, which does no harm because the reader locates each element by XPath. The element
    ''' names, however, must match the reader's paths exactly; for example, .User is stored as
    ''' ExchangeUser and the date format as DFormatStr.
    ''' </summary>
    Private Function xmlService_MainSettingsToXml() As String

        Dim c As New CryptEncrypt

        Dim Adminpass As String
        Dim Password As String
        Dim MailPass As String


        ' The StringWriter collects the text. A StringWriter reports UTF-16, so the XML
        ' declaration written by WriteStartDocument names utf-16 as its encoding.
        Dim stringWriter As New StringWriter()

        Try
            With cSettings

                ' The three passwords are prepared with PassWord_Crypt before writing, and the
                ' reader passes the same elements through PassWord_EnCrypt.
                Adminpass = c.PassWord_Crypt(.AdminPass)
                Password = c.PassWord_Crypt(.Password)
                MailPass = c.PassWord_Crypt(.MailPass)

                Dim xmlWriter As System.Xml.XmlTextWriter

                xmlWriter = New System.Xml.XmlTextWriter(stringWriter)
                xmlWriter.Formatting = xmlFormattingExchange
                xmlWriter.WriteStartDocument()

                xmlWriter.WriteStartElement("cioofSettings")

                ' The reader checks this attribute first, and any value other than "1.0" makes the
                ' whole load fail.
                xmlWriter.WriteAttributeString("ServiceVersion", xmlServiceVersion)

                xmlWriter.WriteElementString("Adminpass", Adminpass)
                xmlWriter.WriteElementString("Name", .Name)
                xmlWriter.WriteElementString("EMail", .EMail)

                xmlWriter.WriteElementString("Fontface", .FontFace)
                xmlWriter.WriteElementString("Fontsize", .FontSize)
                xmlWriter.WriteElementString("ResetAccount", .ResetAccount)

                xmlWriter.WriteElementString("AllowTimeline", .AllowTimeLine.ToString)
                xmlWriter.WriteElementString("SubjectOnlyFromList", .SubjectOnlyFromList.ToString)

                xmlWriter.WriteElementString("Domain", .Domain)
                xmlWriter.WriteElementString("ExchangeUser", .User)
                xmlWriter.WriteElementString("Password", Password)
                xmlWriter.WriteElementString("ExchangeServer", .ExchangeServer)
                xmlWriter.WriteElementString("useEx2010FBA", .UseFBA2010.ToString)
                xmlWriter.WriteElementString("useEx2010SSL", .UseSSL2010.ToString)
                xmlWriter.WriteElementString("HideCategoryMail", .HideCategoryMail)
                xmlWriter.WriteElementString("AllowDelegateAccess", .AllowDelegateAccess.ToString)
                xmlWriter.WriteElementString("GroupDelegate", .GroupDelegate)
                xmlWriter.WriteElementString("DelegateConfig", .DelegateConfig)
                xmlWriter.WriteElementString("DelayTime", .DelayTime)
                xmlWriter.WriteElementString("ExServerversion", .ExchangeSrvVersion)

                xmlWriter.WriteElementString("chkForceIntExtAtreset", .chkForceIntExtAtreset.ToString)

                xmlWriter.WriteElementString("Username", .INI_Username)
                ' Numeric settings are written with ToString. On reading, a 0 for Quantity or
                ' Maintenance comes back as 10 or 1.
                xmlWriter.WriteElementString("Quantity", .INI_Quantity.ToString)
                xmlWriter.WriteElementString("MDate", .INI_MaintenanceDate)
                xmlWriter.WriteElementString("Maintenance", .INI_MaintenanceDuration.ToString)
                xmlWriter.WriteElementString("Serial", .INI_Serial)
                xmlWriter.WriteElementString("Dayfinder", .Dayfinder.ToString)
                xmlWriter.WriteElementString("StartDayOfWeek", .StartDayOfWeek.ToString)
                xmlWriter.WriteElementString("DaysOfWeek", .DaysOfWeek.ToString)
                xmlWriter.WriteElementString("SetOnly", .SetOnly.ToString)
                xmlWriter.WriteElementString("SetPublic", .SetPublic.ToString)
                xmlWriter.WriteElementString("SetLocal", .SetLocal.ToString)
                xmlWriter.WriteElementString("chkResetOofRules", .chkResetOofRules.ToString)


                xmlWriter.WriteElementString("Publicfolder", .PublicFolder)
                xmlWriter.WriteElementString("PublicText", .PublicText)
                xmlWriter.WriteElementString("Multiserver", .MultiServer.ToString)
                xmlWriter.WriteElementString("DFormatStr", .DateFormatString)

                xmlWriter.WriteElementString("AllowEMailAccess", .AllowEMailAccess.ToString)
                xmlWriter.WriteElementString("AllowEMailAccessGroup", .AllowEMailAccessGroup)
                xmlWriter.WriteElementString("chkShowCalendarOptions", .ShowCalendarOptions.ToString)
                xmlWriter.WriteElementString("chkSendDelegateReport", .SendDelegateReport.ToString)
                xmlWriter.WriteElementString("LowerCaseMail", .LowerCaseMail.ToString)
                xmlWriter.WriteElementString("chkAllowTask", .AllowTask.ToString)
                xmlWriter.WriteElementString("chkAllowCalendar", .AllowCalendar.ToString)

                xmlWriter.WriteElementString("chkShowADPickerBn", .ShowADPickerBn.ToString)
                xmlWriter.WriteElementString("chkShowCNOUSelector", .ShowCNOUSelector.ToString)
                xmlWriter.WriteElementString("chkShowADGroupSelector", .ShowADGroupSelector.ToString)
                xmlWriter.WriteElementString("chkShowOUSelector", .ShowOUSelector.ToString)

                xmlWriter.WriteElementString("chkUseHTMFormat", .UseHTMFormat.ToString)
                xmlWriter.WriteElementString("ResetOnResetAccount", .ResetOnResetAccount.ToString)
                xmlWriter.WriteElementString("SaveOOFState", .SaveOOFState.ToString)
                xmlWriter.WriteElementString("HideUserPreview", .HideUserPreview.ToString)
                xmlWriter.WriteElementString("TemplateDir", .TemplateDir)


                xmlWriter.WriteElementString("MailLogsOverMail", .MailLogsOverMail.ToString)
                xmlWriter.WriteElementString("MailServer", .MailServer)
                xmlWriter.WriteElementString("MailUser", .MailUser)
                xmlWriter.WriteElementString("MailPass", MailPass)
                xmlWriter.WriteElementString("MailFrom", .MailFrom)
                xmlWriter.WriteElementString("MailTo", .MailTo)
                xmlWriter.WriteElementString("MailSubject", .MailSubject)
                xmlWriter.WriteElementString("AllowScheduled", .AllowScheduled.ToString)
                xmlWriter.WriteElementString("AllowDateTemplate", .AllowDateTemplate.ToString)
                xmlWriter.WriteElementString("PublicFolderIsRessourceMailbox", .PublicFolderIsRessourceMailbox.ToString)

                xmlWriter.WriteElementString("xtensionAttribut", .xtensionAttribut)


                ' An empty list makes the loop bounds 0 To -1, so no children are written but an
                ' empty DEFSubjects_DE element still appears. A list that is Nothing throws on
                ' .Count and ends in the Catch below.
                xmlWriter.WriteStartElement("DEFSubjects_DE")
                For i As Integer = 0 To .DEFSubject_DE.Count - 1
                    xmlWriter.WriteElementString("DEFSubject_DE", .DEFSubject_DE(i).ToString)
                Next
                xmlWriter.WriteEndElement()

                ' The English subjects follow the same pattern under DEFSubjects_EN.
                xmlWriter.WriteStartElement("DEFSubjects_EN")
                For i As Integer = 0 To .DEFSubject_EN.Count - 1
                    xmlWriter.WriteElementString("DEFSubject_EN", .DEFSubject_EN(i).ToString)
                Next
                xmlWriter.WriteEndElement()


                ' Closes the cioofSettings root, which completes the document.
                xmlWriter.WriteEndElement()
                ' Flush pushes any buffered output into the StringWriter. Without it, ToString
                ' could return truncated XML.
                xmlWriter.Flush()

                Dim XmlOut As String = stringWriter.ToString
                XmlOut = xmlService_CreateCryptedString(XmlOut)
                Return XmlOut

            End With

        Catch ex As Exception
            TraceUtils.WriteLine("Error: WriteMainSettingsToXml - " & ex.Message)
            ' The exception is rethrown without the WriteMainSettingsToXml prefix, which appears
            ' only in the trace.
            Throw New System.Exception(ex.Message.ToString())
        End Try

    End Function


#Region "Contacts"

    ''' <summary>
    ''' Creates or updates a contact for the given user in the Contacts folder of the
    ''' cSettings.EWSMail mailbox, matching on user.Mail, and returns True in both cases. The
    ''' contact's plain-text body holds xmlService_UserToXml(user). Exchange service errors and web
    ''' errors are written to the console and rethrown as plain exceptions; other exceptions
    ''' propagate unchanged.
    ''' </summary>
    Public Function Service_Contact_Create(ByVal user As User) As Boolean
        ' SearchOffset and oldC live outside the loop. The offset advances page by page, and oldC
        ' keeps the last matching contact found across all pages.
        Dim SearchOffset As Integer = 0
        Dim oldC As Independentsoft.Exchange.Contact = Nothing
        Try
            'Logon if necessary
            If myServiceService Is Nothing Then InitServiceMailbox()

            Dim searchMailbox As New Independentsoft.Exchange.Mailbox(cSettings.EWSMail)
            Dim searchFolderID As New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Contacts, searchMailbox)

            ' Matches on equality of Email1Address with user.Mail, the same value written into
            ' Email1Address below. A later call for the same user therefore finds the contact an
            ' earlier call created.
            Dim searchEmail As New Independentsoft.Exchange.IsEqualTo(Independentsoft.Exchange.ContactPropertyPath.Email1Address, user.Mail)
            Dim itemView As Independentsoft.Exchange.IndexedPageView

            Do
                ' Each request asks for at most 100 items, counted from the beginning of the view
                ' and starting at SearchOffset.
                itemView = New Independentsoft.Exchange.IndexedPageView(SearchOffset, Independentsoft.Exchange.IndexBasePoint.Beginning, 100)

                ' The search asks for AppointmentPropertyPath.AllPropertyPaths, and each matching
                ' contact is then fetched again with GetContact.
                Dim response As Independentsoft.Exchange.FindItemResponse = _
                    myServiceService.FindItem(searchFolderID, Independentsoft.Exchange.AppointmentPropertyPath.AllPropertyPaths, searchEmail, itemView)

                'Show returned results
                For i As Integer = 0 To response.Items.Count - 1
                    ' Only Contact items are taken. If several contacts share the address, each is
                    ' fetched, but oldC ends up holding the last one, so only that contact is
                    ' updated.
                    If TypeOf response.Items(i) Is Independentsoft.Exchange.Contact Then
                        oldC = myServiceService.GetContact(response.Items(i).ItemId)
                    End If
                Next

                ' The response offset becomes the next start. For example, with 250 matches the
                ' pages report 100 of 250, then 200 of 250, then 250 of 250, which ends the loop.
                ' BgwInfo is raised with (100, 250) and (200, 250), and not for the final page.
                If response.IndexedPagingOffset < response.TotalItemsInView Then
                    SearchOffset = response.IndexedPagingOffset
                    RaiseEvent BgwInfo(response.IndexedPagingOffset, response.TotalItemsInView)

                Else
                    Exit Do
                End If
            Loop

            ' The user XML is built once and serves as the body in both the update path and the
            ' create path.
            Dim xmlUser As String = xmlService_UserToXml(user)

            If Not oldC Is Nothing Then
                ' This console output only records the contact being replaced and has no effect on
                ' the update.
                System.Console.WriteLine("GivenName = " & oldC.GivenName)
                System.Console.WriteLine("Surname = " & oldC.Surname)
                System.Console.WriteLine("Email1Address = " & oldC.Email1Address)
                System.Console.WriteLine("----------------------------------------------------------------")

                ' Each Property pairs a contact field with the user's value, and UpdateItem sets
                ' only these fields. FileAsMapping and Email1Type are set only in the create path
                ' below, so an existing contact keeps its own values for them.
                Dim myProperty As New List(Of Independentsoft.Exchange.Property)
                Dim myEMailProperty As Independentsoft.Exchange.Property
                Dim mySubjectProperty As Independentsoft.Exchange.Property
                Dim myBodyProperty As Independentsoft.Exchange.Property
                Dim myGivenNameProperty As Independentsoft.Exchange.Property
                Dim mySurnameProperty As Independentsoft.Exchange.Property
                Dim myCompanyProperty As Independentsoft.Exchange.Property
                Dim myCompanyPhoneProperty As Independentsoft.Exchange.Property
                Dim myDisplayAsProperty As Independentsoft.Exchange.Property
                Dim myDisplayAs_DNProperty As Independentsoft.Exchange.Property

                myEMailProperty = New Independentsoft.Exchange.Property(Independentsoft.Exchange.ContactPropertyPath.Email1Address, user.Mail)
                myProperty.Add(myEMailProperty)

                ' The subject is set to the e-mail address, as in the create path.
                mySubjectProperty = New Independentsoft.Exchange.Property(Independentsoft.Exchange.ItemPropertyPath.Subject, user.Mail)
                myProperty.Add(mySubjectProperty)

                myGivenNameProperty = New Independentsoft.Exchange.Property(Independentsoft.Exchange.ContactPropertyPath.GivenName, user.givenName)
                myProperty.Add(myGivenNameProperty)

                mySurnameProperty = New Independentsoft.Exchange.Property(Independentsoft.Exchange.ContactPropertyPath.Surname, user.sn)
                myProperty.Add(mySurnameProperty)

                myCompanyProperty = New Independentsoft.Exchange.Property(Independentsoft.Exchange.ContactPropertyPath.CompanyName, user.company)
                myProperty.Add(myCompanyProperty)

                myCompanyPhoneProperty = New Independentsoft.Exchange.Property(Independentsoft.Exchange.ContactPropertyPath.BusinessPhone, user.TelephoneNumber)
                myProperty.Add(myCompanyPhoneProperty)

                myDisplayAs_DNProperty = New Independentsoft.Exchange.Property(Independentsoft.Exchange.ContactPropertyPath.Email1DisplayName, user.DisplayName)
                myProperty.Add(myDisplayAs_DNProperty)

                myDisplayAsProperty = New Independentsoft.Exchange.Property(Independentsoft.Exchange.ContactPropertyPath.Email1DisplayAs, user.DisplayName)
                myProperty.Add(myDisplayAsProperty)

                ' The body is replaced with the current user XML as plain text.
                myBodyProperty = New Independentsoft.Exchange.Property(Independentsoft.Exchange.ItemPropertyPath.BodyPlainText, xmlUser)
                myProperty.Add(myBodyProperty)

                ' The returned item id is not used further; success is reported by the Return that
                ' follows.
                Dim updateItemId1 As Independentsoft.Exchange.ItemId = myServiceService.UpdateItem(oldC.ItemId, myProperty)

                Return True
            Else
                Dim contact As New Independentsoft.Exchange.Contact
                contact.Email1Address = user.Mail
                contact.Subject = user.Mail
                contact.GivenName = user.givenName
                contact.Surname = user.sn
                ' The file-as order (surname, comma, given name) is set only when a contact is
                ' created.
                contact.FileAsMapping = Independentsoft.Exchange.FileAsMapping.SurnameCommaGivenName
                contact.CompanyName = user.company
                contact.BusinessPhone = user.TelephoneNumber
                contact.Email1DisplayName = user.DisplayName
                contact.Email1DisplayAs = user.DisplayName
                ' Email1Type marks the address as SMTP.
                contact.Email1Type = "SMTP"

                contact.Body = New Independentsoft.Exchange.Body(xmlUser)
                contact.Body.Type = Independentsoft.Exchange.BodyType.PlainText

                ' The new contact goes into the same folder that was searched, so the next call
                ' for this address finds it and updates it instead of creating another.
                Dim itemId As Independentsoft.Exchange.ItemId = myServiceService.CreateItem(contact, searchFolderID)

                Return True
            End If

        Catch srex As Independentsoft.Exchange.ServiceRequestException
            ' Service errors print both the message and the server's XmlMessage, but only the
            ' message is kept in the rethrown exception.
            System.Console.WriteLine("Error: " & srex.Message)
            System.Console.WriteLine("Error: " & srex.XmlMessage)
            Throw New System.Exception(srex.Message.ToString)


        Catch gex As WebException
            ' Transport failures arrive as WebException and are printed and rethrown in the same
            ' way, keeping only the message.
            System.Console.WriteLine("Error: " & gex.Message)
            Throw New System.Exception(gex.Message.ToString)
        End Try

    End Function


#End Region

End Class
