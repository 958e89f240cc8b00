' Reads out-of-office appointments from the calendar of a service mailbox through the
' Independentsoft Exchange library and turns each one into a DB.UserPropertiesInfo entry. It also
' stores a list of temporary user addresses as a contact whose body carries encrypted XML. Both
' calendar readers page through FindItem 100 items at a time, raise BgwInfo for each further page
' and raise ReadDone once every page has been read. The XML writers and readers come in pairs that
' share element names and a ServiceVersion attribute, and each XML string is wrapped by
' xmlService_CreateCryptedString and unwrapped by xmlService_GetXmlFromCryptedString in a
' length-checked envelope. All service calls go through myServiceService, which InitServiceMailbox
' opens lazily when it is Nothing.
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Net

Partial Public Class clsWebService

    ''' <summary>
    ''' Returns one entry for each single appointment and one for each occurrence of each recurring
    ''' series found in the fixed date window. With a non-empty samAccountName, only subjects that
    ''' begin with that name, ignoring case, are kept, so "ab" also matches subjects that start with
    ''' "abc". A Nothing or empty name returns every appointment in the window.
    ''' </summary>
    Public Function Service_Appointments_Get(ByVal samAccountName As String) As List(Of DB.UserPropertiesInfo)
        ' myServiceMailbox is read on the next line, so it has to be set by the time
        ' InitServiceMailbox returns.
        If myServiceService Is Nothing Then InitServiceMailbox()
        Dim appointments As New List(Of DB.UserPropertiesInfo)

        Dim folder As New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Calendar, myServiceMailbox)

        Try
            ' For the current year Y, the window runs from 1 February of Y-1 to 30 November of
            ' Y+1. AddMonths gives the 30th because it clamps 31 December to the last day of
            ' November.
            Dim startDate = New Independentsoft.Exchange.IsGreaterThanOrEqualTo(Independentsoft.Exchange.AppointmentPropertyPath.StartTime, DateSerial(Date.Today.Year, 1, 1).AddMonths(-11))     'Appointments starting at least 11 months before the start of this year
            Dim endDate = New Independentsoft.Exchange.IsLessThanOrEqualTo(Independentsoft.Exchange.AppointmentPropertyPath.EndTime, DateSerial(Date.Today.Year, 12, 31).AddMonths(11))   'And ending at most 11 months after the end of this year

            Dim restriction As Object = Nothing      'Combining startdate, enddate and samAccountName (if provided)
            If Not String.IsNullOrEmpty(samAccountName) Then
                Dim subject = New Independentsoft.Exchange.Contains(Independentsoft.Exchange.ItemPropertyPath.Subject, samAccountName, Independentsoft.Exchange.ContainmentMode.Prefixed, Independentsoft.Exchange.ContainmentComparison.IgnoreCase)
                restriction = New Independentsoft.Exchange.And(startDate, endDate, subject)
            Else
                restriction = New Independentsoft.Exchange.And(startDate, endDate)
            End If

            Dim properties As New List(Of Independentsoft.Exchange.PropertyPath)
            properties.Add(Independentsoft.Exchange.ItemPropertyPath.Subject)                                   '"Subject" will be sAMAccountName|UserID
            properties.Add(Independentsoft.Exchange.AppointmentPropertyPath.Location)                           '"Location" holds the values separated by "|", to be parsed further
            properties.Add(Independentsoft.Exchange.AppointmentPropertyPath.StartTime)                          'cioofFrom
            properties.Add(Independentsoft.Exchange.AppointmentPropertyPath.EndTime)                            'cioofTo
            properties.Add(Independentsoft.Exchange.AppointmentPropertyPath.InstanceType)                       'Need to know if single or recurring appointment

            Dim i As Integer = 0
            Do While True
                ' Each pass asks for up to 100 items starting at offset i. i then moves to the
                ' offset that the server reports in the response.
                Dim view = New Independentsoft.Exchange.IndexedPageView(i, Independentsoft.Exchange.IndexBasePoint.Beginning, 100)  'Paged Search for Items - defined amount per page

                Dim response As Independentsoft.Exchange.FindItemResponse = myServiceService.FindItem(folder, properties, restriction, view)

                Dim AppsPage As Integer
                For AppsPage = 0 To response.Items.Count - 1
                    ' Items that are not appointments are skipped without any trace.
                    If TypeOf response.Items(AppsPage) Is Independentsoft.Exchange.Appointment Then
                        Dim appointment As New DB.UserPropertiesInfo        'Create UserPropertiesInfo
                        Dim tempAppointment = DirectCast(response.Items(AppsPage), Independentsoft.Exchange.Appointment)   'Types converted for convenience

                        ' For example, a Location of "x|7|On leave" splits into three parts:
                        ' CategoryID comes from "7" and Notes becomes "On leave", while part 0 is
                        ' never read. A Nothing Location becomes "", which splits into a single
                        ' empty part.
                        Dim appValues As String() = If(tempAppointment.Location, "").Split("|")    'Values separated by "|"
                        ' Each read is guarded on its own, so a Location with only one separator
                        ' still sets CategoryID. An index past the end, or a value that will not
                        ' convert, leaves the field at its default.
                        Try
                            appointment.CategoryID = appValues(1)                           'CategoryID
                        Catch ex As Exception
                        End Try
                        Try
                            appointment.Notes = appValues(2)                               'Notes
                        Catch ex As Exception
                        End Try

                        appointment.SAMAccountName = tempAppointment.Subject      'Subject
                        appointment.From = tempAppointment.StartTime               'cioofFrom
                        ' To is one day before EndTime. An appointment ending at 00:00 on day 6
                        ' gets To at 00:00 on day 5.
                        appointment.To = tempAppointment.EndTime.AddDays(-1)       'cioofTo

                        appointment.ExchangeID = tempAppointment.ItemId.Id      'ID needed to 1) Update Current OOF MasterAppointment and need to 2) determine bi-days

                        appointment.IsReadComplete = False

                        ' Only a series master is expanded. Any other InstanceType is added as one
                        ' entry built from the FindItem data.
                        If tempAppointment.InstanceType = Independentsoft.Exchange.InstanceType.Master Then
                            'Recurring Appointments -> get all occurrences (appointment day by day)
                            Dim mAppointment As Independentsoft.Exchange.Appointment = myServiceService.GetAppointment(response.Items(AppsPage).ItemId)       'Get "full" Appointment
                            ' The occurrence id is built once from the full master's id and change
                            ' key. Each pass then re-points it through Index, starting at 1.
                            Dim tAppointmentID As New Independentsoft.Exchange.OccurrenceItemId(mAppointment.ItemId.Id, mAppointment.ItemId.ChangeKey)
                            Dim adda As Boolean = False
                            ' At most 50 occurrences are read, so a longer series returns only its
                            ' first 50.
                            For occurance As Integer = 1 To 50                                           'Loop through possible occurances / up to 50
                                Try
                                    tAppointmentID.Index = occurance                                     'Change the occurance so the OccurrenceItemID will point to the right item
                                    Dim tAppointmentPropertiesInfo As New DB.UserPropertiesInfo          'Create tAppointmentPropertiesInfo as template
                                    ' Each occurrence starts as a clone of the master's entry, so
                                    ' SAMAccountName, CategoryID and Notes carry over. Only the
                                    ' dates, the id and the change key are replaced.
                                    tAppointmentPropertiesInfo = appointment.Clone

                                    Dim occurrence As Independentsoft.Exchange.Appointment = myServiceService.GetAppointment(tAppointmentID) 'Get "full" Appointment
                                    tAppointmentPropertiesInfo.From = occurrence.StartTime                                      'Define StartTime
                                    tAppointmentPropertiesInfo.To = occurrence.EndTime.AddDays(-1)                              'Define EndTime
                                    tAppointmentPropertiesInfo.ExchangeID = occurrence.ItemId.Id                                'ID needed to 1) Update Current OOF MasterAppointment
                                    ' This is the master's change key held in tAppointmentID, not
                                    ' the occurrence's own key.
                                    tAppointmentPropertiesInfo.ChangeKey = tAppointmentID.ChangeKey                             'For Update of occurance if necessary

                                    If tAppointmentPropertiesInfo IsNot Nothing Then
                                        adda = True
                                        appointments.Add(tAppointmentPropertiesInfo)                                            'Add the DB.UserPropertiesInfo object to List() of DB.UserPropertiesInfo objects.
                                    End If
                                Catch ex As Net.WebException
                                    ' A network failure is rethrown so that it reaches the outer
                                    ' WebException handler instead of being taken as the end of
                                    ' the series.
                                    Throw
                                Catch ex As Exception
                                    ' Any other exception here, not only an index past the series end,
                                    ' stops the loop and keeps the occurrences already added.
                                    Exit For                                                                'Skip the rest if exception occurred because occurence index too big for real occurances.
                                End Try
                            Next
                            ' If not even occurrence 1 could be read, the master entry with its
                            ' own dates stands in for the series. So every master yields at least
                            ' one entry.
                            If adda = False Then
                                appointments.Add(appointment)                           'Add Master if no occurance was active
                            End If
                        Else
                            'Single Appointments
                            If appointment IsNot Nothing Then
                                appointments.Add(appointment)       'Add the DB.UserPropertiesInfo object to List() of DB.UserPropertiesInfo objects.
                            End If
                        End If
                    End If
                Next

                ' IndexedPagingOffset is the offset where the next page starts. With 250 matches,
                ' the pages start at 0, 100 and 200, and BgwInfo fires twice, with 100/250 and
                ' 200/250. After the third page the offset of 250 equals the total and the loop
                ' ends.
                If response.IndexedPagingOffset < response.TotalItemsInView Then
                    i = response.IndexedPagingOffset
                    RaiseEvent BgwInfo(response.IndexedPagingOffset, response.TotalItemsInView)
                Else
                    Exit Do
                End If
            Loop

            ' ReadDone is raised only when every page has been read. An exception leaves the
            ' method before this point.
            RaiseEvent ReadDone()

            Return appointments

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            ' Only these two exception types are caught. Each is written to the console and
            ' replaced by a plain Exception that carries just the message, so callers lose the
            ' original type and its details. Any other exception passes through unchanged.
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex As Net.WebException
            Console.WriteLine("Error: " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' A lighter read of the same calendar: appointments that start on or after xDate and end no
    ''' later than 90 days after it, with no subject filter. Only Subject, StartTime and EndTime are
    ''' requested, so series are not expanded and CategoryID, Notes and ChangeKey keep their
    ''' defaults.
    ''' </summary>
    Public Function Service_Appointments_Get_ForSpecificDate(ByVal xDate As Date) As List(Of DB.UserPropertiesInfo)
        If myServiceService Is Nothing Then InitServiceMailbox()
        Dim tAppointments As New List(Of DB.UserPropertiesInfo)
        Dim folderID As New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Calendar, myServiceMailbox)

        Try
            Dim startDate = New Independentsoft.Exchange.IsGreaterThanOrEqualTo(Independentsoft.Exchange.AppointmentPropertyPath.StartTime, xDate)     'Appointments starting on or after xDate
            ' If xDate is 00:00 on day 1, an appointment ending at 00:00 on day 91 is kept. One
            ' that started the evening before xDate is dropped.
            Dim endDate = New Independentsoft.Exchange.IsLessThanOrEqualTo(Independentsoft.Exchange.AppointmentPropertyPath.EndTime, xDate.AddDays(90))   'And ending at most 90 days after xDate

            Dim restriction = New Independentsoft.Exchange.And(startDate, endDate)

            Dim properties As New List(Of Independentsoft.Exchange.PropertyPath)


            properties.Add(Independentsoft.Exchange.ItemPropertyPath.Subject)                                   '"Subject" will be sAMAccountName|UserID
            properties.Add(Independentsoft.Exchange.AppointmentPropertyPath.StartTime)                          'cioofFrom
            properties.Add(Independentsoft.Exchange.AppointmentPropertyPath.EndTime)                            'cioofTo

            Dim i As Integer = 0
            Do While True
                Dim view = New Independentsoft.Exchange.IndexedPageView(i, Independentsoft.Exchange.IndexBasePoint.Beginning, 100)  'Paged Search for Items - defined amount per page
                Dim response As Independentsoft.Exchange.FindItemResponse = myServiceService.FindItem(folderID, properties, restriction, view)

                Dim AppsPage As Integer
                For AppsPage = 0 To response.Items.Count - 1
                    If TypeOf response.Items(AppsPage) Is Independentsoft.Exchange.Appointment Then
                        Dim xAppointment As New DB.UserPropertiesInfo        'Create UserPropertiesInfo
                        Dim tempAppointment = DirectCast(response.Items(AppsPage), Independentsoft.Exchange.Appointment)   'Types converted for convenience

                        xAppointment.SAMAccountName = tempAppointment.Subject      'Subject
                        xAppointment.From = tempAppointment.StartTime               'cioofFrom
                        ' This applies the same one-day shift as Service_Appointments_Get, so
                        ' entries from both methods compare alike.
                        xAppointment.To = tempAppointment.EndTime.AddDays(-1)           'cioofTo
                        xAppointment.ExchangeID = tempAppointment.ItemId.Id        'ID needed to 1) Update Current OOF MasterAppointment and need to 2) determine bi-days

                        If xAppointment IsNot Nothing Then tAppointments.Add(xAppointment)       'Add the DB.UserPropertiesInfo object to List() of DB.UserPropertiesInfo objects.
                    End If
                Next

                ' Paging and BgwInfo progress work as in Service_Appointments_Get.
                If response.IndexedPagingOffset < response.TotalItemsInView Then
                    i = response.IndexedPagingOffset
                    RaiseEvent BgwInfo(response.IndexedPagingOffset, response.TotalItemsInView)
                Else
                    Exit Do
                End If
            Loop

            RaiseEvent ReadDone()

            Return tAppointments

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex As Net.WebException
            Console.WriteLine("Error: " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Encrypts the XML with handleCrypt.PassWord_Crypt and wraps it in a fixed header line plus a
    ''' marker that records the encrypted text's length. xmlService_GetXmlFromCryptedString relies
    ''' on that marker and length.
    ''' </summary>
    Private Function xmlService_CreateCryptedString(ByVal xmlString As String) As String
        Dim handleCrypt = New CryptEncrypt()
        Dim cryptedXMLstring As String
        Dim theString As String = ""
        Try
            ' encrypt only BODY String (XML element RE: Staff)
            cryptedXMLstring = handleCrypt.PassWord_Crypt(xmlString)
            ' The header is a fixed warning line. The reader's regex looks for the marker anywhere
            ' in the string, so it skips this line.
            theString = "CI-Out-of-Office Manager Service Element - - - DO NOT CHANGE!!" & vbCrLf
            ' The doubled braces are literal braces in String.Format. Encrypted text of 12
            ' characters produces "{oofItemStart:12}" followed by the text and "{oofItemEnd}".
            theString += String.Format("{{oofItemStart:{0}}}{1}{{oofItemEnd}}", cryptedXMLstring.Length.ToString, cryptedXMLstring)

        Catch ex As Exception
            ' Any failure is traced and rethrown as a plain Exception with only the message.
            TraceUtils.WriteLine("Error: xmlServiceCreateCryptedString - " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
        Return theString
    End Function

    ''' <summary>
    ''' Reverses xmlService_CreateCryptedString. It finds the marker, checks the recorded length
    ''' against the captured text and passes that text to handleCrypt.PassWord_EnCrypt. A missing
    ''' marker or a length mismatch is only traced and yields an empty string, which makes the
    ''' callers' LoadXml fail.
    ''' </summary>
    Private Function xmlService_GetXmlFromCryptedString(ByVal cryptedString As String) As String
        Dim handleCrypt = New CryptEncrypt()
        Dim xmlString As String = ""
        Try
            ' Group 1 takes one character that is not "}" followed by digits. Group 2 takes
            ' everything up to the next "{" or the end. For "{oofItemStart:5}abcde{oofItemEnd}",
            ' the groups are "5" and "abcde".
            Dim extractXml = New Regex("\{oofItemStart:([^\}]\d*)\}([^{]+)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim match = extractXml.Match(cryptedString)
            If match.Success Then
                ' A FormatException or OverflowException from Convert.ToInt32 is not an
                ' ArgumentException, so it leaves this method without the trace below.
                Dim supposedLen = Convert.ToInt32(match.Groups(1).Value)
                Dim cryptString = match.Groups(2).Value
                ' Group 2 stops at the first "{", so encrypted text containing that character
                ' would be cut short and fail this check.
                If (supposedLen = cryptString.Length) Then
                    ' decrypt only the special string (XML element) RE: Staff
                    Try
                        xmlString = handleCrypt.PassWord_EnCrypt(cryptString)
                    Catch ex As Exception
                        TraceUtils.WriteLine("Error: xmlServiceGetXmlFromCryptedString (RegEx) - crypted string could not get uncrypted.")
                        Throw New Exception(ex.Message.ToString)
                    End Try
                Else
                    TraceUtils.WriteLine("Error: xmlServiceGetXmlFromCryptedString (RegEx) - Supposed length does not match length of crypted string. Seems like values have been changed.")
                End If
            Else
                TraceUtils.WriteLine("Error: xmlServiceGetXmlFromCryptedString (RegEx) - Search Pattern ""{oofItemStart:123}xxx{oofItemEnd}"" not found.")
            End If

        Catch ex As ArgumentException
            ' Only ArgumentException is handled here, such as one raised by the Regex constructor
            ' for a bad pattern.
            TraceUtils.WriteLine("Error: xmlServiceGetXmlFromCryptedString (RegEx) - " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
        Return xmlString

    End Function

    ''' <summary>
    ''' Writes the fields of app as a cioofAppointment document and wraps it with
    ''' xmlService_CreateCryptedString. xmlService_XmlToAppointment reads the same element names
    ''' back.
    ''' </summary>
    Private Function xmlService_AppointmentToXml(ByVal app As DB.UserPropertiesInfo) As String
        Dim theString As New StringWriter()
        Dim result As String
        Try
            With New XmlTextWriter(theString)
                .Formatting = xmlFormattingExchange
                .WriteStartDocument()
                .WriteStartElement("cioofAppointment")
                ' xmlService_XmlToAppointment accepts only "1.0" here, so this field decides
                ' whether the output can be read back.
                .WriteAttributeString("ServiceVersion", xmlServiceVersion)

                'Build XML
                .WriteElementString("Id", app.Id.ToString)
                .WriteElementString("SAMAccountName", app.SAMAccountName)
                ' ToShortDateString drops the time and uses the current culture's format. Reading
                ' back with Convert.ToDateTime needs the same culture.
                .WriteElementString("From", app.From.ToShortDateString)
                .WriteElementString("To", app.To.ToShortDateString)
                .WriteElementString("UserTimezone", app.UserTimezone)
                .WriteElementString("Forward", app.Forward)
                .WriteElementString("ForwardDGN", app.ForwardDGN)
                .WriteElementString("Category", app.Category)
                .WriteElementString("CategoryID", app.CategoryID.ToString)
                .WriteElementString("ForwardInfoOnly", app.ForwardInfoOnly.ToString)
                .WriteElementString("ToMeToo", app.ToMeToo.ToString)
                .WriteElementString("Notes", app.Notes)
                .WriteElementString("NoteXtnd", app.NoteXtnd)
                ' givenName and sn are always written empty, and the reader never reads them.
                .WriteElementString("givenName", "")
                .WriteElementString("sn", "")
                .WriteElementString("OutOfOffice", app.OutOfOffice.ToString)
                .WriteElementString("TFrom", app.TFrom)
                .WriteElementString("TTo", app.TTo)
                .WriteElementString("Template", app.Template)
                .WriteElementString("ExtSend", app.ExtSend.ToString)
                .WriteElementString("AppointmentType", app.AppointmentType.ToString)

                ' WriteEndElement closes the root. Flush moves the writer's buffered text into the
                ' StringWriter before ToString reads it.
                .WriteEndElement()
                .Flush()

                ' The target is a StringWriter, so the declaration written by WriteStartDocument
                ' names utf-16.
                result = theString.ToString()
                result = xmlService_CreateCryptedString(result)
            End With
            Return result

        Catch ex As Exception
            TraceUtils.WriteLine("Error: AppointmentToXml - " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Unwraps and decrypts the envelope, loads the XML and copies each element into a new
    ''' DB.UserPropertiesInfo. Every failure, including a wrong version, comes out as a plain
    ''' Exception after a trace.
    ''' </summary>
    Private Function xmlService_XmlToAppointment(ByVal xmlString As String) As DB.UserPropertiesInfo
        Dim xAppointment As New DB.UserPropertiesInfo
        Dim xml As New XmlDocument
        ' With no XmlResolver, LoadXml does not fetch external entities or DTDs named in the text.
        xml.XmlResolver = Nothing

        Try
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)

            xml.LoadXml(xmlString)
            ' If the root or the attribute is missing, SelectSingleNode returns Nothing and .Value
            ' throws, which the catch below wraps. Inside this method the local name hides the
            ' class member of the same name.
            Dim xmlServiceVersion As String = xml.SelectSingleNode("/cioofAppointment/@ServiceVersion").Value
            If xmlServiceVersion = "1.0" Then
                'if xmlServiceVersion = "1.0", then read out the values
                xAppointment.Id = Convert.ToInt32(xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/Id"))
                xAppointment.SAMAccountName = xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/SAMAccountName")
                ' Convert.ToDateTime parses with the current culture, which must match the one
                ' used by ToShortDateString when the XML was written.
                xAppointment.From = Convert.ToDateTime(xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/From"))
                xAppointment.To = Convert.ToDateTime(xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/To"))
                xAppointment.UserTimezone = xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/UserTimezone")
                xAppointment.Forward = xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/Forward")
                xAppointment.ForwardDGN = xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/ForwardDGN")
                xAppointment.Category = xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/Category")
                xAppointment.CategoryID = Convert.ToInt32(xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/CategoryID"))
                xAppointment.ForwardInfoOnly = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/ForwardInfoOnly"))
                xAppointment.ToMeToo = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/ToMeToo"))
                xAppointment.Notes = xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/Notes")
                xAppointment.NoteXtnd = xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/NoteXtnd")
                xAppointment.OutOfOffice = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/OutOfOffice"))
                xAppointment.TFrom = xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/TFrom")
                xAppointment.TTo = xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/TTo")
                xAppointment.Template = xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/Template")
                xAppointment.ExtSend = Convert.ToInt32(xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/ExtSend"))
                xAppointment.AppointmentType = Convert.ToInt32(xmlService_ReadXmlSingleNodeInnerText(xml, "/cioofAppointment/AppointmentType"))
            Else
                Dim xErrorMsg As String = "Error: XmlToAppointment - Service Version unknown"
                TraceUtils.WriteLine(xErrorMsg)
                ' The handler below catches this exception too, so the version message is traced
                ' twice and wrapped again.
                Throw New Exception(xErrorMsg)
            End If

        Catch ex As Exception
            TraceUtils.WriteLine("Error: XmlToAppointment - " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try

        Return xAppointment
    End Function

    ''' <summary>
    ''' A list of two addresses yields two tempOofUser elements, each with one eMail child. An empty
    ''' list yields only the root. The result is then wrapped like the appointment XML.
    ''' </summary>
    Private Function xmlService_TempOofUsersToXml(ByVal tempOofUsers As List(Of String)) As String
        Dim theString As New StringWriter()
        Dim result As String

        Try
            With New XmlTextWriter(theString)
                .Formatting = xmlFormattingExchange
                .WriteStartDocument()
                .WriteStartElement("cioofTempOofUsers")
                .WriteAttributeString("ServiceVersion", xmlServiceVersion)

                'write out all temp Oof Users
                For i = 0 To tempOofUsers.Count - 1
                    .WriteStartElement("tempOofUser")
                    .WriteElementString("eMail", tempOofUsers(i))
                    .WriteEndElement()
                Next

                .WriteEndElement()
                .Flush()
                result = theString.ToString()
                result = xmlService_CreateCryptedString(result)
            End With
            Return result

        Catch ex As Exception
            TraceUtils.WriteLine("Error: xmlService_TempOofUsersToXml - " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Returns the eMail texts in document order, mirroring xmlService_TempOofUsersToXml.
    ''' </summary>
    Private Function xmlService_XmlToTempOofUsers(ByVal xmlString As String) As List(Of String)
        Dim retList As New List(Of String)
        Dim xml As New XmlDocument
        xml.XmlResolver = Nothing

        Try
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)
            xml.LoadXml(xmlString)
            Dim xmlServiceVersion As String = xml.SelectSingleNode("/cioofTempOofUsers/@ServiceVersion").Value

            If xmlServiceVersion = "1.0" Then
                'if xmlServiceVersion = "1.0", then read out the values
                Dim xmlNodes = xml.SelectNodes("/cioofTempOofUsers/tempOofUser")
                For Each oneNode As XmlNode In xmlNodes
                    ' A tempOofUser without an eMail child makes SelectSingleNode return Nothing,
                    ' and the resulting exception is wrapped by the catch below.
                    retList.Add(oneNode.SelectSingleNode("eMail").InnerText)
                Next
            Else
                Dim xErrorMsg As String = "Error: xmlService_XmlToTempOofUsers - Service Version unknown"
                TraceUtils.WriteLine(xErrorMsg)
                Throw New Exception(xErrorMsg)
            End If

        Catch ex As Exception
            TraceUtils.WriteLine("Error: xmlService_XmlToTempOofUsers - " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try

        Return retList
    End Function

    ''' <summary>
    ''' Replaces the stored list by deleting the existing entry and then creating one contact whose
    ''' plain-text body holds the envelope from xmlService_TempOofUsersToXml. It returns True after
    ''' CreateItem. If the delete throws, the method exits early and returns False without creating
    ''' anything.
    ''' </summary>
    Public Function Service_TempOofUsers_Create(ByVal users As List(Of String)) As Boolean
        Try
            Service_TempOofUsers_Delete()
        Catch ex As Exception
            Exit Function
        End Try

        Try
            If myServiceService Is Nothing Then InitServiceMailbox()
            Dim serviceTempOofUser_Create As Independentsoft.Exchange.Contact
            Dim itemid As Independentsoft.Exchange.ItemId
            ' This fixed address serves as the contact's email, subject and surname, so the
            ' contact is known only by this one value.
            Dim email As String = "_ci-oof-temp-users@defaultdomain.com"
            Dim xml As String

            ' This mailbox comes from the settings, not from myServiceMailbox, so it need not be
            ' the mailbox whose calendar the readers above use.
            Dim mailbox As New Independentsoft.Exchange.Mailbox(modConvert4to5.cSettings.EWSMail)
            Dim folderId As New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Contacts, mailbox)

            'Check if Contact with eMail already exists....
            Dim restriction = New Independentsoft.Exchange.IsEqualTo(Independentsoft.Exchange.ContactPropertyPath.Email1Address, email)

            Dim i As Integer = 0
            Do While True
                Dim view = New Independentsoft.Exchange.IndexedPageView(i, Independentsoft.Exchange.IndexBasePoint.Beginning, 100)  'Paged Search for Items - defined amount per page

                Dim response As Independentsoft.Exchange.FindItemResponse = myServiceService.FindItem(folderId, Independentsoft.Exchange.AppointmentPropertyPath.AllPropertyPaths, restriction, view)

                If response.IndexedPagingOffset < response.TotalItemsInView Then
                    i = response.IndexedPagingOffset
                    RaiseEvent BgwInfo(response.IndexedPagingOffset, response.TotalItemsInView)
                Else
                    Exit Do
                End If
            Loop

            'at this point, create contact
            serviceTempOofUser_Create = New Independentsoft.Exchange.Contact
            serviceTempOofUser_Create.Email1Address = email
            serviceTempOofUser_Create.Subject = email
            serviceTempOofUser_Create.Surname = email
            serviceTempOofUser_Create.FileAsMapping = Independentsoft.Exchange.FileAsMapping.SurnameCommaGivenName
            serviceTempOofUser_Create.Email1Type = "SMTP"

            xml = xmlService_TempOofUsersToXml(users)
            serviceTempOofUser_Create.Body = New Independentsoft.Exchange.Body(xml)
            ' Plain text keeps the header line and the envelope braces exactly as written.
            ' xmlService_GetXmlFromCryptedString needs them for its marker and length check.
            serviceTempOofUser_Create.Body.Type = Independentsoft.Exchange.BodyType.Text
            itemid = myServiceService.CreateItem(serviceTempOofUser_Create, folderId)

            Return True

        Catch ex As Independentsoft.Exchange.ServiceRequestException
            ' The handling matches the calendar readers. An exception from
            ' xmlService_TempOofUsersToXml is already a plain Exception and passes through
            ' unchanged.
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex As Net.WebException
            Console.WriteLine("Error: " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function

End Class
