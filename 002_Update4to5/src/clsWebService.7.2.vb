' Reads and changes an Exchange mailbox through the shared ewsService object from the
' Independentsoft.Exchange library. It finds and removes an inbox rule by display name, reads that
' rule's forwarding address, and lists inbox messages, calendar appointments and tasks as simple
' return objects. Each method first calls GetRules or FindItem, walks the response collection by
' index, and copies fields out of the items that match. Trace output is written only when
' DebugMode is set. The three listing methods turn ServiceRequestException and WebException into a
' plain System.Exception that carries only the message; other exceptions reach the caller
' unchanged.
Imports System.Net
Imports Independentsoft.Exchange


Partial Public Class clsWebService


#Region "Delete Rule"

    ''' <summary>
    ''' Removes the first rule named CI-Out-of-Office-Manager, matched without regard to case. Every
    ''' error is logged only in DebugMode and then rethrown to the caller.
    ''' </summary>
    Private Sub DeleteRule()

        If (DebugMode) Then
            TraceUtils.WriteLine("DeleteDelegate 1")
        End If

        Try

            ' Rules are fetched fresh on every call, so the loop below always works on the
            ' mailbox's current rule list.
            Dim res As GetRulesResponse = ewsService.GetRules()
            If (DebugMode) Then
                TraceUtils.WriteLine("DeleteDelegate 2")
            End If

            Dim ruleID As String = String.Empty
            For i As Integer = 0 To res.Rules.Count - 1
                If (DebugMode) Then
                    TraceUtils.WriteLine("DeleteDelegate 3")
                End If

                Dim rule As Rule = res.Rules(i)

                ' Both sides are lowered before they are compared, so a rule named
                ' "ci-out-of-office-manager" matches as well.
                If rule.DisplayName.ToLower() = "CI-Out-of-Office-Manager".ToLower() Then

                    If (DebugMode) Then
                        TraceUtils.WriteLine("DeleteDelegate 4")
                    End If
                    ruleID = rule.Id


                    If DebugMode Then
                        TraceUtils.WriteLine("Rule found ID: " & ruleID)
                    End If

                    ' When the response reports an Outlook rule blob, UpdateRule is called with
                    ' the matched rule and True before the rule is deleted. A failure in this step
                    ' is always traced, not just in DebugMode, and is then swallowed, so the
                    ' deletion still runs.
                    If res.OutlookRuleBlobExists Then
                        Try
                            If DebugMode Then
                                TraceUtils.WriteLine("frR OutlookRuleBlobExists: " & rule.DisplayName)
                            End If

                            ewsService.UpdateRule(rule, True)

                            If DebugMode Then
                                TraceUtils.WriteLine("frR OutlookRuleBlob removed")
                            End If

                        Catch ex As Exception
                            TraceUtils.WriteLine("DeleteDelegate OutlookRuleBlobExists Ex:" & ex.ToString())
                        End Try
                    End If

                    ' The delete uses the Id taken from the matched rule. Exit For then stops the
                    ' loop, so any later rules with the same name are left in place.
                    ewsService.DeleteRule(ruleID)

                    If (DebugMode) Then
                        TraceUtils.WriteLine("DeleteDelegate 5")
                    End If

                    Exit For
                End If
            Next

        Catch ex As Exception
            If (DebugMode) Then
                TraceUtils.WriteLine("DeleteDelegate Ex:" & ex.ToString())
            End If
            ' A bare Throw rethrows the original exception with its stack trace unchanged.
            Throw
        End Try
    End Sub

#End Region

#Region "Rule Users"

    ''' <summary>
    ''' Returns the address of the first forward-to recipient of the first rule whose display name
    ''' matches CI-Out-of-Office-Manager without regard to case. It returns Nothing when no rule
    ''' matches or any step fails, because unlike DeleteRule it does not rethrow errors.
    ''' </summary>
    Function RuleForwardingUser() As String

        If (DebugMode) Then
            TraceUtils.WriteLine("RuleForwardingUser 1")
        End If

        Try

            Dim res As GetRulesResponse = ewsService.GetRules()
            If (DebugMode) Then
                TraceUtils.WriteLine("RuleForwardingUser 2")
            End If

            Dim ruleID As String = String.Empty
            For i As Integer = 0 To res.Rules.Count - 1
                If (DebugMode) Then
                    TraceUtils.WriteLine("RuleForwardingUser 3")
                End If

                Dim rule As Rule = res.Rules(i)

                If rule.DisplayName.ToLower() = "CI-Out-of-Office-Manager".ToLower() Then

                    If (DebugMode) Then
                        TraceUtils.WriteLine("RuleForwardingUser 4")
                    End If
                    ruleID = rule.Id


                    If DebugMode Then
                        TraceUtils.WriteLine("Rule found ID: " & ruleID)
                    End If

                    ' Only recipient index 0 is read. If the rule has no forward recipients, the
                    ' resulting exception is caught below and the function returns Nothing.
                    Return rule.Actions.ForwardToRecipients(0).EmailAddress
                End If
            Next

        Catch ex As Exception
            If (DebugMode) Then
                TraceUtils.WriteLine("RuleForwardingUser Ex:" & ex.ToString())
            End If
        End Try
        Return Nothing
    End Function

#End Region


    Private Sub InitMailbox(ServerUrl As String, mailbox As String)

    End Sub

    ''' <summary>
    ''' Lists inbox messages of the mailbox named by sMailbox and copies the subject, sender name,
    ''' recipient names, received time, read and attachment flags and item id into clsMessage
    ''' objects.
    ''' </summary>
    Public Function GetMessagesFromMailbox(sMailbox As String, ReadMessages As Boolean, UnReadMessages As Boolean,
                                           HasAttachments As Boolean, ReceivedAfter As Boolean, DateFrom As DateTime) _
        As List(Of clsMessage)
        Dim rtnList As New List(Of clsMessage)

        Try

            If DebugMode Then
                TraceUtils.WriteLine("WebServiceSet 1")
            End If

            Dim iMailbox As New Mailbox(sMailbox)

            Dim mailfolder As New StandardFolderId(StandardFolder.Inbox, iMailbox)

            ' All four restrictions are built here, but only those whose flag is True are added to
            ' the list. A False flag means no filter at all, not the opposite filter; for example,
            ' HasAttachments False does not limit the result to messages without attachments.
            ' ReadMessages True adds IsRead = True, while UnReadMessages True adds IsRead = False.
            ' Setting both flags puts both conditions under the And, and no item meets both.
            Dim restRead As New IsEqualTo(MessagePropertyPath.IsRead, ReadMessages)
            Dim restUnRead As New IsEqualTo(MessagePropertyPath.IsRead, Not UnReadMessages)
            Dim restAttach As New IsEqualTo(ItemPropertyPath.HasAttachments, HasAttachments)
            Dim restDatefrom As New IsGreaterThanOrEqualTo(MessagePropertyPath.ReceivedTime, DateFrom)

            Dim restrictions As New List(Of Restriction)

            If ReadMessages Then restrictions.Add(restRead)
            If UnReadMessages Then restrictions.Add(restUnRead)
            If HasAttachments Then restrictions.Add(restAttach)
            If ReceivedAfter Then restrictions.Add(restDatefrom)

            Dim resMessage As FindItemResponse = Nothing
            ' The And is always built, but it is passed only when at least one restriction exists.
            ' With an empty list, FindItem is called with the folder alone.
            Dim restAnd As New [And](restrictions)

            If restrictions.Count = 0 Then
                resMessage = ewsService.FindItem(mailfolder)
            Else
                resMessage = ewsService.FindItem(mailfolder, restAnd)
            End If

            For I As Integer = 0 To resMessage.Items.Count - 1
                ' Items in the result that are not Message objects are skipped.
                If TypeOf resMessage.Items(I) Is Message Then

                    Dim addMess As New clsMessage
                    ' Each message is fetched again by its ItemId, one service call per item, and
                    ' the fields below are read from that full message.
                    Dim mess As Message = ewsService.GetMessage(resMessage.Items(I).ItemId)

                    addMess.Subject = mess.Subject
                    addMess.FromName = mess.From.Name

                    ' Recipient names are joined with ";" and no separator is added after the last
                    ' one. For example, names A, B and C give "A;B;C", and no recipients give an
                    ' empty string.
                    Dim toys As String = String.Empty
                    For ii As Integer = 0 To mess.ToRecipients.Count - 1
                        toys += mess.ToRecipients(ii).Name
                        If ii < mess.ToRecipients.Count - 1 Then
                            toys += ";"
                        End If
                    Next
                    addMess.ToMail = toys
                    ' An error while reading ReceivedTime is ignored, and the field keeps its
                    ' clsMessage default.
                    Try
                        addMess.ReceivedTime = mess.ReceivedTime
                    Catch ex As Exception
                    End Try
                    If mess.IsRead Then
                        addMess.IsRead = True
                    Else
                        addMess.IsRead = False
                    End If
                    If mess.HasAttachments Then
                        addMess.HasAttachments = True
                    Else
                        addMess.HasAttachments = False
                    End If

                    addMess.ItemID = resMessage.Items(I).ItemId

                    rtnList.Add(addMess)
                End If
            Next
        Catch eser As ServiceRequestException
            If DebugMode Then
                TraceUtils.WriteLine("ERROR SRE WebServiceSet: " & eser.Message.ToString)
            End If
            If DebugMode Then
                TraceUtils.WriteLine("ERROR SRE WebServiceSet XML: " & eser.XmlMessage.ToString)
            End If
            Throw New System.Exception(eser.Message.ToString)
        Catch ewe As WebException
            If DebugMode Then
                TraceUtils.WriteLine("ERROR WE WebServiceSet: " & ewe.Message.ToString)
            End If
            Throw New System.Exception(ewe.Message.ToString)
        End Try

        Return rtnList
    End Function

    ''' <summary>
    ''' The days string is converted with CInt. A non-numeric value throws an InvalidCastException
    ''' that neither handler below catches, so it reaches the caller as is.
    ''' </summary>
    Public Function GetAppointmentsFromMailbox(sMailbox As String, days As String) _
        As List(Of clsAppointmentReturn)
        Dim rtnList As New List(Of clsAppointmentReturn)

        Try

            If DebugMode Then
                TraceUtils.WriteLine("WebServiceSet 1")
            End If

            Dim iMailbox As New Mailbox(sMailbox)

            Dim mailfolder As New StandardFolderId(StandardFolder.Calendar, iMailbox)

            ' The window is centred on today's midnight. With days "7", an appointment is kept
            ' only if it starts on or after Today minus 7 days and ends on or before Today plus 7
            ' days. An appointment that overlaps the window but starts before it or ends after it
            ' is left out.
            Dim m_startRestriction As New IsGreaterThanOrEqualTo(AppointmentPropertyPath.StartTime _
                                                                 , DateTime.Today.AddDays(-CInt(days)))

            Dim m_endRestriction As New IsLessThanOrEqualTo(AppointmentPropertyPath.EndTime _
                                                            , DateTime.Today.AddDays(CInt(days)))



            Dim m_restAnd As New [And](m_startRestriction, m_endRestriction)

            Dim resMessage As FindItemResponse = ewsService.FindItem(mailfolder, m_restAnd)

            For I As Integer = 0 To resMessage.Items.Count - 1
                If TypeOf resMessage.Items(I) Is Appointment Then

                    Dim addMess As New clsAppointmentReturn
                    ' Fields are read straight from the search result, with no per-item fetch as
                    ' in the message listing.
                    Dim mess As Appointment = resMessage.Items(I)

                    ' Each appointment is also written to the console, body text included, whether
                    ' or not DebugMode is set.
                    Console.WriteLine("Subject = " + mess.Subject)
                    Console.WriteLine("StartTime = " + mess.StartTime)
                    Console.WriteLine("EndTime = " + mess.EndTime)

                    Console.WriteLine("Body Preview = " + mess.BodyPlainText)

                    Console.WriteLine("----------------------------------------------------------------")

                    addMess.Subject = mess.Subject
                    addMess.EndTime = mess.EndTime
                    addMess.StartTime = mess.StartTime
                    rtnList.Add(addMess)
                End If
            Next
        Catch eser As ServiceRequestException
            If DebugMode Then
                TraceUtils.WriteLine("ERROR SRE WebServiceSet: " & eser.Message.ToString)
            End If
            If DebugMode Then
                TraceUtils.WriteLine("ERROR SRE WebServiceSet XML: " & eser.XmlMessage.ToString)
            End If
            Throw New System.Exception(eser.Message.ToString)
        Catch ewe As WebException
            If DebugMode Then
                TraceUtils.WriteLine("ERROR WE WebServiceSet: " & ewe.Message.ToString)
            End If
            Throw New System.Exception(ewe.Message.ToString)
        End Try

        Return rtnList
    End Function

    ''' <summary>
    ''' Lists every item in the Tasks folder of the given mailbox with no restriction, and copies
    ''' the subject, start date, due date and owner of each task into clsTasks.
    ''' </summary>
    Public Function GetTasksFromMailbox(sMailbox As String) _
        As List(Of clsTasks)
        Dim rtnList As New List(Of clsTasks)

        Try

            If DebugMode Then
                TraceUtils.WriteLine("WebServiceSet 1")
            End If

            Dim iMailbox As New Mailbox(sMailbox)

            Dim mailfolder As New StandardFolderId(StandardFolder.Tasks, iMailbox)

            Dim resMessage As FindItemResponse = ewsService.FindItem(mailfolder)


            For I As Integer = 0 To resMessage.Items.Count - 1
                If TypeOf resMessage.Items(I) Is Independentsoft.Exchange.Task Then

                    Dim addMess As New clsTasks
                    Dim mess As Independentsoft.Exchange.Task = resMessage.Items(I)

                    ' As with appointments, each task is echoed to the console whatever the value
                    ' of DebugMode.
                    Console.WriteLine("Subject = " + mess.Subject)
                    Console.WriteLine("StartTime = " + mess.StartDate)
                    Console.WriteLine("EndTime = " + mess.DueDate)
                    Console.WriteLine("Owner = " + mess.Owner)

                    Console.WriteLine("Body Preview = " + mess.BodyPlainText)

                    Console.WriteLine("----------------------------------------------------------------")

                    addMess.Subject = mess.Subject
                    addMess.StartDate = mess.StartDate
                    addMess.DueDate = mess.DueDate
                    addMess.Owner = mess.Owner
                    rtnList.Add(addMess)
                End If
            Next
        Catch eser As ServiceRequestException
            If DebugMode Then
                TraceUtils.WriteLine("ERROR SRE WebServiceSet: " & eser.Message.ToString)
            End If
            If DebugMode Then
                TraceUtils.WriteLine("ERROR SRE WebServiceSet XML: " & eser.XmlMessage.ToString)
            End If
            Throw New System.Exception(eser.Message.ToString)
        Catch ewe As WebException
            If DebugMode Then
                TraceUtils.WriteLine("ERROR WE WebServiceSet: " & ewe.Message.ToString)
            End If
            Throw New System.Exception(ewe.Message.ToString)
        End Try

        Return rtnList
    End Function


    ''' <summary>
    ''' Callback signature for progress reports that carry a paging offset and the total number of
    ''' items in the view.
    ''' </summary>
    Public Delegate Sub BgwInfoEventHandler(IndexedPagingOffset As Integer, TotalItemsInView As Integer)

    ''' <summary>
    ''' Parameterless callback signature used to signal that reading has finished.
    ''' </summary>
    Public Delegate Sub ReadDoneEventHandler()
End Class
