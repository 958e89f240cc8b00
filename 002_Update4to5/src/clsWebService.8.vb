' Part of clsWebService that works against Exchange through the Independentsoft EWS client held in
' myServiceService, plus AD-side forwarding setup through ADController. Each Exchange method first
' calls InitServiceMailbox when the client is Nothing, then targets folders of the mailbox named
' by cSettings.EWSMail. One stored contact, found by a fixed address, carries the TempOofUsers
' list as XML in its body; it can be read or deleted. Appointments are loaded by Exchange ID and
' parsed from body XML, and calendar conflicts for a user are found by four date-range searches
' tried in a fixed order. Exchange errors are written to the console and rethrown as a plain
' Exception holding only the message, while the forwarding methods swallow every error and trace
' it only in DebugMode.
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports Independentsoft

Partial Public Class clsWebService

    ''' <summary>
    ''' Returns the TempOofUsers list parsed from the body of the contact whose Email1Address equals
    ''' the fixed list address, or an empty list when no such contact exists.
    ''' </summary>
    Public Function Service_TempOofUsers_Read_All() As List(Of String)
        ' The client is created on first use, so callers need no separate initialisation step.
        If myServiceService Is Nothing Then
            InitServiceMailbox()
        End If
        Dim impersonatedContactsId As Exchange.StandardFolderId
        Dim impersonatedMailbox As Exchange.Mailbox
        ' The search runs on the Contacts folder of the EWSMail mailbox, not on the signed-in
        ' account's own folders.
        impersonatedMailbox = New Exchange.Mailbox(cSettings.EWSMail)
        impersonatedContactsId = New Exchange.StandardFolderId(Exchange.StandardFolder.Contacts, impersonatedMailbox)
        Dim aList As New List(Of String)
        Dim aUserMail As String

        ' Service_TempOofUsers_Delete searches for this same literal, so both must hold the same
        ' value or Delete will miss the contact that Read_All finds.
        aUserMail = "_ci-oof-temp-users@defaultdomain.com"

        ' First create the Restriction Folder 
        Dim isEqualTo As Exchange.IsEqualTo
        isEqualTo = New Exchange.IsEqualTo(Exchange.ContactPropertyPath.Email1Address, aUserMail)

        Try

            Dim aFindItemResponse As Exchange.FindItemResponse
            ' The search runs on the Contacts folder of the EWSMail mailbox, where the list is
            ' stored. It matches the fixed address exactly on Email1Address.
            aFindItemResponse = myServiceService.FindItem(impersonatedContactsId, Exchange.ContactPropertyPath.AllPropertyPaths, isEqualTo)

            ' FindItem results are only summaries, so each matching contact is fetched again with
            ' GetContact to obtain its full plain-text body.
            For i As Integer = 0 To aFindItemResponse.Items.Count - 1
                If TypeOf aFindItemResponse.Items.Item(i) Is Exchange.Contact Then
                    Dim aContact As Exchange.Contact = myServiceService.GetContact(aFindItemResponse.Items(i).ItemId)
                    ' The list is replaced rather than appended, so when several contacts match,
                    ' only the last one's users are returned.
                    aList = xmlService_XmlToTempOofUsers(aContact.BodyPlainText)
                End If
            Next
            Return aList
        Catch ex As Exchange.ServiceRequestException
            ' After either error the message is written to the console and an exception carrying
            ' only the message is thrown.
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch exWeb As Net.WebException
            Console.WriteLine("Error: " & exWeb.Message)
            Throw New Exception(exWeb.Message.ToString)
        End Try

    End Function
    
    ''' <summary>
    ''' Hard-deletes every contact carrying the fixed list address, reading them in pages of 100 and
    ''' raising BgwInfo with progress after each page that leaves more items.
    ''' </summary>
    Private Sub Service_TempOofUsers_Delete()
        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If
            Dim impersonatedContactsId As Exchange.StandardFolderId
            Dim impersonatedMailbox As Exchange.Mailbox
            Dim aUserMail As String

            aUserMail = "_ci-oof-temp-users@defaultdomain.com"


            impersonatedMailbox = New Exchange.Mailbox(cSettings.EWSMail)
            impersonatedContactsId = New Exchange.StandardFolderId(Exchange.StandardFolder.Contacts, impersonatedMailbox)

            ' First create the Restriction Folder 
            Dim isEqualTo As Exchange.IsEqualTo
            isEqualTo = New Exchange.IsEqualTo(Exchange.ContactPropertyPath.Email1Address, aUserMail)
            If DebugMode Then TraceUtils.WriteLine("ServiceAppointmentDeleteGroup")

            Dim aPageView As Exchange.IndexedPageView
            Dim aFindItemResponse As Exchange.FindItemResponse
            Dim aOffset As Integer = 0
            Dim aDeleted As Integer
            Dim aResponse As Exchange.Response
            ' Loops until the server reports that the paging offset has reached the total number
            ' of matching items.
            While True
                ' Create an Indexed Page View to read   
                aPageView = New Exchange.IndexedPageView(aOffset, Exchange.IndexBasePoint.Beginning, 100)
                aFindItemResponse = myServiceService.FindItem(impersonatedContactsId, Exchange.AppointmentPropertyPath.AllPropertyPaths, isEqualTo, aPageView)

                aDeleted = 0
                For i As Integer = 0 To aFindItemResponse.Items.Count - 1
                    If TypeOf aFindItemResponse.Items.Item(i) Is Exchange.Contact Then
                        ' HardDelete removes the item permanently instead of moving it to Deleted
                        ' Items.
                        aResponse = myServiceService.DeleteItem(aFindItemResponse.Items(i).ItemId, Exchange.DeleteType.HardDelete)
                        aDeleted += 1
                    End If
                Next
                ' Deleted items drop out of the view, so the next page would skip survivors unless
                ' the offset is pulled back by the number deleted. Example: with 250 matches, a
                ' page at offset 0 deletes 100, the server reports offset 100, and the next
                ' request starts at 100 - 100 = 0.
                If aFindItemResponse.IndexedPagingOffset < aFindItemResponse.TotalItemsInView Then
                    aOffset = aFindItemResponse.IndexedPagingOffset - aDeleted
                    ' Reports the server's offset and total so a background worker can show
                    ' progress; no event is raised for the final page.
                    RaiseEvent BgwInfo(aFindItemResponse.IndexedPagingOffset, aFindItemResponse.TotalItemsInView)
                Else
                    Exit While
                End If
            End While

        Catch ex As Exchange.ServiceRequestException
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex As Exception
            ' Any other failure, including a web error, is rethrown with only its message, so
            ' callers lose the original type and stack.
            Throw New Exception(ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Loads an appointment by its Exchange item ID and turns the XML in its body into a
    ''' UserPropertiesInfo, adding a change key and the item ID.
    ''' </summary>
    Public Function Service_Appointment_GetByExchangeID(ByVal ExchangeID As String) As DB.UserPropertiesInfo
        If myServiceService Is Nothing Then
            InitServiceMailbox()
        End If
        Dim aRet As DB.UserPropertiesInfo
        Dim aAppointment As Exchange.Appointment
        Try
            aAppointment = myServiceService.GetAppointment(ExchangeID)
            ' The plain-text body is preferred; the raw Body.Text is parsed only when the plain
            ' text is null or empty.
            If Not String.IsNullOrEmpty(aAppointment.BodyPlainText) Then
                aRet = xmlService_XmlToAppointment(aAppointment.BodyPlainText)
            Else
                ' If neither body holds text, aRet stays Nothing, and the ChangeKey or ExchangeID
                ' assignment below throws, which surfaces to the caller as the generic exception.
                If TypeOf aAppointment.Body.Text Is String And Not aAppointment.Body.Text Is Nothing Then
                    aRet = xmlService_XmlToAppointment(aAppointment.Body.Text)
                End If
            End If

            ' For a recurring series master, an occurrence ID is built from the master's Id and
            ' ChangeKey, and the change key is read from that object.
            If aAppointment.InstanceType = Exchange.InstanceType.RecurringMaster Then
                'Get ChangeKey
                Dim aOccurrenceItemId As Exchange.OccurrenceItemId = New Exchange.OccurrenceItemId(aAppointment.ItemId.Id, aAppointment.ItemId.ChangeKey)
                ' The loop runs exactly once, for occurrence index 1; any exception while setting
                ' the index just stops it, leaving ChangeKey as the parsed value.
                For i As Integer = 1 To 1
                    Try
                        aOccurrenceItemId.Index = i
                        aRet.ChangeKey = aOccurrenceItemId.ChangeKey
                    Catch ex As Exception
                        Exit For
                    End Try
                Next
            ElseIf aAppointment.InstanceType = Exchange.InstanceType.Occurrence Then
                ' A single occurrence gets its InstanceKey stored in the ChangeKey field instead.
                aRet.ChangeKey = aAppointment.InstanceKey
            End If

            aRet.ExchangeID = aAppointment.ItemId.Id
        Catch ex As Exception
            Throw New Exception(ex.Message.ToString)
        End Try

        Return aRet
    End Function
    ''' <summary>
    ''' Tries four conflict searches in order (enclosing, inside, start-overlap, end-overlap) and
    ''' returns the first non-empty result, so at most one category is ever reported; an empty list
    ''' means none of the four matched.
    ''' </summary>
    Public Function Service_Appointment_GetConflicts(ByVal xApp As DB.UserPropertiesInfo) As List(Of DB.UserPropertiesInfo)
        Try
            If myServiceService Is Nothing Then
                InitServiceMailbox()
            End If
            Dim aReturn As List(Of DB.UserPropertiesInfo)

            aReturn = Service_Appointment_GetConflicts_Inner(xApp)

            ' Only the first search runs on this instance; the later three are called through cWS.
            If aReturn.Count = 0 Then
                aReturn = cWS.Service_Appointment_GetConflicts_Outer(xApp)
            Else
                Return aReturn
            End If
            If aReturn.Count = 0 Then
                aReturn = cWS.Service_Appointment_GetConflicts_Left(xApp)
            Else
                Return aReturn
            End If
            If aReturn.Count = 0 Then
                aReturn = cWS.Service_Appointment_GetConflicts_Right(xApp)
            Else
                Return aReturn
            End If

            Return aReturn
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex As Exception
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Finds appointments that enclose the requested range: they start on or before xApp.From and
    ''' end on or after the day after xApp.To. Example: a request for the 10th to the 12th matches
    ''' an entry from the 9th to the 14th.
    ''' </summary>
    Private Function Service_Appointment_GetConflicts_Inner(ByVal xApp As DB.UserPropertiesInfo) As List(Of DB.UserPropertiesInfo)
        Dim aReturn As New List(Of DB.UserPropertiesInfo)
        Dim impersonatedCalendarId As Exchange.StandardFolderId
        Dim impersonatedMailbox As Exchange.Mailbox

        impersonatedMailbox = New Exchange.Mailbox(cSettings.EWSMail)
        impersonatedCalendarId = New Exchange.StandardFolderId(Exchange.StandardFolder.Calendar, impersonatedMailbox)

        Try

            'ALL RRULES STARTING AND ENDING IN APP DATE
            Dim aLessThanOrEqualTo1 As Exchange.IsLessThanOrEqualTo
            aLessThanOrEqualTo1 = New Exchange.IsLessThanOrEqualTo(Exchange.AppointmentPropertyPath.StartTime, xApp.From)

            Dim aGreaterThanOrEqualTo1 As Exchange.IsGreaterThanOrEqualTo
            ' One day is added because calendar end times here are one day past the last covered
            ' day, the inverse of the AddDays(-1) applied to results.
            aGreaterThanOrEqualTo1 = New Exchange.IsGreaterThanOrEqualTo(Exchange.AppointmentPropertyPath.EndTime, xApp.To.AddDays(1))

            'ALL RRULES HAVE THE SAME SubjectIDENTIFIER
            Dim aContains1 As Exchange.Contains
            ' Only appointments whose subject starts with the user's SAMAccountName, ignoring
            ' case, are considered, so each user's entries are checked apart from others.
            aContains1 = New Exchange.Contains(Exchange.ItemPropertyPath.Subject, xApp.SAMAccountName, Exchange.ContainmentMode.Prefixed, Exchange.ContainmentComparison.IgnoreCase)

            'AND all three restrictions together in and-object
            Dim aAnd1 As Exchange.And
            aAnd1 = New Exchange.And(aLessThanOrEqualTo1, aGreaterThanOrEqualTo1, aContains1)

            Dim aFindItemResponse As Exchange.FindItemResponse
            aFindItemResponse = myServiceService.FindItem(impersonatedCalendarId, Exchange.AppointmentPropertyPath.AllPropertyPaths, aAnd1)

            For i As Integer = 0 To aFindItemResponse.Items.Count - 1
                If TypeOf aFindItemResponse.Items.Item(i) Is Exchange.Appointment Then
                    Dim aApp As New DB.UserPropertiesInfo
                    Dim aExchApp As Exchange.Appointment = aFindItemResponse.Items(i)
                    ' The result carries the appointment's subject in SAMAccountName, not the
                    ' account name that was searched for.
                    aApp.SAMAccountName = aExchApp.Subject
                    aApp.From = aExchApp.StartTime
                    ' Converts the calendar end back to the last covered day: an EndTime on the
                    ' 13th yields a To of the 12th.
                    aApp.To = aExchApp.EndTime.AddDays(-1)
                    aApp.ExchangeID = aExchApp.ItemId.Id

                    aReturn.Add(aApp)
                    ' Every match is written to the console, body included, which is the only
                    ' trace of what was found.
                    Console.WriteLine("Subject = " & aExchApp.Subject)
                    Console.WriteLine("StartTime = " & aExchApp.StartTime)
                    Console.WriteLine("EndTime = " & aExchApp.EndTime)
                    Console.WriteLine("Body Preview = " & aExchApp.BodyPlainText)
                    Console.WriteLine("----------------------------------------------------------------")
                End If
            Next
            Return aReturn
        Catch ex As Exchange.ServiceRequestException
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex As Net.WebException
            Console.WriteLine("Error: " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Finds appointments lying inside the requested range: starting on or after xApp.From and
    ''' ending on or before xApp.To. Example: for the 10th to the 12th, an entry from the 10th to
    ''' the 11th matches.
    ''' </summary>
    Private Function Service_Appointment_GetConflicts_Outer(ByVal xApp As DB.UserPropertiesInfo) As List(Of DB.UserPropertiesInfo)
        Dim aReturn As New List(Of DB.UserPropertiesInfo)
        Dim impersonatedCalendarId As Exchange.StandardFolderId
        Dim impersonatedMailbox As Exchange.Mailbox

        impersonatedMailbox = New Exchange.Mailbox(cSettings.EWSMail)
        impersonatedCalendarId = New Exchange.StandardFolderId(Exchange.StandardFolder.Calendar, impersonatedMailbox)

        Try

            'ALL RRULES STARTING AND ENDING IN APP DATE
            Dim aLessThanOrEqualTo1 As Exchange.IsGreaterThanOrEqualTo
            ' Despite the variable names, this restriction is "StartTime >= From" and the next is
            ' "EndTime <= To".
            aLessThanOrEqualTo1 = New Exchange.IsGreaterThanOrEqualTo(Exchange.AppointmentPropertyPath.StartTime, xApp.From)

            Dim aGreaterThanOrEqualTo1 As Exchange.IsLessThanOrEqualTo
            aGreaterThanOrEqualTo1 = New Exchange.IsLessThanOrEqualTo(Exchange.AppointmentPropertyPath.EndTime, xApp.To)

            'ALL RRULES HAVE THE SAME SubjectIDENTIFIER
            Dim aContains1 As Exchange.Contains
            aContains1 = New Exchange.Contains(Exchange.ItemPropertyPath.Subject, xApp.SAMAccountName, Exchange.ContainmentMode.Prefixed, Exchange.ContainmentComparison.IgnoreCase)

            'AND all three restrictions together in and-object
            Dim aAnd1 As Exchange.And
            aAnd1 = New Exchange.And(aLessThanOrEqualTo1, aGreaterThanOrEqualTo1, aContains1)

            Dim aFindItemResponse As Exchange.FindItemResponse
            aFindItemResponse = myServiceService.FindItem(impersonatedCalendarId, Exchange.AppointmentPropertyPath.AllPropertyPaths, aAnd1)

            For i As Integer = 0 To aFindItemResponse.Items.Count - 1
                If TypeOf aFindItemResponse.Items.Item(i) Is Exchange.Appointment Then
                    Dim aApp As New DB.UserPropertiesInfo
                    Dim aExchApp As Exchange.Appointment = aFindItemResponse.Items(i)
                    aApp.SAMAccountName = aExchApp.Subject
                    aApp.From = aExchApp.StartTime
                    aApp.To = aExchApp.EndTime.AddDays(-1)
                    aApp.ExchangeID = aExchApp.ItemId.Id

                    aReturn.Add(aApp)
                    Console.WriteLine("Subject = " & aExchApp.Subject)
                    Console.WriteLine("StartTime = " & aExchApp.StartTime)
                    Console.WriteLine("EndTime = " & aExchApp.EndTime)
                    Console.WriteLine("Body Preview = " & aExchApp.BodyPlainText)
                    Console.WriteLine("----------------------------------------------------------------")

                End If
            Next
            Return aReturn
        Catch ex As Exchange.ServiceRequestException
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex As Net.WebException
            Console.WriteLine("Error: " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Finds appointments whose start falls within the requested range, from xApp.From to xApp.To
    ''' inclusive, regardless of where they end. Example: for the 10th to the 12th, an entry
    ''' starting on the 11th and ending on the 20th matches.
    ''' </summary>
    Private Function Service_Appointment_GetConflicts_Left(ByVal xApp As DB.UserPropertiesInfo) As List(Of DB.UserPropertiesInfo)
        Dim aReturn As New List(Of DB.UserPropertiesInfo)
        Dim impersonatedCalendarId As Exchange.StandardFolderId
        Dim impersonatedMailbox As Exchange.Mailbox

        impersonatedMailbox = New Exchange.Mailbox(cSettings.EWSMail)
        impersonatedCalendarId = New Exchange.StandardFolderId(Exchange.StandardFolder.Calendar, impersonatedMailbox)

        Try

            'ALL RRULES STARTING AND ENDING IN APP DATE
            Dim aLessThanOrEqualTo1 As Exchange.IsGreaterThanOrEqualTo
            ' Both date restrictions test StartTime here, bounding it on both sides.
            aLessThanOrEqualTo1 = New Exchange.IsGreaterThanOrEqualTo(Exchange.AppointmentPropertyPath.StartTime, xApp.From)

            Dim aGreaterThanOrEqualTo1 As Exchange.IsLessThanOrEqualTo
            aGreaterThanOrEqualTo1 = New Exchange.IsLessThanOrEqualTo(Exchange.AppointmentPropertyPath.StartTime, xApp.To)

            'ALL RRULES HAVE THE SAME SubjectIDENTIFIER
            Dim aContains1 As Exchange.Contains
            aContains1 = New Exchange.Contains(Exchange.ItemPropertyPath.Subject, xApp.SAMAccountName, Exchange.ContainmentMode.Prefixed, Exchange.ContainmentComparison.IgnoreCase)

            'AND all three restrictions together in and-object
            Dim aAnd1 As Exchange.And
            aAnd1 = New Exchange.And(aLessThanOrEqualTo1, aGreaterThanOrEqualTo1, aContains1)

            Dim aFindItemResponse As Exchange.FindItemResponse
            aFindItemResponse = myServiceService.FindItem(impersonatedCalendarId, Exchange.AppointmentPropertyPath.AllPropertyPaths, aAnd1)

            For i As Integer = 0 To aFindItemResponse.Items.Count - 1
                If TypeOf aFindItemResponse.Items.Item(i) Is Exchange.Appointment Then
                    Dim aApp As New DB.UserPropertiesInfo
                    Dim aExchApp As Exchange.Appointment = aFindItemResponse.Items(i)
                    aApp.SAMAccountName = aExchApp.Subject
                    aApp.From = aExchApp.StartTime
                    aApp.To = aExchApp.EndTime.AddDays(-1)
                    aApp.ExchangeID = aExchApp.ItemId.Id

                    aReturn.Add(aApp)
                    Console.WriteLine("Subject = " & aExchApp.Subject)
                    Console.WriteLine("StartTime = " & aExchApp.StartTime)
                    Console.WriteLine("EndTime = " & aExchApp.EndTime)
                    Console.WriteLine("Body Preview = " & aExchApp.BodyPlainText)
                    Console.WriteLine("----------------------------------------------------------------")

                End If
            Next
            Return aReturn
        Catch ex As Exchange.ServiceRequestException
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex As Net.WebException
            Console.WriteLine("Error: " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Finds appointments whose end time falls between xApp.From and xApp.To, then keeps only those
    ''' whose last covered day is still on or after xApp.From.
    ''' </summary>
    Private Function Service_Appointment_GetConflicts_Right(ByVal xApp As DB.UserPropertiesInfo) As List(Of DB.UserPropertiesInfo)
        Dim aReturn As New List(Of DB.UserPropertiesInfo)
        Dim impersonatedCalendarId As Exchange.StandardFolderId
        Dim impersonatedMailbox As Exchange.Mailbox

        impersonatedMailbox = New Exchange.Mailbox(cSettings.EWSMail)
        impersonatedCalendarId = New Exchange.StandardFolderId(Exchange.StandardFolder.Calendar, impersonatedMailbox)

        Try

            'ALL RRULES STARTING AND ENDING IN APP DATE
            Dim aLessThanOrEqualTo1 As Exchange.IsLessThanOrEqualTo
            ' Both date restrictions test EndTime here, bounding it on both sides.
            aLessThanOrEqualTo1 = New Exchange.IsLessThanOrEqualTo(Exchange.AppointmentPropertyPath.EndTime, xApp.To)

            Dim aGreaterThanOrEqualTo1 As Exchange.IsGreaterThanOrEqualTo
            aGreaterThanOrEqualTo1 = New Exchange.IsGreaterThanOrEqualTo(Exchange.AppointmentPropertyPath.EndTime, xApp.From)

            'ALL RRULES HAVE THE SAME SubjectIDENTIFIER
            Dim aContains1 As Exchange.Contains
            aContains1 = New Exchange.Contains(Exchange.ItemPropertyPath.Subject, xApp.SAMAccountName, Exchange.ContainmentMode.Prefixed, Exchange.ContainmentComparison.IgnoreCase)

            'AND all three restrictions together in and-object
            Dim aAnd1 As Exchange.And
            aAnd1 = New Exchange.And(aLessThanOrEqualTo1, aGreaterThanOrEqualTo1, aContains1)

            Dim aFindItemResponse As Exchange.FindItemResponse
            aFindItemResponse = myServiceService.FindItem(impersonatedCalendarId, Exchange.AppointmentPropertyPath.AllPropertyPaths, aAnd1)

            For i As Integer = 0 To aFindItemResponse.Items.Count - 1
                If TypeOf aFindItemResponse.Items.Item(i) Is Exchange.Appointment Then
                    Dim aApp As New DB.UserPropertiesInfo
                    Dim aExchApp As Exchange.Appointment = aFindItemResponse.Items(i)
                    aApp.SAMAccountName = aExchApp.Subject
                    aApp.From = aExchApp.StartTime
                    aApp.To = aExchApp.EndTime.AddDays(-1)
                    aApp.ExchangeID = aExchApp.ItemId.Id

                    ' An entry with EndTime exactly on xApp.From passes the server filter but has
                    ' a last day one earlier, so it is dropped. Example: From is the 10th and
                    ' EndTime is the 10th, giving a To of the 9th, which fails this test.
                    If aApp.To >= xApp.From Then
                        aReturn.Add(aApp)
                    End If

                    Console.WriteLine("Subject = " & aExchApp.Subject)
                    Console.WriteLine("StartTime = " & aExchApp.StartTime)
                    Console.WriteLine("EndTime = " & aExchApp.EndTime)
                    Console.WriteLine("Body Preview = " & aExchApp.BodyPlainText)
                    Console.WriteLine("----------------------------------------------------------------")

                End If
            Next
            Return aReturn
        Catch ex As Exchange.ServiceRequestException
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)
        Catch ex As Net.WebException
            Console.WriteLine("Error: " & ex.Message)
            Throw New Exception(ex.Message.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Connects to AD with the configured domain, user and password and resets the forwarding
    ''' address of the current user's distinguished name; no error ever reaches the caller.
    ''' </summary>
    Public Sub ResetForwardInfo()
        Dim aWS As ADController
        Dim aExchangeServer As String
        Try
            If DebugMode Then TraceUtils.WriteLine("ResetForwardInfo 1")

            ' The server comes from the settings unless OtherServer is non-empty, which then takes
            ' precedence.
            aExchangeServer = modConvert4to5.cSettings.ExchangeServer
            If Not String.IsNullOrEmpty(OtherServer) Then
                aExchangeServer = OtherServer
            End If

            aWS = Nothing
            Try
                ' A failing constructor leaves aWS as Nothing, which the check below turns into a
                ' trace line instead of an exception.
                aWS = New ADController(cSettings.Domain, cSettings.User, cSettings.Password, aExchangeServer, "")
            Catch ex As Exception
                If DebugMode Then TraceUtils.WriteLine("ERROR at NEW AD-Controller. Check Settings: " & ex.ToString)
            End Try

            If Not aWS Is Nothing Then
                ' The target is taken from modConvert4to5.CurrentUser, so that user must be set
                ' before this is called.
                aWS.ResetForwardingAddressForUser(modConvert4to5.CurrentUser.DistinguishedName)
            Else
                If DebugMode Then TraceUtils.WriteLine("ERROR AD-Controller is Nothing. Check Settings")
            End If


        Catch ex As Exception
            If DebugMode Then TraceUtils.WriteLine("ERROR ResetForwardInfo: " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Builds an ADController from the settings, with the stored password passed through
    ''' CryptEncrypt first, and traces the numbered steps 1 to 3 when DebugMode is on; all errors
    ''' are swallowed.
    ''' </summary>
    Public Sub SetForwardInfo(ByVal DeliverAndRedirect As Boolean)
        Dim aWS As ADController
        Dim adminPW As String = String.Empty
        Dim aExchangeServer As String
        Try
            If DebugMode Then TraceUtils.WriteLine("SetForwardInfo 1")

            'Passwort entschlüsseln
            adminPW = String.Empty
            ' An empty stored password skips CryptEncrypt, and the empty string is passed on as
            ' is.
            If Not cSettings.Password = "" Then
                Dim pwCrypter As New CryptEncrypt
                adminPW = pwCrypter.PassWord_EnCrypt(cSettings.Password)
            End If

            aExchangeServer = modConvert4to5.cSettings.ExchangeServer
            If Not String.IsNullOrEmpty(OtherServer) Then
                aExchangeServer = OtherServer
            End If

            If DebugMode Then TraceUtils.WriteLine("SetForwardInfo 2")

            aWS = Nothing
            Try
                ' Unlike ResetForwardInfo, this passes the PassWord_EnCrypt result rather than the
                ' raw settings password.
                aWS = New ADController(cSettings.Domain, cSettings.User, adminPW, aExchangeServer, "")
            Catch ex As Exception
                If DebugMode Then TraceUtils.WriteLine("ERROR at NEW AD-Controller. Check Settings: " & ex.ToString)
            End Try

            If DebugMode Then TraceUtils.WriteLine("SetForwardInfo 3")

            If Not aWS Is Nothing Then
            Else
                If DebugMode Then TraceUtils.WriteLine("ERROR AD-Controller is Nothing. Check Settings")
            End If
        Catch ex As Exception
            If DebugMode Then TraceUtils.WriteLine("ERROR SetForwardInfo: " & ex.ToString)
        End Try
    End Sub
End Class
