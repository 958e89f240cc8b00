' Reads calendar items from the service mailbox through the Exchange web service client, pages
' through results 100 at a time and turns each hit into a UserPropertiesInfo record, expanding
' recurring masters into up to 50 occurrences. A second set of private helpers serializes such
' records, or a list of e-mail strings, into XML, encrypts it with CryptEncrypt inside a
' length-tagged text block, and reverses the process on reading. The create routine for the
' temporary user list stores that block as the plain-text body of a contact in the configured
' mailbox's contacts folder, after first calling the delete routine. The read methods set up the
' shared service objects on first use, report paging progress through BgwInfo and signal
' completion through ReadDone.
Imports Independentsoft.Exchange
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.XPath
Imports Update4to5.DB
Partial Public Class clsWebService
	'### Service xml Helper
    '### XML Settings End

    Public Function Service_Appointments_Get(ByVal samAccountName As String) As List(Of UserPropertiesInfo)

        ' The service client and mailbox are shared across calls and set up on first use, so the
        ' first read or create call pays for the connection setup.
        If myServiceService Is Nothing Then
            InitServiceMailbox()
        End If

        ' Stays unassigned only when a handled exception is rethrown; the only path that reaches
        ' Return sets it from the collected list.
        Dim ret As List(Of UserPropertiesInfo)
        Dim oofAppointments As New List(Of UserPropertiesInfo)
        Dim folderId As New StandardFolderId(StandardFolder.Calendar, myServiceMailbox)

        Try
            Dim startPath As UnindexedPropertyPath = AppointmentPropertyPath.StartTime
            Dim endPath As UnindexedPropertyPath = AppointmentPropertyPath.EndTime

            ' For a current year Y, DateSerial gives January 1 of Y, and minus 11 months gives
            ' February 1 of Y-1; the end is December 31 of Y plus 11 months, which clamps to
            ' November 30 of Y+1 because November has no 31st.
            Dim startDate As Date = DateSerial(Date.Today.Year, 1, 1).AddMonths(-11)
            Dim endDate As Date = DateSerial(Date.Today.Year, 12, 31).AddMonths(11)
            ' Both bounds must hold, so an appointment that starts before the window or ends after
            ' it is left out even if it overlaps the window.
            Dim startRestriction As New IsGreaterThanOrEqualTo(startPath, startDate)
            Dim endRestriction As New IsLessThanOrEqualTo(endPath, endDate)

            Dim restriction As Object = Nothing
            If Not String.IsNullOrEmpty(samAccountName) Then
                ' Case-insensitive substring match on the subject, so a short account name also
                ' matches any longer subject that contains it.
                Dim subjectRestriction As New Contains(ItemPropertyPath.Subject, samAccountName, ContainmentMode.Substring, ContainmentComparison.IgnoreCase)
                restriction = New [And](startRestriction, endRestriction, subjectRestriction)
            Else
                restriction = New [And](startRestriction, endRestriction)
            End If

            ' Only these properties are requested from FindItem; Location carries the category and
            ' notes, and InstanceType decides whether the item is expanded as a recurring master.
            Dim restrictionProperties As IList(Of PropertyPath) = New List(Of PropertyPath)
            restrictionProperties.Add(ItemPropertyPath.Subject)
            restrictionProperties.Add(AppointmentPropertyPath.Location)
            restrictionProperties.Add(AppointmentPropertyPath.StartTime)
            restrictionProperties.Add(AppointmentPropertyPath.EndTime)
            restrictionProperties.Add(AppointmentPropertyPath.InstanceType)

            ' Paging offset for the next request; each response reports where the next page
            ' begins.
            Dim d As Integer = 0

            Do
                ' Asks for at most 100 items starting at offset d, counted from the start of the
                ' result set.
                Dim view As IndexedPageView = New IndexedPageView(d, IndexBasePoint.Beginning, 100)
                Dim response As FindItemResponse = myServiceService.FindItem(folderId, restrictionProperties, restriction, view)

                For i = 0 To response.Items.Count - 1
                    ' Items in the calendar that are not appointments are skipped.
                    If TypeOf response.Items(i) Is Appointment Then
                        Dim oofAppointment As New DB.UserPropertiesInfo
                        Dim cAppointment As Appointment = response.Items(i)

                        ' Location is treated as a pipe-separated string whose second and third
                        ' fields hold the category id and notes; a null Location becomes an empty
                        ' string so Split still works. Example: "x|7|Holiday" gives CategoryID 7
                        ' and Notes "Holiday".
                        Dim arrLocation() As String = If(cAppointment.Location, "").Split("|")

                        ' A missing or non-numeric second field throws and is swallowed, leaving
                        ' CategoryID at its default.
                        Try
                            oofAppointment.CategoryID = CInt(arrLocation(1))
                        Catch ex As Exception
                        End Try

                        ' Likewise, fewer than three fields leaves Notes at its default.
                        Try
                            oofAppointment.Notes = arrLocation(2)
                        Catch ex As Exception
                        End Try
                        ' The subject is taken as the account name.
                        oofAppointment.SAMAccountName = cAppointment.Subject
                        oofAppointment.From = cAppointment.StartTime
                        ' The end is pulled back one day: an appointment ending at midnight of the
                        ' 11th yields a To of midnight on the 10th.
                        oofAppointment.To = cAppointment.EndTime.AddDays(-1)
                        oofAppointment.ExchangeID = cAppointment.ItemId.Id
                        oofAppointment.IsReadComplete = False
                        ' A recurring master is replaced by its individual occurrences; any other
                        ' instance type is added as read.
                        If cAppointment.InstanceType = InstanceType.Master Then 'Check for RecurringMaster Item
                            'Evaluate Occurrence 1-50
                            Dim cApp As Appointment = myServiceService.GetAppointment(response.Items(i).ItemId)
                            ' Occurrence ids are built from the master's id and change key, and
                            ' only the index changes between requests.
                            Dim cOccurence As New OccurrenceItemId(cApp.ItemId.Id, cApp.ItemId.ChangeKey)
                            Dim added As Boolean = False
                            ' Occurrences are probed by index 1 to 50, and the loop stops at the
                            ' first failing request other than a WebException, so at most 50
                            ' occurrences per series are returned and a gap ends the scan.
                            For occ As Integer = 1 To 50
                                Try
                                    cOccurence.Index = occ
                                    Dim oofAppointmentOcc As New DB.UserPropertiesInfo
                                    ' Each occurrence starts from a copy of the master record, so
                                    ' category, notes and account name carry over; only the dates
                                    ' and ids are replaced.
                                    oofAppointmentOcc = oofAppointment.Clone()
                                    Dim cAppointmentOcc As Appointment = myServiceService.GetAppointment(cOccurence)

                                    oofAppointmentOcc.From = cAppointmentOcc.StartTime
                                    oofAppointmentOcc.To = cAppointmentOcc.EndTime.AddDays(-1)
                                    oofAppointmentOcc.ExchangeID = cAppointmentOcc.ItemId.Id
                                    ' The change key stored is the one given to the occurrence id,
                                    ' that is the master's, not the occurrence's own.
                                    oofAppointmentOcc.ChangeKey = cOccurence.ChangeKey

                                    If oofAppointmentOcc IsNot Nothing Then
                                        added = True
                                        oofAppointments.Add(oofAppointmentOcc)
                                    End If
                                Catch ex As WebException
                                    ' Network failures are not treated as the end of the series;
                                    ' they leave the method through the outer WebException
                                    ' handler.
                                    Throw
                                Catch ex As Exception
                                    Exit For
                                End Try
                            Next
                            ' When no occurrence could be read, the master record is kept so the
                            ' series is not lost entirely.
                            If added = False Then
                                'if something went wrong add Master ONLY
                                oofAppointments.Add(oofAppointment)
                            End If
                        Else
                            If oofAppointment IsNot Nothing Then
                                oofAppointments.Add(oofAppointment)
                            End If
                        End If
                    End If
                Next

                ' IndexedPagingOffset is the offset after the returned page, so once it reaches
                ' the total no more pages exist. Example: 250 matches give offsets 100, 200 and
                ' 250, and the third response ends the loop.
                If response.IndexedPagingOffset >= response.TotalItemsInView Then
                    Exit Do
                Else
                    d = response.IndexedPagingOffset
                    ' Progress is reported only between pages, not after the final one.
                    RaiseEvent BgwInfo(response.IndexedPagingOffset, response.TotalItemsInView)
                End If
            Loop

            ' Raised once after all pages are read and before the list is returned.
            RaiseEvent ReadDone()
            ret = oofAppointments

        Catch e As ServiceRequestException
            ' Service faults are written to the console, with the server's XML detail, and
            ' rethrown as a plain Exception carrying only the message; other exception types
            ' propagate unchanged.
            Console.WriteLine("Error: " + e.Message)
            Console.WriteLine("Error: " + (e).XmlMessage)
            Throw New System.Exception(e.Message.ToString())

        Catch e As WebException
            Console.WriteLine("Error: " + CType(e.Message, String))
            Throw New System.Exception(e.Message.ToString())

        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Lists appointments whose start is on or after xDate and whose end is on or before xDate plus
    ''' 90 days. It uses the same paging, progress events and error handling as the account-filtered
    ''' reader, but without subject filtering, Location parsing or recurring-series expansion.
    ''' </summary>
    Public Function Service_Appointments_Get_ForSpecificDate(ByVal xDate As DateTime) As List(Of UserPropertiesInfo)

        If myServiceService Is Nothing Then
            InitServiceMailbox()
        End If

        Dim ret As List(Of UserPropertiesInfo)
        Dim oofAppointments As New List(Of UserPropertiesInfo)
        Dim folderId As New StandardFolderId(StandardFolder.Calendar, myServiceMailbox)

        Try
            Dim startPath As UnindexedPropertyPath = AppointmentPropertyPath.StartTime
            Dim endPath As UnindexedPropertyPath = AppointmentPropertyPath.EndTime

            ' Example: for xDate at midnight on day D, an appointment qualifies only if it starts
            ' at or after that moment and ends no later than midnight of D+90; one that began the
            ' day before D is excluded.
            Dim startRestriction As New IsGreaterThanOrEqualTo(startPath, xDate)
            Dim endRestriction As New IsLessThanOrEqualTo(endPath, xDate.AddDays(90))

            Dim restriction As New [And](startRestriction, endRestriction)

            ' Only subject and times are requested, so category, notes and instance type stay at
            ' their defaults on the returned records.
            Dim restrictionProperties As IList(Of PropertyPath) = New List(Of PropertyPath)
            restrictionProperties.Add(ItemPropertyPath.Subject)
            restrictionProperties.Add(AppointmentPropertyPath.StartTime)
            restrictionProperties.Add(AppointmentPropertyPath.EndTime)


            Dim d As Integer = 0

            Do
                Dim view As IndexedPageView = New IndexedPageView(d, IndexBasePoint.Beginning, 100)
                Dim response As FindItemResponse = myServiceService.FindItem(folderId, restrictionProperties, restriction, view)

                For i = 0 To response.Items.Count - 1
                    If TypeOf response.Items(i) Is Appointment Then
                        Dim oofAppointment As New DB.UserPropertiesInfo
                        Dim cAppointment As Appointment = response.Items(i)

                        oofAppointment.SAMAccountName = cAppointment.Subject
                        oofAppointment.From = cAppointment.StartTime
                        ' Same one-day pull-back of the end time as in the other reader, so To
                        ' values from both methods are comparable.
                        oofAppointment.To = cAppointment.EndTime.AddDays(-1)
                        oofAppointment.ExchangeID = cAppointment.ItemId.Id
                        If oofAppointment IsNot Nothing Then
                            oofAppointments.Add(oofAppointment)
                        End If
                    End If
                Next

                If response.IndexedPagingOffset >= response.TotalItemsInView Then
                    Exit Do
                Else
                    d = response.IndexedPagingOffset
                    RaiseEvent BgwInfo(response.IndexedPagingOffset, response.TotalItemsInView)

                End If
            Loop

            RaiseEvent ReadDone()
            ret = oofAppointments

        Catch e As ServiceRequestException
            Console.WriteLine("Error: " + e.Message)
            Console.WriteLine("Error: " + (e).XmlMessage)
            Throw New System.Exception(e.Message.ToString())

        Catch e As WebException
            Console.WriteLine("Error: " + CType(e.Message, String))
            Throw New System.Exception(e.Message.ToString())

        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Encrypts the XML with CryptEncrypt and wraps it as a fixed header line followed by
    ''' "{oofItemStart:&lt;length&gt;}&lt;ciphertext&gt;{oofItemEnd}";
    ''' xmlService_GetXmlFromCryptedString relies on exactly this layout.
    ''' </summary>
    Private Function xmlService_CreateCryptedString(ByVal xmlString As String) As String
        Dim ret As String
        Dim cE As New CryptEncrypt
        Dim tXmlEncrypted As String
        Dim tString As String = ""

        Try
            tXmlEncrypted = cE.PassWord_Crypt(xmlString)
            tString = "CI-Out-of-Office Manager Service Element - - - DO NOT CHANGE!!" & vbNewLine
            ' The length prefix counts the characters of the encrypted text, which lets the reader
            ' detect a truncated or edited payload; a 40-character ciphertext is written after
            ' "{oofItemStart:40}".
            tString = tString + "{oofItemStart:" + tXmlEncrypted.Length.ToString + "}" + tXmlEncrypted + "{oofItemEnd}"
            ret = tString
        Catch ex As Exception
            TraceUtils.WriteLine("Error: xmlServiceCreateCryptedString - " + ex.Message)
            Throw New System.Exception(ex.Message.ToString())
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Reverses xmlService_CreateCryptedString: it finds the first length-tagged block anywhere in
    ''' the text, checks the length and decrypts. A missing block or a length mismatch is only
    ''' traced and yields an empty string, which makes the later LoadXml call in the callers fail.
    ''' </summary>
    Private Function xmlService_GetXmlFromCryptedString(ByVal cryptedString As String) As String
        Dim ret As String
        Dim cE As New CryptEncrypt
        Dim tXml As String = ""

        Try
            ' Group 1 takes the length tag, and group 2 takes everything up to the next '{', so
            ' the payload ends at "{oofItemEnd}" and must itself contain no '{'. Singleline lets
            ' the payload span line breaks, and the header line before the tag is ignored.
            Dim regExPattern As String = "\{oofItemStart:([^\}]\d*)\}([^{]+)" ' {oofItemStart:123}xxx
            Dim reg As Regex = New Regex(regExPattern, (RegexOptions.IgnoreCase Or RegexOptions.Singleline))
            Dim m As Match = reg.Match(cryptedString)

            If m.Success Then
                ' Example: "{oofItemStart:40}" followed by 40 payload characters passes the check,
                ' while 39 or 41 characters fail it.
                Dim tXmlLength As Integer = Convert.ToInt32(m.Groups(1).Value)
                Dim tXmlCrypted As String = m.Groups(2).Value
                If tXmlLength = tXmlCrypted.Length Then 'check 1
                    Try
                        tXml = cE.PassWord_EnCrypt(tXmlCrypted)
                    Catch ex As Exception
                        TraceUtils.WriteLine("Error: xmlServiceGetXmlFromCryptedString (RegEx) - crypted string could not get uncrypted.")
                        Throw New System.Exception(ex.Message.ToString())
                    End Try
                Else
                    TraceUtils.WriteLine("Error: xmlServiceGetXmlFromCryptedString (RegEx) - Supposed length does not match length of crypted string. Seems like values have been changed.")
                End If
            Else
                TraceUtils.WriteLine("Error: xmlServiceGetXmlFromCryptedString (RegEx) - Search Pattern ""{oofItemStart:123}xxx{oofItemEnd}"" not found.")
            End If
        Catch ex As ArgumentException
            ' Only ArgumentException is wrapped here; a failed integer conversion of the length
            ' tag surfaces as its own exception type.
            TraceUtils.WriteLine("Error: xmlServiceGetXmlFromCryptedString (RegEx) - " + ex.Message)
            Throw New System.Exception(ex.Message.ToString())
        End Try

        ret = tXml
        Return ret
    End Function

    ''' <summary>
    ''' Serializes the record to a cioofAppointment XML document and returns it in encrypted,
    ''' length-tagged form; xmlService_XmlToAppointment reads it back.
    ''' </summary>
    Private Function xmlService_AppointmentToXml(ByVal app As DB.UserPropertiesInfo) As String
        Dim ret As String
        Dim sjob As New System.IO.StringWriter

        Dim xmlString As String

        Try
            Dim writer As New XmlTextWriter(sjob)
            writer.Formatting = xmlFormattingExchange
            writer.WriteStartDocument()
            writer.WriteStartElement("cioofAppointment")
            ' The reader accepts only ServiceVersion "1.0", so xmlServiceVersion must hold that
            ' value for written items to be readable again.
            writer.WriteAttributeString("ServiceVersion", xmlServiceVersion)
            writer.WriteElementString("Id", app.Id.ToString)
            writer.WriteElementString("SAMAccountName", app.SAMAccountName)
            ' Dates are written as short date strings in the current culture, dropping the time
            ' part; the reader parses them with the current culture too, so the writer and reader
            ' must share a culture.
            writer.WriteElementString("From", app.From.ToShortDateString)
            writer.WriteElementString("To", app.To.ToShortDateString)
            writer.WriteElementString("UserTimezone", app.UserTimezone)
            writer.WriteElementString("Forward", app.Forward)
            writer.WriteElementString("ForwardDGN", app.ForwardDGN)
            writer.WriteElementString("Category", app.Category)
            writer.WriteElementString("CategoryID", app.CategoryID.ToString)
            writer.WriteElementString("ForwardInfoOnly", app.ForwardInfoOnly.ToString)
            writer.WriteElementString("ToMeToo", app.ToMeToo.ToString)
            writer.WriteElementString("Notes", app.Notes)
            writer.WriteElementString("NoteXtnd", app.NoteXtnd)
            ' givenName and sn are always written empty and are not read back.
            writer.WriteElementString("givenName", "")
            writer.WriteElementString("sn", "")
            writer.WriteElementString("OutOfOffice", app.OutOfOffice.ToString)
            writer.WriteElementString("TFrom", app.TFrom)
            writer.WriteElementString("TTo", app.TTo)
            writer.WriteElementString("Template", app.Template)
            writer.WriteElementString("ExtSend", app.ExtSend.ToString)
            writer.WriteElementString("AppointmentType", app.AppointmentType.ToString)
            writer.WriteEndElement()
            writer.Flush()

            xmlString = sjob.ToString
            xmlString = xmlService_CreateCryptedString(xmlString)
            ret = xmlString

        Catch ex As Exception
            TraceUtils.WriteLine("Error: AppointmentToXml - " + ex.Message)
            Throw New System.Exception(ex.Message.ToString())
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Decrypts the text, loads it as XML and maps each element back onto a new record. Any
    ''' failure, including a missing ServiceVersion attribute, a wrong version or an unconvertible
    ''' value, is traced and rethrown as a plain Exception. ExchangeID and ChangeKey are not part of
    ''' the XML and stay at their defaults.
    ''' </summary>
    Private Function xmlService_XmlToAppointment(ByVal xmlString As String) As DB.UserPropertiesInfo
        Dim ret As New DB.UserPropertiesInfo
        Dim doc As New XmlDocument

        Try
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)
            doc.LoadXml(xmlString)

            ' If the attribute is absent, SelectSingleNode returns Nothing and reading Value
            ' throws, which the Catch below turns into a plain Exception.
            If doc.SelectSingleNode("/cioofAppointment/@ServiceVersion").Value = "1.0" Then
                ret.Id = Convert.ToInt32(xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/Id"))
                ret.SAMAccountName = xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/SAMAccountName")
                ret.From = Convert.ToDateTime(xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/From"))
                ret.To = Convert.ToDateTime(xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/To"))
                ret.UserTimezone = xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/UserTimezone")
                ret.Forward = xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/Forward")
                ret.ForwardDGN = xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/ForwardDGN")
                ret.Category = xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/Category")
                ret.CategoryID = Convert.ToInt32(xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/CategoryID"))
                ret.ForwardInfoOnly = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/ForwardInfoOnly"))
                ret.ToMeToo = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/ToMeToo"))
                ret.Notes = xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/Notes")
                ret.NoteXtnd = xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/NoteXtnd")
                ret.OutOfOffice = Convert.ToBoolean(xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/OutOfOffice"))
                ret.TFrom = xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/TFrom")
                ret.TTo = xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/TTo")
                ret.Template = xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/Template")
                ret.ExtSend = Convert.ToInt32(xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/ExtSend"))
                ret.AppointmentType = Convert.ToInt32(xmlService_ReadXmlSingleNodeInnerText(doc, "/cioofAppointment/AppointmentType"))
            Else
                Dim errService As String = "Error: XmlToAppointment - Service Version unknown"
                TraceUtils.WriteLine(errService)
                ' This exception is caught by the Catch below, so a version error is traced twice
                ' before being rethrown.
                Throw New System.Exception(errService)
            End If

        Catch ex As Exception
            TraceUtils.WriteLine("Error: XmlToAppointment - " + ex.Message)
            Throw New System.Exception(ex.Message.ToString())
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Writes each string of the list as a tempOofUser element with one eMail child under a
    ''' versioned root and returns the encrypted, length-tagged form. An empty list gives a root
    ''' with no children, which reads back as an empty list.
    ''' </summary>
    Private Function xmlService_TempOofUsersToXml(ByVal tempOofUsers As List(Of String)) As String
        Dim ret As String
        Dim xmlString As String
        Dim sjob As New System.IO.StringWriter

        Try
            Dim writer As New XmlTextWriter(sjob)
            writer.Formatting = xmlFormattingExchange
            writer.WriteStartDocument()
            writer.WriteStartElement("cioofTempOofUsers")
            writer.WriteAttributeString("ServiceVersion", xmlServiceVersion)

            For i = 0 To tempOofUsers.Count - 1
                writer.WriteStartElement("tempOofUser")
                writer.WriteElementString("eMail", tempOofUsers(i))
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
            writer.Flush()

            xmlString = sjob.ToString
            xmlString = xmlService_CreateCryptedString(xmlString)
            writer = Nothing

            ret = xmlString

        Catch ex As Exception
            TraceUtils.WriteLine("Error: xmlService_TempOofUsersToXml - " + ex.Message)
            Throw New System.Exception(ex.Message.ToString())
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Decrypts and parses the cioofTempOofUsers document and returns the eMail text of each
    ''' tempOofUser element in document order. If decryption, parsing or the version check fails, it
    ''' traces the error and throws a plain Exception.
    ''' </summary>
    Private Function xmlService_XmlToTempOofUsers(ByVal xmlString As String) As List(Of String)
        Dim ret As New List(Of String)
        Dim doc As New XmlDocument
        Dim nodes As XmlNodeList

        Try
            xmlString = xmlService_GetXmlFromCryptedString(xmlString)
            doc.LoadXml(xmlString)

            If doc.SelectSingleNode("/cioofTempOofUsers/@ServiceVersion").Value = "1.0" Then
                nodes = doc.SelectNodes("/cioofTempOofUsers/tempOofUser")
                For Each node As XmlNode In nodes
                    ' Each tempOofUser must have an eMail child; without one, SelectSingleNode
                    ' returns Nothing and the whole read fails through the Catch below.
                    ret.Add(node.SelectSingleNode("eMail").InnerText)
                Next
            Else
                Dim errService As String = "Error: xmlService_XmlToTempOofUsers - Service Version unknown"
                TraceUtils.WriteLine(errService)
                Throw New System.Exception(errService)
            End If

        Catch ex As Exception
            TraceUtils.WriteLine("Error: xmlService_XmlToTempOofUsers - " + ex.Message)
            Throw New System.Exception(ex.Message.ToString())
        End Try

        Return ret
    End Function

#Region "TempOof User Handling"

    ''' <summary>
    ''' Stores the list as a single contact whose body holds the encrypted XML, after calling
    ''' Service_TempOofUsers_Delete. Returns True once the contact is created, and returns False
    ''' without creating anything if the delete call throws.
    ''' </summary>
    Public Function Service_TempOofUsers_Create(ByVal users As List(Of String)) As Boolean
        Dim ret As Boolean
        Try
            ' Any exception from the delete step is swallowed and ends the method with the default
            ' False.
            Service_TempOofUsers_Delete()
        Catch ex As Exception
            Return ret
        End Try

        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If

            ' This mailbox comes from cSettings.EWSMail rather than the shared service mailbox
            ' used by the readers.
            Dim serviceMailbox As New Mailbox(cSettings.EWSMail)
            Dim folderId As New StandardFolderId(StandardFolder.Contacts, serviceMailbox)

            ' The contact is marked by this fixed address, used as its e-mail, subject and
            ' surname.
            Dim usertempMail As String = "_ci-oof-temp-users@defaultdomain.com"
            ' Exact match on the first e-mail address; the paging loop below uses the same
            ' 100-item scheme and BgwInfo reporting as the readers.
            Dim restriction As New IsEqualTo(ContactPropertyPath.Email1Address, usertempMail)

            Dim d As Integer = 0

            Do
                Dim view As IndexedPageView = New IndexedPageView(d, IndexBasePoint.Beginning, 100)
                Dim response As FindItemResponse = myServiceService.FindItem(folderId, AppointmentPropertyPath.AllPropertyPaths, restriction, view)

                For i = 0 To response.Items.Count - 1
                    Dim contact As Contact = TryCast(response.Items(i), Contact)
                Next

                If response.IndexedPagingOffset >= response.TotalItemsInView Then
                    Exit Do
                Else
                    d = response.IndexedPagingOffset
                    RaiseEvent BgwInfo(response.IndexedPagingOffset, response.TotalItemsInView)

                End If
            Loop

            Dim cContact As New Contact With {
                    .Email1Address = usertempMail,
                    .Subject = usertempMail,
                    .Surname = usertempMail,
                    .FileAsMapping = FileAsMapping.SurnameCommaGivenName,
                    .Email1Type = "SMTP"
                }

            ' The body holds the header line plus the length-tagged encrypted XML, stored as plain
            ' text; the reader's regex looks for the tag anywhere in the text.
            Dim xmlString As String = xmlService_TempOofUsersToXml(users)
            cContact.Body = New Body(xmlString)
            cContact.Body.Type = BodyType.Text

            ' Created in the contacts folder of the EWSMail mailbox. Service and network faults
            ' are written to the console and rethrown as plain Exceptions, as in the readers.
            myServiceService.CreateItem(cContact, folderId)

            ret = True
        Catch e As ServiceRequestException
            Console.WriteLine("Error: " + e.Message)
            Console.WriteLine("Error: " + e.XmlMessage)
            Throw New System.Exception(e.Message.ToString())

        Catch e As WebException
            Console.WriteLine("Error: " + e.Message)
            Throw New System.Exception(e.Message.ToString())

        End Try
        Return ret
    End Function

#End Region

End Class
