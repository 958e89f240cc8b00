' Persists the application settings and also removes one group of contacts from Exchange.
' xmlService_MainSettingsToXml serializes cSettings into a cioofSettings XML document. It runs the
' three password fields through CryptEncrypt.PassWord_Crypt and passes the whole text through
' xmlService_CreateCryptedString. xmlService_XmlToMainSettings reverses that path: it undoes the
' string step, checks the ServiceVersion attribute and fills cSettings field by field through
' xmlService_ReadXmlSingleNodeInnerText. Element names written and XPaths read must match exactly
' for a round trip. Service_UsersTable_Delete hard-deletes the contacts that share one fixed
' Email1Address from the service mailbox's Contacts folder and reports progress through BgwInfo.
Imports System.IO
Imports System.Linq
Imports System.Xml
Imports System.Xml.Serialization
Imports Independentsoft.Exchange
Imports System.Collections.Generic
Imports System.Security.Principal
Imports System.DirectoryServices
Imports Janus.Windows.GridEX
Partial Public Class clsWebService

#Region "Auto-Complete"

#Region "xml File definitions"

#End Region

    ''' <summary>
    ''' Deletes every contact in the Contacts folder of the cSettings.EWSMail mailbox whose
    ''' Email1Address equals the fixed address below. It pages through FindItem results and raises
    ''' BgwInfo after each page that is not the last. Any failure surfaces as a plain Exception
    ''' carrying only the original message, so callers lose the original exception type.
    ''' </summary>
    Private Sub Service_UsersTable_Delete()
        Try
            ' InitServiceMailbox is called only while myServiceService is still Nothing; the
            ' FindItem and DeleteItem calls below depend on it being set.
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            Dim SrvRessourceFolder As New Mailbox(cSettings.EWSMail)
            Dim Folder As New StandardFolderId(StandardFolder.Contacts, SrvRessourceFolder)

            Dim OOFDefaultContactEmail1Address As String
            OOFDefaultContactEmail1Address = "_ci-oof-users@defaultdomain.com"

            ' The restriction filters on the server, so contacts with any other first e-mail
            ' address are never returned and therefore never touched.
            Dim EwsRestriction As Restriction = New IsEqualTo(ContactPropertyPath.Email1Address, OOFDefaultContactEmail1Address)

            If DebugMode Then
                TraceUtils.WriteLine("ServiceAppointmentDeleteGroup")
            End If

            ' Pages hold 100 items starting at RecNbr. RecNbr counts the matching items left in
            ' place, and the loop ends once the response offset reaches TotalItemsInView.
            Dim RecNbr As Integer = 0
            While True
                ' Each request asks for up to 100 items from offset RecNbr, counted from the start
                ' of the filtered view. Deleted contacts drop out of that view, so the offset only
                ' has to move past items that remain.
                Dim EwsView As IndexedPageView = New IndexedPageView(RecNbr, IndexBasePoint.Beginning, 100)
                Dim Response As FindItemResponse = myServiceService.FindItem(Folder, AppointmentPropertyPath.AllPropertyPaths, EwsRestriction, EwsView)
                Dim i As Integer
                For i = 0 To Response.Items.Count - 1
                    ' Only Contact items are deleted; other matching items stay and are counted in
                    ' RecNbr. Example: a page holding 98 contacts and 2 other items deletes 98,
                    ' and the next FindItem starts at offset 2.
                    If TypeOf Response.Items(i) Is Independentsoft.Exchange.Contact Then
                        ' HardDelete removes the item permanently instead of moving it to Deleted
                        ' Items.
                        myServiceService.DeleteItem(Response.Items(i).ItemId, DeleteType.HardDelete)
                    Else
                        RecNbr += 1
                    End If
                Next
                ' The loop stops once the server reports that the paging offset has reached the
                ' view total. Otherwise BgwInfo receives that offset and total before the next
                ' page is fetched from RecNbr.
                If Response.IndexedPagingOffset >= Response.TotalItemsInView Then
                    Exit While
                Else
                    RaiseEvent BgwInfo(Response.IndexedPagingOffset, Response.TotalItemsInView)
                End If
            End While

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            ' ServiceRequestException carries the server's XML response in XmlMessage. It goes to
            ' the console here because the rethrown Exception keeps only Message.
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex As Exception
            Throw New Exception(ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the inner text of the first node matching xPath, or "" when the lookup fails. For a
    ''' missing node, SelectSingleNode returns Nothing, so the InnerText access throws; that error
    ''' is traced rather than propagated. Callers therefore cannot tell a missing element from an
    ''' empty one, and every settings read below depends on this "" fallback. xDoc is never
    ''' reassigned.
    ''' </summary>
    Private Function xmlService_ReadXmlSingleNodeInnerText(ByRef xDoc As XmlDocument, ByVal xPath As String) As String
        Dim result As String
        result = ""
        Try
            result = xDoc.SelectSingleNode(xPath).InnerText
        Catch ex As Exception
            TraceUtils.WriteLine("Error: xmlServicexmlServiceReadXmlSingleNodeInnerText - Error reading XML Node -- XPath: " & xPath & " -- in xDoc: " & xDoc.DocumentElement.LocalName & " -- " & ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Parses a stored settings string into cSettings: text fields through auslesen, numbers
    ''' through ZahlAuslesen, flags through Convert.ToBoolean. The helper returns "" for a missing
    ''' element, and Convert.ToBoolean("") throws FormatException. Each boolean element is therefore
    ''' required: one missing flag aborts the load in the outer Catch. cSettings then keeps the
    ''' fields assigned before that flag.
    ''' </summary>
    Private Function xmlService_XmlToMainSettings(ByVal xmlString As String) As Boolean
        Dim nodeList As XmlNodeList
        Dim xdoc As New XmlDocument
        Dim xn As XmlNode
        Try

            ' The input passes through xmlService_GetXmlFromCryptedString before parsing;
            ' xmlService_MainSettingsToXml applies xmlService_CreateCryptedString as its last
            ' step.
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)
            ' With no resolver, LoadXml does not fetch external DTDs or entities that the text may
            ' reference.
            xdoc.XmlResolver = Nothing
            xdoc.LoadXml(xmlString)

            'Auslesen der XML-Daten
            If xdoc.SelectSingleNode("/cioofSettings/@ServiceVersion").Value = "1.0" Then
                ' Only ServiceVersion "1.0" is accepted. A missing attribute throws on .Value and
                ' lands in the outer Catch, and any other value throws in the Else branch. The
                ' writer stamps xmlServiceVersion, so its output loads here only while that value
                ' is "1.0".
                With cSettings
                    Dim e As New CryptEncrypt

                    ' Adminpass, Password and MailPass are read as text and stored in cSettings as
                    ' the result of PassWord_EnCrypt. xmlService_MainSettingsToXml applies
                    ' PassWord_Crypt to the same three fields before writing them.
                    Dim ResultString As String = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/Adminpass"))
                    .AdminPass = e.PassWord_EnCrypt(ResultString)
                    .Name = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/Name"))
                    .EMail = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/EMail"))
                    ' ResetAccount, Fontface and Fontsize each have their own Try, so a failure
                    ' there shows a message box and loading continues; errors in the other fields
                    ' abort the whole load. An empty ResetAccount becomes "Administrator".
                    Try
                        .ResetAccount = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/ResetAccount"))
                        If .ResetAccount = "" Then
                            .ResetAccount = "Administrator"
                        End If
                    Catch ex As Exception
                        MessageBox.Show("ResetAccount: " & ex.ToString)
                    End Try
                    Try
                        .FontFace = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/Fontface"))
                    Catch ex As Exception
                        MessageBox.Show("Fontface: " & ex.ToString)
                    End Try
                    Try
                        .FontSize = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/Fontsize"))
                    Catch ex As Exception
                        MessageBox.Show("Fontsize: " & ex.ToString)
                    End Try
                    ' The class-level font fields keep their previous values when the file holds
                    ' no font face or size.
                    If Not String.IsNullOrEmpty(.FontFace) Then myFontFace = .FontFace
                    If Not String.IsNullOrEmpty(.FontSize) Then myFontSize = .FontSize
                    ' Convert.ToBoolean accepts the "True"/"False" text that Boolean.ToString
                    ' produces in the writer, ignoring case; empty or other text throws.
                    .chkForceIntExtAtreset = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/chkForceIntExtAtreset"))
                    .AllowTimeLine = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/AllowTimeline"))
                    .SubjectOnlyFromList = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/SubjectOnlyFromList"))
                    .ExchangeServer = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/ExchangeServer"))
                    .User = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/ExchangeUser"))
                    .Password = e.PassWord_EnCrypt(auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/Password")))
                    .Domain = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/Domain"))
                    .UseFBA2010 = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/useEx2010FBA"))
                    .UseSSL2010 = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/useEx2010SSL"))
                    .HideCategoryMail = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/HideCategoryMail"))
                    .AllowDelegateAccess = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/AllowDelegateAccess"))
                    .GroupDelegate = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/GroupDelegate"))
                    .DelegateConfig = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/DelegateConfig"))
                    .DelayTime = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/DelayTime"))
                    .ExchangeSrvVersion = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/ExServerversion"))
                    ' An empty server version defaults to "2003".
                    If .ExchangeSrvVersion = "" Then .ExchangeSrvVersion = "2003"
                    .INI_Username = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/Username"))
                    .INI_Quantity = ZahlAuslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/Quantity"))
                    ' Zero counts as unset here: Quantity 0 becomes 10, and Maintenance 0 becomes
                    ' 1 two lines below.
                    If .INI_Quantity = 0 Then .INI_Quantity = 10
                    .INI_MaintenanceDate = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/MDate"))
                    .INI_MaintenanceDuration = ZahlAuslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/Maintenance"))
                    If .INI_MaintenanceDuration = 0 Then .INI_MaintenanceDuration = 1
                    .INI_Serial = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/Serial"))
                    .Dayfinder = ZahlAuslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/Dayfinder"))
                    .StartDayOfWeek = ZahlAuslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/StartDayOfWeek"))
                    .DaysOfWeek = ZahlAuslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/DaysOfWeek"))
                    .SetOnly = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/SetOnly"))
                    .SetPublic = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/SetPublic"))
                    .SetLocal = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/SetLocal"))
                    .MultiServer = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/Multiserver"))
                    .DateFormatString = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/DFormatStr"))
                    .PublicFolder = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/Publicfolder"))
                    .PublicText = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/PublicText"))
                    .AllowEMailAccess = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/AllowEMailAccess"))
                    .AllowEMailAccessGroup = (auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/AllowEMailAccessGroup")))
                    .ShowCalendarOptions = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/chkShowCalendarOptions"))
                    .SendDelegateReport = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/chkSendDelegateReport"))
                    .AllowTask = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/chkAllowTask"))
                    .AllowCalendar = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/chkAllowCalendar"))
                    .ShowADPickerBn = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/chkShowADPickerBn"))
                    .ShowCNOUSelector = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/chkShowCNOUSelector"))
                    .ShowADGroupSelector = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/chkShowADGroupSelector"))
                    .ShowOUSelector = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/chkShowOUSelector"))
                    .UseHTMFormat = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/chkUseHTMFormat"))
                    .LowerCaseMail = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/LowerCaseMail"))
                    .chkResetOofRules = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/chkResetOofRules"))
                    .ResetOnResetAccount = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/ResetOnResetAccount"))
                    .SaveOOFState = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/SaveOOFState"))
                    .HideUserPreview = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/HideUserPreview"))
                    ' The loaded flag is also copied to the class member SaveOOFState, so code
                    ' reading that member sees it without going through cSettings.
                    SaveOOFState = .SaveOOFState
                    .TemplateDir = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/TemplateDir"))
                    .MailLogsOverMail = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/MailLogsOverMail"))
                    .MailServer = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/MailServer"))
                    .MailUser = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/MailUser"))
                    Dim MailPassDecrypt As String
                    MailPassDecrypt = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/MailPass"))
                    .MailPass = e.PassWord_EnCrypt(MailPassDecrypt)
                    .MailTo = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/MailTo"))
                    .MailFrom = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/MailFrom"))
                    .MailSubject = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/MailSubject"))
                    .AllowScheduled = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/AllowScheduled"))
                    .AllowDateTemplate = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/AllowDateTemplate"))
                    .PublicFolderIsRessourceMailbox = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/PublicFolderIsRessourceMailbox"))
                    .xtensionAttribut = auslesen(xmlService_ReadXmlSingleNodeInnerText(xdoc, "/cioofSettings/xtensionAttribut"))
                    ' Normalizes xtensionAttribut to an integer string: "07" becomes "7". Empty or
                    ' non-numeric text makes CInt throw, and the value falls back to "15".
                    Try
                        Dim iString As Integer
                        iString = CInt(.xtensionAttribut)
                        .xtensionAttribut = iString.ToString
                    Catch ex As Exception
                        .xtensionAttribut = "15"
                    End Try
                    Dim DefaultSubject_DE As New List(Of String)
                    ' SelectNodes returns an empty list when the container element is absent, so a
                    ' file without subjects yields empty lists rather than an error. Each load
                    ' replaces both lists entirely.
                    nodeList = xdoc.SelectNodes("/cioofSettings/DEFSubjects_DE/DEFSubject_DE")
                    For Each xn In nodeList
                        DefaultSubject_DE.Add(xn.InnerText)
                    Next
                    .DEFSubject_DE = DefaultSubject_DE

                    Dim DefaultSubject_EN As New List(Of String)
                    nodeList = xdoc.SelectNodes("/cioofSettings/DEFSubjects_EN/DEFSubject_EN")
                    For Each xn In nodeList
                        DefaultSubject_EN.Add(xn.InnerText)
                    Next
                    .DEFSubject_EN = DefaultSubject_EN
                End With
            Else
                ' The message is traced here and again, with a prefix, by the outer Catch.
                Dim mystr As String = "Error: ReadMainSettingsFromXml - Service Version unknown"
                TraceUtils.WriteLine(mystr)
                Throw New Exception(mystr)
            End If
        Catch ex As Exception
            ' Every failure in the load is traced and rethrown as a plain Exception. Only the
            ' message survives; the original type and stack trace are lost.
            TraceUtils.WriteLine("Error: ReadMainSettingsFromXml - " & ex.Message.ToString)
            Throw New Exception("Error: ReadMainSettingsFromXml - " & ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Builds the settings XML from cSettings and returns it after xmlService_CreateCryptedString.
    ''' Element names here are the ones xmlService_XmlToMainSettings looks up by XPath, so renaming
    ''' one breaks loading. The reader does not depend on element order. Flags are written with
    ''' ToString as "True"/"False", which the reader parses back with Convert.ToBoolean.
    ''' </summary>
    Private Function xmlService_MainSettingsToXml() As String
        Dim xmlFinalString As String

        Dim e As New CryptEncrypt

        Dim sw As New System.IO.StringWriter
        Dim xtWriter As Xml.XmlTextWriter

        Try
            With cSettings

                ' The password elements hold the PassWord_Crypt output rather than the values kept
                ' in cSettings; the reader applies PassWord_EnCrypt when loading.
                Dim tmpADminpass As String = e.PassWord_Crypt(.AdminPass)
                Dim tmpPassword As String = e.PassWord_Crypt(.Password)
                Dim tmpMailPass As String = e.PassWord_Crypt(.MailPass)

                ' Output goes to the in-memory StringWriter; nothing touches disk in this method.
                xtWriter = New Xml.XmlTextWriter(sw)
                xtWriter.Formatting = xmlFormattingExchange

                ' Writes the start of the doc.
                xtWriter.WriteStartDocument()
                xtWriter.WriteStartElement("cioofSettings")
                ' The reader rejects any ServiceVersion other than "1.0".
                xtWriter.WriteAttributeString("ServiceVersion", xmlServiceVersion)
                ' Write the data -------------------------------
                xtWriter.WriteElementString("Adminpass", tmpADminpass)
                xtWriter.WriteElementString("Name", .Name)
                xtWriter.WriteElementString("EMail", .EMail)
                ' Several element names differ from the property names, such as Fontface,
                ' AllowTimeline, ExchangeUser for .User and useEx2010FBA. XPath is case-sensitive,
                ' so these spellings must stay identical to the reader's paths.
                xtWriter.WriteElementString("Fontface", .FontFace)
                xtWriter.WriteElementString("Fontsize", .FontSize)
                xtWriter.WriteElementString("ResetAccount", .ResetAccount)
                xtWriter.WriteElementString("AllowTimeline", .AllowTimeLine.ToString)
                xtWriter.WriteElementString("SubjectOnlyFromList", .SubjectOnlyFromList.ToString)
                xtWriter.WriteElementString("Domain", .Domain)
                xtWriter.WriteElementString("ExchangeUser", .User)
                xtWriter.WriteElementString("Password", tmpPassword)
                xtWriter.WriteElementString("ExchangeServer", .ExchangeServer)
                xtWriter.WriteElementString("useEx2010FBA", .UseFBA2010.ToString)
                xtWriter.WriteElementString("useEx2010SSL", .UseSSL2010.ToString)
                xtWriter.WriteElementString("HideCategoryMail", .HideCategoryMail)

                xtWriter.WriteElementString("AllowDelegateAccess", .AllowDelegateAccess.ToString)
                xtWriter.WriteElementString("GroupDelegate", .GroupDelegate)
                xtWriter.WriteElementString("DelegateConfig", .DelegateConfig)
                xtWriter.WriteElementString("DelayTime", .DelayTime)

                xtWriter.WriteElementString("ExServerversion", .ExchangeSrvVersion)

                xtWriter.WriteElementString("chkForceIntExtAtreset", .chkForceIntExtAtreset.ToString)
                xtWriter.WriteElementString("Username", .INI_Username)
                ' Numbers are written with ToString and read back through ZahlAuslesen, which
                ' treats a stored 0 as unset for Quantity and Maintenance.
                xtWriter.WriteElementString("Quantity", .INI_Quantity.ToString)
                xtWriter.WriteElementString("MDate", .INI_MaintenanceDate)
                xtWriter.WriteElementString("Maintenance", .INI_MaintenanceDuration.ToString)
                xtWriter.WriteElementString("Serial", .INI_Serial)
                xtWriter.WriteElementString("Dayfinder", .Dayfinder.ToString)
                xtWriter.WriteElementString("StartDayOfWeek", .StartDayOfWeek.ToString)
                xtWriter.WriteElementString("DaysOfWeek", .DaysOfWeek.ToString)
                xtWriter.WriteElementString("SetOnly", .SetOnly.ToString)
                xtWriter.WriteElementString("SetPublic", .SetPublic.ToString)
                xtWriter.WriteElementString("SetLocal", .SetLocal.ToString)
                xtWriter.WriteElementString("chkResetOofRules", .chkResetOofRules.ToString)
                xtWriter.WriteElementString("Publicfolder", .PublicFolder)
                xtWriter.WriteElementString("PublicText", .PublicText)
                xtWriter.WriteElementString("Multiserver", .MultiServer.ToString)
                xtWriter.WriteElementString("DFormatStr", .DateFormatString)
                xtWriter.WriteElementString("AllowEMailAccess", .AllowEMailAccess.ToString)
                xtWriter.WriteElementString("AllowEMailAccessGroup", .AllowEMailAccessGroup)

                xtWriter.WriteElementString("chkShowCalendarOptions", .ShowCalendarOptions.ToString)
                xtWriter.WriteElementString("chkSendDelegateReport", .SendDelegateReport.ToString)
                xtWriter.WriteElementString("LowerCaseMail", .LowerCaseMail.ToString)
                xtWriter.WriteElementString("chkAllowTask", .AllowTask.ToString)
                xtWriter.WriteElementString("chkAllowCalendar", .AllowCalendar.ToString)
                xtWriter.WriteElementString("chkShowADPickerBn", .ShowADPickerBn.ToString)
                xtWriter.WriteElementString("chkShowCNOUSelector", .ShowCNOUSelector.ToString)
                xtWriter.WriteElementString("chkShowADGroupSelector", .ShowADGroupSelector.ToString)
                xtWriter.WriteElementString("chkShowOUSelector", .ShowOUSelector.ToString)
                xtWriter.WriteElementString("chkUseHTMFormat", .UseHTMFormat.ToString)
                xtWriter.WriteElementString("ResetOnResetAccount", .ResetOnResetAccount.ToString)
                xtWriter.WriteElementString("SaveOOFState", .SaveOOFState.ToString)
                xtWriter.WriteElementString("HideUserPreview", .HideUserPreview.ToString)
                xtWriter.WriteElementString("TemplateDir", .TemplateDir)
                xtWriter.WriteElementString("MailLogsOverMail", .MailLogsOverMail.ToString)
                xtWriter.WriteElementString("MailServer", .MailServer)
                xtWriter.WriteElementString("MailUser", .MailUser)
                xtWriter.WriteElementString("MailPass", tmpMailPass)
                xtWriter.WriteElementString("MailFrom", .MailFrom)
                xtWriter.WriteElementString("MailTo", .MailTo)
                xtWriter.WriteElementString("MailSubject", .MailSubject)

                xtWriter.WriteElementString("AllowScheduled", .AllowScheduled.ToString)
                xtWriter.WriteElementString("AllowDateTemplate", .AllowDateTemplate.ToString)
                xtWriter.WriteElementString("PublicFolderIsRessourceMailbox", .PublicFolderIsRessourceMailbox.ToString)
                ' Written exactly as stored; the reader turns non-numeric text into "15" when
                ' loading.
                xtWriter.WriteElementString("xtensionAttribut", .xtensionAttribut)

                ' Each list becomes a container element with one child per entry, matching the
                ' /DEFSubjects_DE/DEFSubject_DE path the reader selects. A list that is Nothing
                ' throws at Count and aborts the save.
                xtWriter.WriteStartElement("DEFSubjects_DE")
                For i As Integer = 0 To .DEFSubject_DE.Count - 1
                    xtWriter.WriteElementString("DEFSubject_DE", .DEFSubject_DE(i).ToString)
                Next
                xtWriter.WriteEndElement()


                xtWriter.WriteStartElement("DEFSubjects_EN")
                For i As Integer = 0 To .DEFSubject_EN.Count - 1
                    xtWriter.WriteElementString("DEFSubject_EN", .DEFSubject_EN(i).ToString)
                Next
                xtWriter.WriteEndElement()

                ' Closes the document
                xtWriter.WriteEndElement()

                ' The previous WriteEndElement closed the cioofSettings root. Flush pushes any
                ' buffered output into the StringWriter before its text is taken.
                xtWriter.Flush()
                'Nachricht in String umwandeln und zurückgeben
                xmlFinalString = sw.ToString
                ' The XML text is passed through xmlService_CreateCryptedString, the step the
                ' reader reverses first.
                xmlFinalString = xmlService_CreateCryptedString(xmlFinalString)
                Return xmlFinalString
            End With
        Catch ex As Exception
            ' Errors are traced and rethrown as a plain Exception carrying only the message.
            TraceUtils.WriteLine("Error: WriteMainSettingsToXml - " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function
#End Region

End Class
