' Reads and writes one user's Exchange out-of-office settings, forwarding state and out-of-office
' calendar entries through the shared web-service object cWS. GetOofSettings turns the stored HTML
' replies into plain text unless HTML format is configured. SetOofSettings does the reverse: it
' wraps text in div/font markup and turns newlines into <br> before sending. ReplaceTextVariables
' fills the user's oof date fields, stretching the end and return dates across back-to-back
' appointments, and then hands placeholder substitution to clsReplacement. The Date* methods
' create or delete appointments in a user, resource-mailbox or public-folder calendar, tied to a
' database record by a named "id" extended property; only the two OOF methods create cWS when it
' is missing.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Mail
Imports System.Windows.Forms

Imports System.DirectoryServices

Imports Update4to5.DB

Partial Public Class UserResource

    ''' <summary>
    ''' Filled by SearchFolderStructure and keyed by Exchange folder id. Dictionary.Add throws on a
    ''' duplicate key, so walking the same tree twice without clearing this table fails.
    ''' </summary>
    Protected foldersTable As Dictionary(Of String, Independentsoft.Exchange.Folder) = New Dictionary(Of String, Independentsoft.Exchange.Folder)

    Public ReadOnly Property User() As User
        Get
            Return _user
        End Get
    End Property

    ''' <summary>
    ''' Loads the user through the AD controller by login name; the constructor taking a User below
    ''' skips this lookup and wraps the given object as is.
    ''' </summary>
    Public Sub New(ByVal sAMAccountName As String)
        Me._user = myADcontroller.GetUserBysAMAccountName(sAMAccountName)
    End Sub
    Public Sub New(ByVal user As User)
        Me._user = user
    End Sub


    Public Sub ResetOOF()
        'Anderung 29.04.2013
        Dim oofSettings As Independentsoft.Exchange.OutOfOffice = Me.GetOofSettings(False)
        ' Only acts when the reply is currently enabled. The settings are written twice with the
        ' same messages, first Disabled and then Enabled. SetOofSettings rewrites the messages in
        ' place, so the second call gets text already wrapped as "<div>…</div>"; because it starts
        ' with "<div>", it is not wrapped again.
        If oofSettings IsNot Nothing AndAlso oofSettings.State = Independentsoft.Exchange.OutOfOfficeState.Enabled Then
            oofSettings.State = Independentsoft.Exchange.OutOfOfficeState.Disabled
            SetOofSettings(oofSettings)
            oofSettings.State = Independentsoft.Exchange.OutOfOfficeState.Enabled
            SetOofSettings(oofSettings)
        End If
    End Sub


    Public Function GetOofSettings(addUTCTime As Boolean) As Independentsoft.Exchange.OutOfOffice
        Dim oofSettings As New Independentsoft.Exchange.OutOfOffice


        ' Created on first use with the credentials from cSettings and kept for later calls; the
        ' other methods of this class use cWS without creating it.
        If cWS Is Nothing Then
            cWS = New clsWebService(cSettings.User, cSettings.Password, cSettings.Domain, False)
        End If

        ' If the session for the user's mail address cannot be opened, the function returns
        ' Nothing, which ResetOOF checks for.
        If cWS.InitSession2010(Me.User.Mail) Then

            TraceUtils.WriteLine("--> GetOofSettings 1: " & Me.User.Mail)

            oofSettings = cWS.WebServiceGet(Me.User.Mail)

            TraceUtils.WriteLine("--> GetOofSettings: 2")

            ' A conversion failure is only logged and leaves the original HTML in the reply. A
            ' Nothing message becomes an empty string, so callers can apply string methods to both
            ' replies without checks.
            If Not (oofSettings.ExternalReply.Message Is Nothing) Then
                Try
                    If cSettings.UseHTMFormat Then
                        oofSettings.ExternalReply.Message = oofSettings.ExternalReply.Message
                    Else
                        ' Plain-text mode: the HTML held by Exchange goes through
                        ' GetOofMessageTextRepresentation so it can be edited as text.
                        oofSettings.ExternalReply.Message = GetOofMessageTextRepresentation(oofSettings.ExternalReply.Message)
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine(ex.ToString, "Error in Translate EX-Message to Text", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Else
                oofSettings.ExternalReply.Message = String.Empty
            End If

            If Not (oofSettings.InternalReply.Message Is Nothing) Then
                Try

                    If cSettings.UseHTMFormat Then
                        oofSettings.InternalReply.Message = oofSettings.InternalReply.Message
                    Else
                        oofSettings.InternalReply.Message = GetOofMessageTextRepresentation(oofSettings.InternalReply.Message)
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine(ex.ToString, "Error in Translate INT-Message to Text", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Else
                oofSettings.InternalReply.Message = String.Empty
            End If
            Return oofSettings
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Rewrites the messages of the passed object in place into HTML, then sends a separate
    ''' OutOfOffice that carries only State, ExternalAudience, Duration and the two replies.
    ''' </summary>
    Public Sub SetOofSettings(oofSettings As Independentsoft.Exchange.OutOfOffice)

        TraceUtils.WriteLine("SetOofSettings: " & Me.User.Mail)

        Try
            If cWS Is Nothing Then
                cWS = New clsWebService(cSettings.User, cSettings.Password, cSettings.Domain, False)
            End If


            ' A failed session makes the method return without sending anything and without any
            ' error for the caller.
            If cWS.InitSession2010(Me.User.Mail) = False Then
                Exit Sub
            End If

            Dim eServiceVOOF As New Independentsoft.Exchange.OutOfOffice

            eServiceVOOF.State = oofSettings.State
            eServiceVOOF.ExternalAudience = oofSettings.ExternalAudience

            If Not (oofSettings.Duration Is Nothing) Then
                ' Builds a new TimeDuration from the start and end times instead of reusing the
                ' caller's object; with no duration, none is sent.
                eServiceVOOF.Duration = New Independentsoft.Exchange.TimeDuration(oofSettings.Duration.StartTime, oofSettings.Duration.EndTime)
            End If

            TraceUtils.WriteLine("SetOofSettings - 1")


            'Die Nachrichten aufbereiten:
            'außen
            Dim SpecialFont As String = String.Empty
            ' Example: face Arial and size 2 give "<font face="Arial" size= 2>". The matching
            ' "</font>" is added in GetOofMessageHtmlRepresentation.
            If (String.IsNullOrEmpty(myFontFace) = False) Then
                SpecialFont = "<font face=""" & myFontFace & """"
                ' The size is appended only when a face is set. An empty font face leaves
                ' SpecialFont empty, and the messages are then wrapped in a bare <div>.
                If (String.IsNullOrEmpty(myFontSize) = False) Then SpecialFont = SpecialFont & " size= " & myFontSize
                SpecialFont = SpecialFont & ">"
            End If

            TraceUtils.WriteLine("SetOofSettings - 2")

            Try
                ' An empty external reply stays empty. A conversion error is logged and leaves the
                ' raw message in place, which then gets the newline replacement further down.
                If String.IsNullOrEmpty(oofSettings.ExternalReply.Message) Then
                    oofSettings.ExternalReply.Message = String.Empty
                Else
                    oofSettings.ExternalReply.Message = GetOofMessageHtmlRepresentation(oofSettings.ExternalReply.Message, SpecialFont)
                End If

            Catch ex As Exception
                TraceUtils.WriteLine(ex.ToString)
            End Try

            TraceUtils.WriteLine("SetOofSettings - 3")

            'intern
            If String.IsNullOrEmpty(oofSettings.InternalReply.Message) Then
                TraceUtils.WriteLine("SetOofSettings - 4a")

                ' An empty internal reply takes over the external reply, which is already
                ' converted, so internal senders receive the same HTML as external ones.
                oofSettings.InternalReply.Message = oofSettings.ExternalReply.Message
            Else
                TraceUtils.WriteLine("SetOofSettings - 4b")

                If String.IsNullOrEmpty(oofSettings.InternalReply.Message) Then
                    oofSettings.InternalReply.Message = String.Empty
                Else
                    oofSettings.InternalReply.Message = GetOofMessageHtmlRepresentation(oofSettings.InternalReply.Message, SpecialFont)
                End If

            End If

            TraceUtils.WriteLine("SetOofSettings - 5")

            Dim ret_ex As Boolean = False
            Dim ret_int As Boolean = False
            Try
                ' A message counts as HTML when it contains "<body" or "<div>" in any case. Text
                ' that went through GetOofMessageHtmlRepresentation always starts with <div>, so
                ' only empty or unconverted messages take the plain-text branch. An exception here
                ' leaves both flags False.
                If oofSettings.ExternalReply.Message.ToLower.IndexOf("<body") > -1 Then
                    ret_ex = True
                End If
                If ret_ex = False Then
                    If oofSettings.ExternalReply.Message.ToLower.IndexOf("<div>") > -1 Then ret_ex = True
                End If
                If oofSettings.InternalReply.Message.ToLower.IndexOf("<body") > -1 Then
                    ret_int = True
                End If
                If ret_int = False Then
                    If oofSettings.InternalReply.Message.ToLower.IndexOf("<div>") > -1 Then ret_int = True
                End If
            Catch ex As Exception
                TraceUtils.WriteLine("Error SetOofSettings - 5: {0}", ex.ToString)
            End Try


            TraceUtils.WriteLine("SetOofSettings - 6")

            eServiceVOOF.ExternalReply = New Independentsoft.Exchange.ReplyBody()
            If ret_ex Then
                eServiceVOOF.ExternalReply.Message = oofSettings.ExternalReply.Message
            Else
                ' Plain text gets its line breaks as <br> so they survive as HTML.
                eServiceVOOF.ExternalReply.Message = oofSettings.ExternalReply.Message.Replace(Environment.NewLine, "<br>")
            End If

            TraceUtils.WriteLine("SetOofSettings - 7")

            eServiceVOOF.InternalReply = New Independentsoft.Exchange.ReplyBody()
            If ret_int Then
                eServiceVOOF.InternalReply.Message = oofSettings.InternalReply.Message
            Else
                eServiceVOOF.InternalReply.Message = oofSettings.InternalReply.Message.Replace(Environment.NewLine, "<br>")
            End If

            TraceUtils.WriteLine("SetOofSettings - 8")

            Try
                ' A failed send is only logged; the method goes on and the caller is not told.
                cWS.WebServiceSet(User, eServiceVOOF)
            Catch ex As Exception
                TraceUtils.WriteLine("ERROR SetOofSettings - 8: {0}", ex.ToString)
            End Try


            TraceUtils.WriteLine("SetOofSettings - 9")

            ' Any exception from the rule reset is swallowed so it cannot undo a successful send.
            ' The outer Catch rethrows only errors from the steps not guarded above.
            If cSettings.chkResetOofRules Then
                Try
                    ResetOoFRules()
                Catch ex As Exception

                End Try
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' If the source contains "&lt;html" in any case, everything before that tag is cut off;
    ''' otherwise the text is wrapped in html/body so the converter always gets a full document. The
    ''' converter outputs plain text and keeps hyperlinks.
    ''' </summary>
    Private Function GetOofMessageTextRepresentation(source As String) As String
        If source.IndexOf("<html", StringComparison.OrdinalIgnoreCase) >= 0 Then
            source = source.Substring(source.IndexOf("<html", StringComparison.OrdinalIgnoreCase))
        Else
            source = String.Format("<html><body>{0}</body></html>", source)
        End If


        Dim targetRTF As String = Nothing
        Dim conv As SautinSoft.HtmlToRtf
        conv = New SautinSoft.HtmlToRtf()

        If Not conv Is Nothing Then
            conv.Serial = "YOUR_SERIAL_NUMBER"

            conv.PreserveHyperlinks = True
            conv.OutputFormat = SautinSoft.HtmlToRtf.eOutputFormat.Text

            targetRTF = conv.ConvertString(source)
        End If
        Return targetRTF

    End Function

    ''' <summary>
    ''' Example with FontString "&lt;font face=""Arial""&gt;" and source "Away" + NewLine + "Back":
    ''' there is no "&lt;/html&gt;", so the newline becomes &lt;br&gt;, and the result is
    ''' "&lt;div&gt;&lt;font face=""Arial""&gt;Away&lt;br&gt;Back&lt;/font&gt;&lt;/div&gt;". A full
    ''' document containing "&lt;/html&gt;" keeps its newlines. A source that already starts with
    ''' "&lt;div&gt;" is not wrapped. Errors return an empty string.
    ''' </summary>
    Private Function GetOofMessageHtmlRepresentation(source As String, FontString As String) As String

        TraceUtils.WriteLine("GetOofMessageHtmlRepresentation - 1")
        TraceUtils.WriteLine("Source: " & source)

        If String.IsNullOrEmpty(source) Then
            Return String.Empty
        End If


        Try

            If Not source.ToLower.Contains("</html>") Then
                source = source.Replace(Environment.NewLine, "<br>")
            End If

            If String.IsNullOrEmpty(FontString) Then
                If Not source.ToLower.StartsWith("<div>") Then source = String.Format("<div>{0}</div>", source)
            Else
                If Not source.ToLower.StartsWith("<div>") Then source = String.Format("<div>{0}{1}</font></div>", FontString, source)
            End If

            Return source

        Catch ex As Exception
            TraceUtils.WriteLine("EX GetOofMessageHtmlRepresentation: " & ex.ToString)
            Return String.Empty
        End Try

    End Function

    Public Function GetForwardInfo() As ForwardInfo

        Dim info As New ForwardInfo
        ' mySelected_user is loaded from the login only when it is not already set.
        If mySelected_user Is Nothing Then
            mySelected_user = myADcontroller.GetUserBysAMAccountName(Me.User.Login)
        End If

        ' In AD mode the values are read from the directory user. In EWS-only mode the forwarding
        ' target comes from a mailbox rule and is resolved through the global address list.
        If Not WorkModeEWSOnly Then
            info.AltRecipient = mySelected_user.AltRecipient
            info.DeliverAndRedirect = mySelected_user.DeliverAndRedirect
        Else
            info.AltRecipient = cWS.RuleForwardingUser()

            If Not String.IsNullOrEmpty(info.AltRecipient) Then
                Dim aGALuser As User = cWS.GetGALUserBysAMAccountName(info.AltRecipient)
                info.AltRecipient = aGALuser.OurDisplayName
                ' Rule forwarding is always reported as deliver-and-redirect. The same values are
                ' written back into mySelected_user, so later readers of that object agree with
                ' this result. With no rule, info keeps its defaults.
                info.DeliverAndRedirect = True
                mySelected_user.AltRecipient = aGALuser.OurDisplayName
                mySelected_user.DeliverAndRedirect = True
            End If
        End If

        Return info
    End Function

    Public Sub SetForwardInfo(info As ForwardInfo)
        If WorkModeEWSOnly = False Then
            ' Only written in AD mode and only when the requested server version comes after
            ' Exchange2010 in the enum order; in other cases nothing is changed and nothing is
            ' logged.
            If cWS.ewsService.RequestServerVersion > Independentsoft.Exchange.ExchangeVersion.Exchange2010 Then
                myADcontroller.SetForwardingAddressForUser(User, info.AltRecipient, info.DeliverAndRedirect)
            End If
        Else
            TraceUtils.WriteLine(String.Format("WorkModeEWSOnly {0} - Exit SetForwardInfo", WorkModeEWSOnly))
        End If
    End Sub

    ''' <summary>
    ''' Only clears forwarding in AD mode. A missing controller skips the reset, and errors are
    ''' logged rather than raised.
    ''' </summary>
    Public Sub ResetForwardInfo()
        If WorkModeEWSOnly Then
            TraceUtils.WriteLine(String.Format("WorkModeEWSOnly {0} - Exit ResetForwardInfo", WorkModeEWSOnly))
            Exit Sub
        End If

        Try
            If myADcontroller IsNot Nothing Then myADcontroller.ResetForwardingAddressForUser(User)
        Catch ex As Exception
            TraceUtils.WriteLine(String.Format("ERROR ResetForwardInfo: {0}", ex.ToString))
        End Try
    End Sub
    ''' <summary>
    ''' Pushes a return date past back-to-back absences. If an appointment starts exactly on the
    ''' candidate date, the candidate becomes AddWorkingDays(that appointment's end date, 1), and
    ''' the search starts again. Example: the candidate is D, an appointment runs from D to E, so
    ''' the next candidate is the working day after E. The loop stops once no appointment starts on
    ''' the candidate.
    ''' </summary>
    Private Function CheckReturnDate(Appointments As List(Of UserPropertiesInfo), StartDate As DateTime, str_usr As String) As DateTime

        Dim retDate As DateTime = StartDate
        Dim ExitLoop As Boolean = False
        While ExitLoop = False
            Dim cnt As Integer = 0
            Dim CheckDate As DateTime = StartDate
            For i As Integer = 0 To Appointments.Count - 1
                ' Exact DateTime equality, time included. An appointment starting at 08:00 on the
                ' candidate day does not match a candidate at midnight.
                If Appointments(i).From = CheckDate Then
                    cnt += 1
                    Dim dt0 As DateTime = CurrentUser_Appointments(i).To
                    ' The time is cut to midnight so the next candidate can match appointments
                    ' that start at 00:00.
                    Dim dt As DateTime = DateSerial(dt0.Year, dt0.Month, dt0.Day)
                    retDate = AddWorkingDays(dt, 1)
                    Exit For
                End If
            Next
            If cnt = 0 Then
                Exit While
            Else
                StartDate = retDate
            End If
        End While
        Return retDate
    End Function

    ''' <summary>
    ''' Extends the absence end. While an appointment starts exactly on AddWorkingDays(current end,
    ''' 1), the end becomes that appointment's To, time included. The first gap ends the loop.
    ''' </summary>
    Private Function CheckUntilDate(Appointments As List(Of UserPropertiesInfo), StartDate As DateTime, str_usr As String) As DateTime

        Dim retDate As DateTime = StartDate
        Dim ExitLoop As Boolean = False
        While ExitLoop = False
            Dim cnt As Integer = 0
            Dim CheckDate As DateTime = AddWorkingDays(StartDate, 1)
            For i As Integer = 0 To Appointments.Count - 1
                If Appointments(i).From = CheckDate Then
                    cnt += 1
                    retDate = Appointments(i).To
                    Exit For
                End If
            Next
            If cnt = 0 Then
                Exit While
            Else
                StartDate = retDate
            End If
        End While
        Return retDate
    End Function

    ''' <summary>
    ''' Fills the user's oof fields (from, to, at, back, personal info) and the global forward
    ''' texts. It then chooses HTML or text substitution with the same "&lt;body"/"&lt;div&gt;" test
    ''' used by SetOofSettings.
    ''' </summary>
    Public Function ReplaceTextVariables(source As String, Appointments As List(Of UserPropertiesInfo), forwardInfo As ForwardInfo, AInfo As UserPropertiesInfo, MessageIsForExternal As Boolean) As String


        If forwardInfo.Enabled Then
            SetValuesForForwarding(forwardInfo)
        Else
            BlankValuesForForwarding()
        End If

        Me.User.oofFrom = AInfo.From.ToString
        Me.User.oofTo = AInfo.To.ToString
        ' Overwrites the plain end date with the end extended over following appointments.
        Me.User.oofTo = CheckUntilDate(Appointments, AInfo.To, Me.User.Login).ToString
        Me.User.personalInfo = AInfo.NoteXtnd


        'mögliches Endedatum auf kommenden Arbeitstag ausweiten ...
        Try
            ' A one-day absence, where the start equals the extended end time included, moves the
            ' date into oofAt and blanks the range fields. If either string does not parse as a
            ' date, the Catch applies the same rule with a plain string comparison.
            If CDate(Me.User.oofFrom) = CDate(Me.User.oofTo) Then
                Me.User.oofAt = Me.User.oofTo
                Me.User.oofFrom = ""
                Me.User.oofTo = ""
            Else
                Me.User.oofAt = ""
            End If
        Catch ex As Exception

            If Me.User.oofFrom = Me.User.oofTo Then
                Me.User.oofAt = Me.User.oofTo
                Me.User.oofFrom = ""
                Me.User.oofTo = ""
            Else
                Me.User.oofAt = ""
            End If

        End Try

        ' Enabled with InfoOnly, or forwarding disabled, sets the standard forward texts. Enabled
        ' without InfoOnly leaves both empty.
        If forwardInfo.Enabled Then
            str_isMailForward = ""
            str_isMailForwardOL = ""
            If forwardInfo.InfoOnly Then
                str_isMailForward = str_isMailForwardStandard
                str_isMailForwardOL = str_isMailForwardStandardOL
            Else
                str_isMailForward = ""
                str_isMailForwardOL = ""
            End If

        Else
            str_isMailForward = str_isMailForwardStandard
            str_isMailForwardOL = str_isMailForwardStandardOL
        End If

        Dim dt0 As DateTime = AInfo.To
        Dim dt As DateTime = DateSerial(dt0.Year, dt0.Month, dt0.Day)

        ' The return date is the working day after the midnight of AInfo.To (the end before
        ' extension). CheckReturnDate then moves it past any appointments that follow on directly.
        Dim ReturnDate As DateTime = AddWorkingDays(dt, 1)
        ReturnDate = CheckReturnDate(Appointments, ReturnDate, Me.User.Login)

        ' CStr formats the date with the current culture, and that is the text placed into the
        ' message.
        Me.User.oofBack = CStr(ReturnDate)

        Dim repl As New clsReplacement

        Dim ret_ex As Boolean = False

        ' The message is treated as HTML when it contains "<body" or "<div>" in any case;
        ' otherwise text substitution is used.
        If source.ToLower.IndexOf("<body") > -1 Then
            ret_ex = True
        End If
        If ret_ex = False Then
            If source.ToLower.IndexOf("<div>") > -1 Then ret_ex = True
        End If

        If ret_ex Then
            Return repl.ReplaceHTMVariable(Me.User, source, MessageIsForExternal)
        Else
            Return repl.ReplaceTxTVariable(Me.User, source, MessageIsForExternal)
        End If

    End Function

    ''' <summary>
    ''' Depth-first walk: every folder returned under folderId is added to foldersTable, and the
    ''' walk goes down only into folders that report subfolders.
    ''' </summary>
    Protected Sub SearchFolderStructure(folderId As Independentsoft.Exchange.FolderId)
        Dim response As Independentsoft.Exchange.FindFolderResponse = cWS.ewsService.FindFolder(folderId, Independentsoft.Exchange.FolderPropertyPath.AllPropertyPaths)
        For i As Integer = 0 To response.Folders.Count - 1
            Dim folder As Independentsoft.Exchange.Folder = response.Folders(i)
            foldersTable.Add(folder.FolderId.Id, folder)
            If folder.HasSubFolders Then
                SearchFolderStructure(folder.FolderId)
            End If
        Next
    End Sub


    ''' <summary>
    ''' When the configured public folder is a resource mailbox, the work is handed to
    ''' DateToLocalFolder2010 with that mailbox name. Otherwise the folders returned under the
    ''' public folders root are searched by display name, and the appointment is created there.
    ''' </summary>
    Public Sub DateToPublicFolder2010(databaseID As String, sTartdate As Date, eNddate As Date, sUbject As String, OutOfOffice As Boolean)

        If DebugMode = True Then
            TraceUtils.WriteLine("DateToLocalPublicFolder2010: START")
        End If

        If cSettings.PublicFolderIsRessourceMailbox Then
            Dim pf_mbox As String = cSettings.PublicFolder
            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalPublicFolder2010 RMailBox: " & pf_mbox)
            End If

            DateToLocalFolder2010(pf_mbox, databaseID, sTartdate, eNddate, sUbject, "", OutOfOffice)

            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalPublicFolder2010 EXIT RMailBox")
            End If

        Else

            Dim response As Independentsoft.Exchange.FindFolderResponse
            response = cWS.ewsService.FindFolder(Independentsoft.Exchange.StandardFolder.PublicFoldersRoot)
            Dim folder As Independentsoft.Exchange.Folder = Nothing
            Dim folderFound As Boolean = False
            For i As Integer = 0 To response.Folders.Count - 1
                folder = response.Folders(i)
                If DebugMode = True Then
                    TraceUtils.WriteLine("DateToLocalPublicFolder2010: Search: " & folder.ToString & " Found: " & response.Folders(i).ToString)
                End If
                ' Case-insensitive match on the display name; the first match wins. If there is no
                ' match, the user sees a message box and nothing is created.
                If folder.DisplayName.ToLower = cSettings.PublicFolder.ToLower Then
                    folderFound = True
                    Exit For
                End If
            Next

            If folderFound = False Then
                MessageBox.Show("Public Folder 2010 not found")
                Exit Sub
            End If

            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalPublicFolder2010: 1 = " & sUbject)
            End If
            'Und jetzt den Termin selbst anlegen:
            Dim appointment As Independentsoft.Exchange.Appointment = New Independentsoft.Exchange.Appointment()
            appointment.Subject = sUbject
            ' The start and end are joined into the body with the current culture's date format.
            appointment.Body = New Independentsoft.Exchange.Body(sUbject & " --- Start: " & sTartdate & " --- Ende: " & eNddate)
            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalPublicFolder2010: 2")
            End If

            appointment.StartTime = sTartdate

            If OutOfOffice = True Then
                If DebugMode = True Then
                    TraceUtils.WriteLine("DateToLocalPublicFolder2010: 3a")
                End If
                ' For an all-day absence the end is moved one day later, so an absence ending on
                ' day D gets EndTime D+1 and day D is still covered.
                eNddate = DateAdd(DateInterval.Day, 1, eNddate)
                appointment.IsAllDayEvent = True
            Else
                If DebugMode = True Then
                    TraceUtils.WriteLine("DateToLocalPublicFolder2010: 3b")
                End If
                appointment.IsAllDayEvent = False
            End If

            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalPublicFolder2010: 4")
            End If
            appointment.EndTime = eNddate

            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalPublicFolder2010: 5")
            End If
            appointment.MeetingStatus = Independentsoft.Exchange.MeetingStatus.Meeting

            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalPublicFolder2010: 6")
            End If
            appointment.BusyStatus = Independentsoft.Exchange.BusyStatus.OutOfOffice
            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalPublicFolder2010: 7")
            End If

            Try
                Dim tz As Double
                ' Local UTC offset in hours. CInt rounds it to a whole number, so half-hour
                ' offsets are not kept. Failures are logged only in debug mode and leave the
                ' default zone.
                tz = TimeZone.CurrentTimeZone.GetUtcOffset(Now()).TotalHours

                appointment.MeetingTimeZone = New Independentsoft.Exchange.TimeZone(CInt(tz))
                appointment.MeetingTimeZone.Offset.IsNegative = True
            Catch ex As Exception
                If DebugMode = True Then
                    TraceUtils.WriteLine("ERROR DateToLocalPublicFolder2010 tz: " & ex.ToString)
                End If
            End Try


            Try
                Dim resp As Independentsoft.Exchange.GetServerTimeZonesResponse
                resp = cWS.ewsService.GetServerTimeZones()
                Dim tz As Independentsoft.Exchange.TimeZoneDefinition = Nothing
                For Each staticdefinition As Independentsoft.Exchange.TimeZoneDefinition In resp.TimeZoneDefinitions
                    ' Takes the last server time zone whose name contains "Berlin". If none is
                    ' found, StartTimeZone is set to Nothing.
                    If staticdefinition.Name.IndexOf("Berlin") > -1 Then
                        tz = staticdefinition
                    End If
                Next

                appointment.StartTimeZone = tz
            Catch ex As Exception
                If DebugMode = True Then
                    TraceUtils.WriteLine("ERROR DateToLocalPublicFolder2010 tz1: " & ex.ToString)
                End If
            End Try

            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalPublicFolder2010: 8")
            End If
            ' String named property "id" in the PublicStrings set, holding databaseID.
            ' DateKillInPublicFolder2010 and DateKillInLocalFolder2010 find the appointment again
            ' by filtering on this same property.
            Dim prop As New Independentsoft.Exchange.PropertyName("id", Independentsoft.Exchange.StandardPropertySet.PublicStrings, Independentsoft.Exchange.MapiPropertyType.String)
            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalPublicFolder2010: 9")
            End If
            Dim ext As New Independentsoft.Exchange.ExtendedProperty(prop, databaseID)
            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalPublicFolder2010: 10")
            End If


            appointment.ExtendedProperties.Add(ext)

            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalPublicFolder2010: 11")
            End If
            ' Not wrapped in Try, so a creation failure reaches the caller.
            cWS.ewsService.CreateItem(appointment, folder.FolderId)

        End If


    End Sub

    Public Sub ResetOoFRules()
        Dim dir As String = Path.GetTempFileName()
        Dim replpar As New Dictionary(Of String, String)
        replpar.Add("loadMessage", "")
    End Sub

    ''' <summary>
    ''' An empty RessourceMailbox targets the calendar of the cWS session mailbox. A non-empty value
    ''' switches to the calendar of the mailbox named by cSettings.PublicFolder and stores that
    ''' mailbox in _ewsRessource. The appointment is built like the one in DateToPublicFolder2010.
    ''' </summary>
    Public Sub DateToLocalFolder2010(RessourceMailbox As String, databaseID As String, sTartdate As Date, eNddate As Date, sUbject As String, bOdy As String, OutOfOffice As Boolean)

        If DebugMode = True Then
            TraceUtils.WriteLine("DateToLocalFolder2010: START")
        End If

        Dim appointment As New Independentsoft.Exchange.Appointment
        Dim folderId As Independentsoft.Exchange.StandardFolderId

        If String.IsNullOrEmpty(RessourceMailbox) Then
            folderId = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Calendar, cWS.ewsMailbox)
        Else
            _ewsRessource = New Independentsoft.Exchange.Mailbox(cSettings.PublicFolder)
            TraceUtils.WriteLine("--> Service-Ressource UserView: " & _ewsRessource.EmailAddress)

            'identify the calendar:
            folderId = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Calendar, _ewsRessource)
        End If


        'Und jetzt den Termin selbst anlegen:

        If DebugMode = True Then
            TraceUtils.WriteLine("DateToLocalFolder2010: 1 = " & sUbject)
        End If

        appointment.Subject = sUbject
        appointment.Body = New Independentsoft.Exchange.Body(sUbject & " --- Start: " & sTartdate & " --- Ende: " & eNddate)
        If DebugMode = True Then
            TraceUtils.WriteLine("DateToLocalFolder2010: 2 = " & bOdy)
        End If

        appointment.StartTime = sTartdate

        If OutOfOffice = True Then
            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalFolder2010: 3a")
            End If
            ' An all-day absence ending on day D gets EndTime D+1, so day D is still included.
            eNddate = DateAdd(DateInterval.Day, 1, eNddate)
            appointment.IsAllDayEvent = True
        Else
            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalFolder2010: 3b")
            End If
            appointment.IsAllDayEvent = False
        End If


        If DebugMode = True Then
            TraceUtils.WriteLine("DateToLocalFolder2010: 4")
        End If
        appointment.EndTime = eNddate
        If DebugMode = True Then
            TraceUtils.WriteLine("DateToLocalFolder2010: 5")
        End If

        appointment.MeetingStatus = Independentsoft.Exchange.MeetingStatus.Meeting
        If DebugMode = True Then
            TraceUtils.WriteLine("DateToLocalFolder2010: 6")
        End If

        appointment.BusyStatus = Independentsoft.Exchange.BusyStatus.OutOfOffice
        If DebugMode = True Then
            TraceUtils.WriteLine("DateToLocalFolder2010: 7")
        End If

        Try
            Dim tz As Double
            tz = TimeZone.CurrentTimeZone.GetUtcOffset(Now()).TotalHours
            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalFolder2010: 8")
            End If

            ' Whole-hour local offset taken from CInt; errors here are logged only in debug mode.
            appointment.MeetingTimeZone = New Independentsoft.Exchange.TimeZone(CInt(tz))
            appointment.MeetingTimeZone.Offset.IsNegative = True
            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalFolder2010: 9")
            End If
        Catch ex As Exception
            If DebugMode = True Then
                TraceUtils.WriteLine("ERROR DateToLocalFolder2010 tz: " & ex.ToString)
            End If
        End Try


        Try
            Dim resp As Independentsoft.Exchange.GetServerTimeZonesResponse
            resp = cWS.ewsService.GetServerTimeZones()
            Dim tz As Independentsoft.Exchange.TimeZoneDefinition = Nothing
            For Each staticdefinition As Independentsoft.Exchange.TimeZoneDefinition In resp.TimeZoneDefinitions
                ' The last server zone whose name contains "Berlin" wins; with none, StartTimeZone
                ' becomes Nothing.
                If staticdefinition.Name.IndexOf("Berlin") > -1 Then
                    tz = staticdefinition
                End If
            Next
            appointment.StartTimeZone = tz
        Catch ex As Exception
            If DebugMode = True Then
                TraceUtils.WriteLine("ERROR DateToLocalFolder2010 tz1: " & ex.ToString)
            End If
        End Try


        Dim prop As New Independentsoft.Exchange.PropertyName("id", Independentsoft.Exchange.StandardPropertySet.PublicStrings, Independentsoft.Exchange.MapiPropertyType.String)

        ' Stores the record id under the named "id" property; DateKillInLocalFolder2010 searches
        ' by this property.
        Dim ext As New Independentsoft.Exchange.ExtendedProperty(prop, databaseID)
        If DebugMode = True Then
            TraceUtils.WriteLine("DateToLocalFolder2010: 10")
        End If

        appointment.ExtendedProperties.Add(ext)
        If DebugMode = True Then
            TraceUtils.WriteLine("DateToLocalFolder2010: 11")
        End If


        ' Creation errors are logged in debug mode and passed on to the caller.
        Try
            Dim tmp_itm As Independentsoft.Exchange.ItemId
            tmp_itm = cWS.ewsService.CreateItem(appointment, folderId)
            If DebugMode = True Then
                TraceUtils.WriteLine("Itemid: " & tmp_itm.Id)
            End If
        Catch ex As Exception
            If DebugMode = True Then
                TraceUtils.WriteLine("DateToLocalFolder2010 ex1: " & ex.ToString)
            End If
            Throw
        End Try

        If DebugMode = True Then
            TraceUtils.WriteLine("DateToLocalFolder2010: 12")
        End If

    End Sub

    ''' <summary>
    ''' Mirrors DateToPublicFolder2010: for a resource mailbox it calls DateKillInLocalFolder2010;
    ''' otherwise it finds the public folder by display name and deletes every appointment whose
    ''' "id" property equals info.Id.ToString. That text must match the databaseID string used when
    ''' the appointment was created.
    ''' </summary>
    Public Sub DateKillInPublicFolder2010(info As UserPropertiesInfo)

        If cSettings.PublicFolderIsRessourceMailbox Then
            Dim pf_mbox As String = cSettings.PublicFolder
            If DebugMode = True Then
                TraceUtils.WriteLine("DateKillInPublicFolder2010 RMailBox: " & pf_mbox)
            End If
            DateKillInLocalFolder2010(pf_mbox, info)

            If DebugMode = True Then
                TraceUtils.WriteLine("DateKillInPublicFolder2010 EXIT RMailBox")
            End If

        Else


            Dim prop As New Independentsoft.Exchange.PropertyName("id", Independentsoft.Exchange.StandardPropertySet.PublicStrings, Independentsoft.Exchange.MapiPropertyType.String)
            Dim eq As New Independentsoft.Exchange.IsEqualTo(prop, info.Id.ToString)
            Dim response As Independentsoft.Exchange.FindFolderResponse
            response = cWS.ewsService.FindFolder(Independentsoft.Exchange.StandardFolder.PublicFoldersRoot)
            Dim folder As Independentsoft.Exchange.Folder = Nothing
            Dim folderFound As Boolean = False
            For i As Integer = 0 To response.Folders.Count - 1
                folder = response.Folders(i)
                If folder.DisplayName.ToLower = cSettings.PublicFolder.ToLower Then
                    folderFound = True
                    Exit For
                End If
            Next

            If folderFound = False Then
                MessageBox.Show("Public Folder 2010 not found")
                Exit Sub
            End If


            Dim ItmResp As Independentsoft.Exchange.FindItemResponse
            ItmResp = cWS.ewsService.FindItem(folder.FolderId, Independentsoft.Exchange.AppointmentPropertyPath.AllPropertyPaths, eq)

            For i As Integer = 0 To ItmResp.Items.Count - 1
                If TypeOf (ItmResp.Items(i)) Is Independentsoft.Exchange.Appointment Then
                    Try
                        ' No cancellation notices are sent. Each failure is shown in a message
                        ' box, and the loop goes on with the next item.
                        cWS.ewsService.DeleteItem(ItmResp.Items(i).ItemId, Independentsoft.Exchange.SendMeetingInvitations.None)
                    Catch ex As Exception
                        MessageBox.Show(ex.ToString)
                    End Try
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Chooses the calendar the same way as DateToLocalFolder2010 and deletes matching appointments
    ''' permanently. A failed delete ends the loop and reaches the caller, so later matches stay in
    ''' place.
    ''' </summary>
    Public Sub DateKillInLocalFolder2010(RessourceMailbox As String, info As UserPropertiesInfo)

        Dim prop As New Independentsoft.Exchange.PropertyName("id", Independentsoft.Exchange.StandardPropertySet.PublicStrings, Independentsoft.Exchange.MapiPropertyType.String)
        Dim eq As New Independentsoft.Exchange.IsEqualTo(prop, info.Id.ToString)
        Dim folderId As Independentsoft.Exchange.StandardFolderId

        If String.IsNullOrEmpty(RessourceMailbox) Then
            folderId = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Calendar, cWS.ewsMailbox)
        Else
            _ewsRessource = New Independentsoft.Exchange.Mailbox(cSettings.PublicFolder)
            TraceUtils.WriteLine("--> Service-Ressource UserView: " & _ewsRessource.EmailAddress)

            'identify the calendar:
            folderId = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Calendar, _ewsRessource)
        End If


        Dim ItmResp As Independentsoft.Exchange.FindItemResponse
        ItmResp = cWS.ewsService.FindItem(folderId, Independentsoft.Exchange.AppointmentPropertyPath.AllPropertyPaths, eq)

        For i As Integer = 0 To ItmResp.Items.Count - 1
            If TypeOf (ItmResp.Items(i)) Is Independentsoft.Exchange.Appointment Then
                cWS.ewsService.DeleteItem(ItmResp.Items(i).ItemId, Independentsoft.Exchange.DeleteType.HardDelete)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the address of the mailbox that the cWS session currently works on.
    ''' </summary>
    Public Function GetReadUserMailbox() As String

        TraceUtils.WriteLine("GetReadUserMailbox 2010")
        Return cWS.ewsMailbox.EmailAddress

    End Function



End Class
