' Reads and removes the hidden contact that holds the temporary out-of-office user list, looks up
' appointments in the calendar of the mailbox named by cSettings.EWSMail, and sets or clears mail
' forwarding through an ADController. Each EWS entry point first creates myServiceService through
' InitServiceMailbox if it is still Nothing, then builds its folder id and search filter.
' Appointment bodies and the contact body are plain text handed to the xmlService_ parsers, which
' turn them into a DB.UserPropertiesInfo or a list of user names. EWS failures are written to the
' console and rethrown as a plain Exception that carries only the message, so callers see one
' exception type. The forwarding routines never throw and report problems only to the trace when
' DebugMode is on.
Imports Independentsoft.Webdav.AddressBook
Imports Independentsoft.Exchange
Imports System.Globalization
Imports System.Text.RegularExpressions
Partial Public Class clsWebService

#Region " 2. Exchange Server EWS BASIC Functions "


#End Region

#Region "#14. Read TempOof Contact-Group"
    ''' <summary>
    ''' Reads the user list from the hidden contact whose Email1Address is the marker address below.
    ''' If several contacts match, each body is parsed in turn and only the list from the last one
    ''' is returned. A service or network error is written to the console and rethrown as an
    ''' Exception.
    ''' </summary>
    Function Service_TempOofUsers_Read_All() As List(Of String)
        ' Creates the shared service lazily, so this method can be the first EWS call made on the
        ' instance; every later call reuses the same myServiceService.
        If Me.myServiceService Is Nothing Then
            Me.InitServiceMailbox()
        End If

        ' The search runs in the Contacts folder of the configured service mailbox, not in the
        ' mailbox of the user being handled.
        Dim searchMailbox As New Mailbox(cSettings.EWSMail)
        Dim contactsID As New StandardFolderId(StandardFolder.Contacts, searchMailbox)

        ' Starts empty, so when no contact matches, the caller gets an empty list rather than
        ' Nothing.
        Dim TempOofUsers As New List(Of String)

        Dim ToEmail = "_ci-oof-temp-users@defaultdomain.com"
        ' An exact match on Email1Address; Service_TempOofUsers_Delete builds the same filter from
        ' the same literal, so the two must be changed together.
        Dim filter = New IsEqualTo(ContactPropertyPath.Email1Address, ToEmail)

        Try

            Dim response As FindItemResponse = myServiceService.FindItem(contactsID, ContactPropertyPath.AllPropertyPaths, filter)

            For I As Integer = 0 To response.Items.Count - 1
                If TypeOf response.Items(I) Is Contact Then
                    ' The item is read again by its ItemId with GetContact, and the BodyPlainText
                    ' of that copy is what gets parsed.
                    Dim c = CType(myServiceService.GetContact(response.Items(I).ItemId), Contact)
                    TempOofUsers = Me.xmlService_XmlToTempOofUsers(c.BodyPlainText)
                End If
            Next

            Return TempOofUsers

        Catch ex As ServiceRequestException

            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            ' Only the message is kept; the XmlMessage reaches the console alone, and the original
            ' exception is not attached as an inner exception.
            Throw New Exception(ex.Message.ToString)

        Catch myWebEx As System.Net.WebException

            Console.WriteLine("Error: " & myWebEx.Message)
            Throw New Exception(myWebEx.Message.ToString)

        End Try
    End Function

#End Region

#Region "#15. Delete TempOof Contact-Group"
    ''' <summary>
    ''' Moves the contacts that match the marker address to Deleted Items in pages of 100, and
    ''' raises BgwInfo with progress between pages; failures are rethrown as a plain Exception.
    ''' </summary>
    Private Sub Service_TempOofUsers_Delete()
        ' The Try also covers InitServiceMailbox, so a failure to connect is rethrown as an
        ' Exception like any search or delete error.
        Try
            If Me.myServiceService Is Nothing Then
                Me.InitServiceMailbox()
            End If

            Dim searchMailbox As New Mailbox(cSettings.EWSMail)
            Dim contactsID As New StandardFolderId(StandardFolder.Contacts, searchMailbox)

            Dim ToEmail = "_ci-oof-temp-users@defaultdomain.com"
            Dim filter = New IsEqualTo(ContactPropertyPath.Email1Address, ToEmail)
            If DebugMode Then TraceUtils.WriteLine("ServiceAppointmentDeleteGroup")
            Dim offset As Integer = 0
            Do
                ' Each page starts at the offset the previous response reported, less the items
                ' deleted from that page. Zero starts at the first item.
                Dim contactsView As New IndexedPageView(offset, IndexBasePoint.Beginning, 100)
                Dim deletedCount As Integer = 0
                ' Only the ItemId of each result is used, so the property set requested here does
                ' not change which items are deleted.
                Dim response As FindItemResponse = myServiceService.FindItem(contactsID, AppointmentPropertyPath.AllPropertyPaths, filter, contactsView)

                For I As Integer = 0 To response.Items.Count - 1
                    If TypeOf response.Items(I) Is Contact Then
                        ' MoveToDeletedItems keeps the contact recoverable in Deleted Items rather
                        ' than removing it for good.
                        myServiceService.DeleteItem(response.Items(I).ItemId, DeleteType.MoveToDeletedItems)
                        deletedCount += 1
                    End If
                Next

                ' If the server reports IndexedPagingOffset as the start plus the items returned,
                ' then with 250 matches the first page ends at offset 100 of 250, and the next
                ' starts at 100-100=0. The second ends at 100 of 150 and again restarts at 0. The
                ' third ends at 50 of 50, and the loop stops.
                If response.IndexedPagingOffset >= response.TotalItemsInView Then
                    Exit Do
                End If
                ' Subtracting the deleted count makes up for items that vanished from the view, so
                ' the next page does not skip over items that have not been read yet.
                offset = response.IndexedPagingOffset - deletedCount
                ' Raised only after a page that did not finish the loop, so the last page raises
                ' no progress event.
                RaiseEvent BgwInfo(response.IndexedPagingOffset, response.TotalItemsInView)
            Loop


        Catch ex As ServiceRequestException

            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)

        Catch ex As Exception

            Throw New Exception(ex.Message.ToString)

        End Try
    End Sub

#End Region

#Region "#16. Read Appointment by ... GetConflicts..."

    ''' <summary>
    ''' Fetches one appointment by its Exchange id and builds a DB.UserPropertiesInfo from the XML
    ''' in its body; when both body texts are empty, the result holds only the ChangeKey and
    ''' ExchangeID set below.
    ''' </summary>
    Function Service_Appointment_GetByExchangeID(ExchangeID As String) As DB.UserPropertiesInfo
        If Me.myServiceService Is Nothing Then
            Me.InitServiceMailbox()
        End If
        Dim aPoint As New DB.UserPropertiesInfo

        Try

            Dim response As Appointment = myServiceService.GetAppointment(ExchangeID)
            ' The plain-text body is preferred; Body.Text is parsed only when BodyPlainText is
            ' Nothing or empty.
            If Not String.IsNullOrEmpty(response.BodyPlainText) Then
                aPoint = Me.xmlService_XmlToAppointment(response.BodyPlainText)
            ElseIf TypeOf response.Body.Text Is String And response.Body.Text IsNot Nothing Then
                aPoint = Me.xmlService_XmlToAppointment(response.Body.Text)
            End If

            If response.InstanceType = InstanceType.Occurrence Then
                Dim oco As OccurrenceItemId = New OccurrenceItemId(response.ItemId.Id, response.ItemId.ChangeKey)
                ' The loop body runs once with Index 1; aPoint.ChangeKey is read from an
                ' OccurrenceItemId built from the appointment's own Id and ChangeKey, and if
                ' setting Index throws, ChangeKey keeps its earlier value.
                For a As Integer = 1 To 1
                    Try
                        oco.Index = a
                        aPoint.ChangeKey = oco.ChangeKey
                    Catch ex As Exception
                        Exit For
                    End Try
                Next
            ElseIf response.InstanceType = InstanceType.Series Then
                ' For a series master, the InstanceKey is stored in the ChangeKey field; other
                ' instance types keep whatever ChangeKey came from the parsed body.
                aPoint.ChangeKey = response.InstanceKey
            End If


            ' Always overwritten with the server's own id, whatever id the parsed body held.
            aPoint.ExchangeID = response.ItemId.Id

        Catch ex As Exception

            Throw New Exception(ex.Message.ToString)

        End Try

        Return aPoint

    End Function

    ''' <summary>
    ''' Runs up to four calendar searches in a fixed order (Inner, Outer, Left, Right) and returns
    ''' the first list that is not empty, or an empty list if all four find nothing.
    ''' </summary>
    Function Service_Appointment_GetConflicts(xApp As DB.UserPropertiesInfo) As List(Of DB.UserPropertiesInfo)
        Try
            If Me.myServiceService Is Nothing Then
                Me.InitServiceMailbox()
            End If

            Dim ApList_result As List(Of DB.UserPropertiesInfo)
            ApList_result = Service_Appointment_GetConflicts_Inner(xApp)
            ' A later search runs only when every earlier one came back empty, so a hit from Inner
            ' hides any appointments that only Outer, Left or Right would have found.
            If ApList_result.Count = 0 Then
                ApList_result = cWS.Service_Appointment_GetConflicts_Outer(xApp)
            Else
                Return ApList_result
            End If
            If ApList_result.Count = 0 Then
                ApList_result = cWS.Service_Appointment_GetConflicts_Left(xApp)
            Else
                Return ApList_result
            End If
            If ApList_result.Count = 0 Then
                ApList_result = cWS.Service_Appointment_GetConflicts_Right(xApp)
            Else
                Return ApList_result
            End If

            Return ApList_result

        Catch ex As ServiceRequestException

            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)

        Catch ex As Exception

            Throw New Exception(ex.Message.ToString)

        End Try
    End Function

    ''' <summary>
    ''' Finds appointments that cover the whole requested range: they start on or before From and
    ''' end on or after To plus one day.
    ''' </summary>
    Private Function Service_Appointment_GetConflicts_Inner(xApp As DB.UserPropertiesInfo) As List(Of DB.UserPropertiesInfo)
        Dim ApList As New List(Of DB.UserPropertiesInfo)
        Dim searchMailbox As New Mailbox(cSettings.EWSMail)
        Dim calendarId As New StandardFolderId(StandardFolder.Calendar, searchMailbox)

        Try

            ' To is compared one day later because returned entries map EndTime back by one day;
            ' for example, an appointment ending on the 13th at midnight maps to To of the 12th,
            ' so a request ending on the 12th needs EndTime of the 13th or later.
            Dim isLessThan As New IsLessThanOrEqualTo(AppointmentPropertyPath.StartTime, xApp.From)
            Dim isGreaterThan As New IsGreaterThanOrEqualTo(AppointmentPropertyPath.EndTime, xApp.To.AddDays(1))
            ' A case-insensitive substring match on the subject, so an account name "ab" also
            ' matches subjects that contain "abc".
            Dim contains = New Contains(ItemPropertyPath.Subject, xApp.SAMAccountName, ContainmentMode.Substring, ContainmentComparison.IgnoreCase)
            Dim filter As New [And](isLessThan, isGreaterThan, contains)


            Dim response As FindItemResponse = myServiceService.FindItem(calendarId, AppointmentPropertyPath.AllPropertyPaths, filter)

            For I As Integer = 0 To response.Items.Count - 1
                If TypeOf response.Items(I) Is Appointment Then

                    Dim Appointment_Object As New DB.UserPropertiesInfo
                    Dim Appointment As Appointment = response.Items(I)
                    ' The whole subject is stored in SAMAccountName, not only the account name
                    ' that matched.
                    Appointment_Object.SAMAccountName = Appointment.Subject
                    Appointment_Object.From = Appointment.StartTime
                    ' Subtracting one day turns EndTime into the same day-based To value that the
                    ' searches compare against.
                    Appointment_Object.To = Appointment.EndTime.AddDays(-1)
                    Appointment_Object.ExchangeID = response.Items(I).ItemId.Id


                    ApList.Add(Appointment_Object)

                    ' Every hit is echoed to the console, body text included.
                    Console.WriteLine("Subject = " & Appointment.Subject)
                    Console.WriteLine("StartTime = " & Appointment.StartTime)
                    Console.WriteLine("EndTime = " & Appointment.EndTime)
                    Console.WriteLine("Body Preview = " & Appointment.BodyPlainText)
                    Console.WriteLine("----------------------------------------------------------------")


                End If
            Next

            Return ApList

        Catch ex As ServiceRequestException

            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)

        Catch myWebEx As System.Net.WebException

            Console.WriteLine("Error: " & myWebEx.Message)
            Throw New Exception(myWebEx.Message.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Finds appointments that lie inside the requested range: they start on or after From and end
    ''' on or before To.
    ''' </summary>
    Private Function Service_Appointment_GetConflicts_Outer(xApp As DB.UserPropertiesInfo) As List(Of DB.UserPropertiesInfo)
        Dim ApList As New List(Of DB.UserPropertiesInfo)
        Dim searchMailbox As New Mailbox(cSettings.EWSMail)
        Dim calendarId As New StandardFolderId(StandardFolder.Calendar, searchMailbox)

        Try

            ' The variable names are the reverse of the filter types; the filter is StartTime >=
            ' From and EndTime <= To, and To here is not shifted by a day as it is in Inner.
            Dim isLessThan As New IsGreaterThanOrEqualTo(AppointmentPropertyPath.StartTime, xApp.From)
            Dim isGreaterThan As New IsLessThanOrEqualTo(AppointmentPropertyPath.EndTime, xApp.To)
            Dim contains = New Contains(ItemPropertyPath.Subject, xApp.SAMAccountName, ContainmentMode.Substring, ContainmentComparison.IgnoreCase)
            Dim filter As New [And](isLessThan, isGreaterThan, contains)


            Dim response As FindItemResponse = myServiceService.FindItem(calendarId, AppointmentPropertyPath.AllPropertyPaths, filter)

            For I As Integer = 0 To response.Items.Count - 1
                If TypeOf response.Items(I) Is Appointment Then

                    Dim Appointment_Object As New DB.UserPropertiesInfo
                    Dim Appointment As Appointment = response.Items(I)
                    Appointment_Object.SAMAccountName = Appointment.Subject
                    Appointment_Object.From = Appointment.StartTime
                    Appointment_Object.To = Appointment.EndTime.AddDays(-1)
                    Appointment_Object.ExchangeID = response.Items(I).ItemId.Id


                    ApList.Add(Appointment_Object)

                    Console.WriteLine("Subject = " & Appointment.Subject)
                    Console.WriteLine("StartTime = " & Appointment.StartTime)
                    Console.WriteLine("EndTime = " & Appointment.EndTime)
                    Console.WriteLine("Body Preview = " & Appointment.BodyPlainText)
                    Console.WriteLine("----------------------------------------------------------------")


                End If
            Next

            Return ApList

        Catch ex As ServiceRequestException

            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)

        Catch myWebEx As System.Net.WebException

            Console.WriteLine("Error: " & myWebEx.Message)
            Throw New Exception(myWebEx.Message.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Finds appointments whose start falls between From and To, inclusive at both ends, whatever
    ''' their end time.
    ''' </summary>
    Private Function Service_Appointment_GetConflicts_Left(xApp As DB.UserPropertiesInfo) As List(Of DB.UserPropertiesInfo)
        Dim ApList As New List(Of DB.UserPropertiesInfo)
        Dim searchMailbox As New Mailbox(cSettings.EWSMail)
        Dim calendarId As New StandardFolderId(StandardFolder.Calendar, searchMailbox)

        Try

            Dim isLessThan As New IsGreaterThanOrEqualTo(AppointmentPropertyPath.StartTime, xApp.From)
            Dim isGreaterThan As New IsLessThanOrEqualTo(AppointmentPropertyPath.StartTime, xApp.To)
            Dim contains = New Contains(ItemPropertyPath.Subject, xApp.SAMAccountName, ContainmentMode.Substring, ContainmentComparison.IgnoreCase)
            Dim filter As New [And](isLessThan, isGreaterThan, contains)


            Dim response As FindItemResponse = myServiceService.FindItem(calendarId, AppointmentPropertyPath.AllPropertyPaths, filter)

            For I As Integer = 0 To response.Items.Count - 1
                If TypeOf response.Items(I) Is Appointment Then

                    Dim Appointment_Object As New DB.UserPropertiesInfo
                    Dim Appointment As Appointment = response.Items(I)
                    Appointment_Object.SAMAccountName = Appointment.Subject
                    Appointment_Object.From = Appointment.StartTime
                    Appointment_Object.To = Appointment.EndTime.AddDays(-1)
                    Appointment_Object.ExchangeID = response.Items(I).ItemId.Id


                    ApList.Add(Appointment_Object)

                    Console.WriteLine("Subject = " & Appointment.Subject)
                    Console.WriteLine("StartTime = " & Appointment.StartTime)
                    Console.WriteLine("EndTime = " & Appointment.EndTime)
                    Console.WriteLine("Body Preview = " & Appointment.BodyPlainText)
                    Console.WriteLine("----------------------------------------------------------------")


                End If
            Next

            Return ApList

        Catch ex As ServiceRequestException

            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)

        Catch myWebEx As System.Net.WebException

            Console.WriteLine("Error: " & myWebEx.Message)
            Throw New Exception(myWebEx.Message.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Finds appointments whose end falls between From and To, inclusive, and keeps only those
    ''' whose mapped To is not before From.
    ''' </summary>
    Private Function Service_Appointment_GetConflicts_Right(xApp As DB.UserPropertiesInfo) As List(Of DB.UserPropertiesInfo)
        Dim ApList As New List(Of DB.UserPropertiesInfo)
        Dim searchMailbox As New Mailbox(cSettings.EWSMail)
        Dim calendarId As New StandardFolderId(StandardFolder.Calendar, searchMailbox)

        Try

            Dim isLessThan As New IsLessThanOrEqualTo(AppointmentPropertyPath.EndTime, xApp.To)
            Dim isGreaterThan As New IsGreaterThanOrEqualTo(AppointmentPropertyPath.EndTime, xApp.From)
            Dim contains = New Contains(ItemPropertyPath.Subject, xApp.SAMAccountName, ContainmentMode.Substring, ContainmentComparison.IgnoreCase)
            Dim filter As New [And](isLessThan, isGreaterThan, contains)


            Dim response As FindItemResponse = myServiceService.FindItem(calendarId, AppointmentPropertyPath.AllPropertyPaths, filter)

            For I As Integer = 0 To response.Items.Count - 1
                If TypeOf response.Items(I) Is Appointment Then

                    Dim Appointment_Object As New DB.UserPropertiesInfo
                    Dim Appointment As Appointment = response.Items(I)
                    Appointment_Object.SAMAccountName = Appointment.Subject
                    Appointment_Object.From = Appointment.StartTime
                    Appointment_Object.To = Appointment.EndTime.AddDays(-1)
                    Appointment_Object.ExchangeID = response.Items(I).ItemId.Id


                    ' Drops an appointment that ends exactly where the range begins; for example,
                    ' with From of the 10th at midnight, an EndTime of the 10th at midnight maps
                    ' to the 9th and is left out, though it is still logged below.
                    If Appointment_Object.To >= xApp.From Then
                        ApList.Add(Appointment_Object)
                    End If

                    Console.WriteLine("Subject = " & Appointment.Subject)
                    Console.WriteLine("StartTime = " & Appointment.StartTime)
                    Console.WriteLine("EndTime = " & Appointment.EndTime)
                    Console.WriteLine("Body Preview = " & Appointment.BodyPlainText)
                    Console.WriteLine("----------------------------------------------------------------")


                End If
            Next

            Return ApList

        Catch ex As ServiceRequestException

            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("Error: " & ex.XmlMessage)
            Throw New Exception(ex.Message.ToString)

        Catch myWebEx As System.Net.WebException

            Console.WriteLine("Error: " & myWebEx.Message)
            Throw New Exception(myWebEx.Message.ToString)

        End Try

    End Function


#End Region


    ''' <summary>
    ''' Clears the forwarding address of CurrentUser through an ADController; every error goes to
    ''' the trace only when DebugMode is on, and nothing is thrown to the caller.
    ''' </summary>
    Sub ResetForwardInfo()
        Try

            If DebugMode Then TraceUtils.WriteLine("ResetForwardInfo 1")
            ' OtherServer, when set, overrides cSettings.ExchangeServer as the server passed to
            ' the controller.
            Dim tmpServer As String = cSettings.ExchangeServer
            If Not String.IsNullOrEmpty(OtherServer) Then
                tmpServer = OtherServer
            End If
            Dim oADC As ADController = Nothing
            ' The constructor has its own Try, so a failure to connect is traced apart from a
            ' failure while resetting, and leaves oADC as Nothing.
            Try
                ' The stored password is passed as it is, unlike SetForwardInfo, which first
                ' passes it through PassWord_EnCrypt.
                oADC = New ADController(cSettings.Domain, cSettings.User, cSettings.Password, tmpServer, "")
            Catch ex As Exception
                If DebugMode Then TraceUtils.WriteLine("ERROR at NEW AD-Controller. Check Settings: " & ex.ToString)
            End Try
            If oADC IsNot Nothing Then
                oADC.ResetForwardingAddressForUser(CurrentUser.DistinguishedName)
            Else
                If DebugMode Then TraceUtils.WriteLine("ERROR AD-Controller is Nothing. Check Settings")
            End If

        Catch ex As Exception
            If DebugMode Then TraceUtils.WriteLine("ERROR ResetForwardInfo: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Builds an ADController with the transformed password and the chosen server, and marks steps
    ''' 1 to 3 in the trace; errors are traced only in DebugMode and never thrown.
    ''' </summary>
    Sub SetForwardInfo(DeliverAndRedirect As Boolean)
        Try
            If DebugMode Then TraceUtils.WriteLine("SetForwardInfo 1")
            Dim pwd As String = String.Empty
            ' An empty stored password skips the transform, and an empty string reaches the
            ' controller.
            If cSettings.Password <> "" Then
                Dim oPwdDecrypt As New CryptEncrypt
                pwd = oPwdDecrypt.PassWord_EnCrypt(cSettings.Password)
            End If
            Dim tmpServer As String = cSettings.ExchangeServer
            If Not String.IsNullOrEmpty(OtherServer) Then
                tmpServer = OtherServer
            End If
            If DebugMode Then TraceUtils.WriteLine("SetForwardInfo 2")
            Dim oADC As ADController = Nothing
            Try
                oADC = New ADController(cSettings.Domain, cSettings.User, pwd, tmpServer, "")
            Catch ex As Exception
                If DebugMode Then TraceUtils.WriteLine("ERROR at NEW AD-Controller. Check Settings: " & ex.ToString)
            End Try
            If DebugMode Then TraceUtils.WriteLine("SetForwardInfo 3")
            ' A constructor failure leaves oADC as Nothing; this is only traced, and the method
            ' returns normally.
            If oADC Is Nothing Then
                If DebugMode Then TraceUtils.WriteLine("ERROR AD-Controller is Nothing. Check Settings")
            End If
        Catch ex As Exception
            If DebugMode Then TraceUtils.WriteLine("ERROR SetForwardInfo: " & ex.ToString)
        End Try

    End Sub



End Class
