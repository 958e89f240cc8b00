' Wraps one directory user and handles their Exchange out-of-office replies, their forwarding data
' and their absence appointments. It works through the shared web-service object cWS, the
' directory controller myADcontroller and the settings in cSettings. GetOofSettings reads the
' replies and can turn their HTML into plain text for editing. SetOofSettings turns the text back
' into HTML and sends a newly built OutOfOffice object. ReplaceTextVariables fills the user's
' placeholder fields (absence range, return day, forwarding target) before clsReplacement
' substitutes them into a message. The appointment methods create and delete calendar items tagged
' with an "id" extended property that holds a database id.
Imports Independentsoft.Exchange
Imports System.IO
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports Update4to5.DB

''' <summary>
''' This Class is the basic Class to query the Setting for vacation
''' </summary>
''' <remarks></remarks>
Public Class UserResource
    ''' <summary>
    ''' Filled by SearchFolderStructure with every folder found below a start folder, keyed by the
    ''' folder's Id string.
    ''' </summary>
    Protected foldersTable As New Dictionary(Of String, Independentsoft.Exchange.Folder)

    ''' <summary>
    ''' Set only by the constructors. The forwarding and oof fields that ReplaceTextVariables and
    ''' its helpers write land on this same instance, which the User property hands out.
    ''' </summary>
    Private _user As User

    ''' <summary>
    ''' Get a user from an AD-User
    ''' </summary>
    ''' <param name="sAMAccountName">AD-User</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal sAMAccountName As String)
        ' The user is looked up through the shared myADcontroller, so that controller must exist
        ' before this constructor runs.
        _user = myADcontroller.GetUserBysAMAccountName(sAMAccountName)
    End Sub

    ''' <summary>
    ''' Get a user create in adcontroller
    ''' </summary>
    ''' <param name="user">Object User</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal user As User)
        _user = user
    End Sub

    ''' <summary>
    ''' This property holds the user
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property User() As User
        Get
            Return _user
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt from cSettings.PublicFolder each time a resource-mailbox calendar is addressed, so
    ''' it only holds the last one used.
    ''' </summary>
    Private _ewsRessource As Independentsoft.Exchange.Mailbox

    ''' <summary>
    ''' Only acts when the server reports the state Enabled. It sends Disabled and then Enabled
    ''' again with the same content, so the server gets a fresh switch-on. Any other state is left
    ''' alone.
    ''' </summary>
    Public Sub ResetOOF()
        ' With UseHTMFormat off, this returns plain-text replies, and SetOofSettings converts them
        ' back to HTML before sending.
        Dim oofSettings As Independentsoft.Exchange.OutOfOffice = GetOofSettings(False)
        If oofSettings.State = Independentsoft.Exchange.OutOfOfficeState.Enabled Then
            oofSettings.State = Independentsoft.Exchange.OutOfOfficeState.Disabled
            SetOofSettings(oofSettings)
            oofSettings.State = Independentsoft.Exchange.OutOfOfficeState.Enabled
            ' The second call receives replies the first call already converted in place. For
            ' example, "Hi" became "<div>Hi</div>". Because that now starts with "<div>",
            ' GetOofMessageHtmlRepresentation leaves it unchanged, so the text is not wrapped
            ' twice.
            SetOofSettings(oofSettings)
        End If
    End Sub

    ''' <summary>
    ''' Get OOF-Settings for a user
    ''' </summary>
    ''' <returns>Independentsoft.Exchange.OutOfOffice</returns>
    ''' <remarks></remarks>
    Public Function GetOofSettings(ByVal addUTCTime As Boolean) As Independentsoft.Exchange.OutOfOffice
        ' This empty object is replaced by the server result. If the session cannot be opened,
        ' Exit Function returns Nothing instead of it.
        Dim oofSettings As Independentsoft.Exchange.OutOfOffice = New Independentsoft.Exchange.OutOfOffice()
        Dim myMailSMTP As String = ""


        ' In this class, cWS is created only here and in SetOofSettings. Every other member uses
        ' cWS as it is, so one of these two must have run first.
        If cWS Is Nothing Then
            cWS = New clsWebService(cSettings.User, cSettings.Password, cSettings.Domain, False)
        End If

        ' A failed session start ends the function with its default return value, Nothing.
        If cWS.InitSession2010(Me.User.Mail) = False Then
            Exit Function
        Else
            TraceUtils.WriteLine("--> GetOofSettings 1: " & Me.User.Mail)
            oofSettings = cWS.WebServiceGet(Me.User.Mail)
            TraceUtils.WriteLine("--> GetOofSettings: 2")

            ' A missing reply becomes an empty string, so callers can always treat Message as
            ' text.
            If Not oofSettings.ExternalReply.Message Is Nothing Then
                Try
                    ' With HTML format on, the server markup is kept. Otherwise it is reduced to
                    ' plain text. A conversion error is only traced, and the message stays as
                    ' fetched.
                    If cSettings.UseHTMFormat Then
                        oofSettings.ExternalReply.Message = oofSettings.ExternalReply.Message
                    Else
                        oofSettings.ExternalReply.Message = GetOofMessageTextRepresentation(oofSettings.ExternalReply.Message)
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("Error in Translate EX-Message to Text: {0}", ex.ToString)
                End Try
            Else
                oofSettings.ExternalReply.Message = String.Empty
            End If

            ' Same handling as the external reply, applied to the internal one.
            If Not oofSettings.InternalReply.Message Is Nothing Then
                Try
                    If cSettings.UseHTMFormat Then
                        oofSettings.InternalReply.Message = oofSettings.InternalReply.Message
                    Else
                        oofSettings.InternalReply.Message = GetOofMessageTextRepresentation(oofSettings.InternalReply.Message)
                    End If
                Catch ex As Exception
                    TraceUtils.WriteLine("Error in Translate INT-Message to Text: {0}", ex.ToString)
                End Try
            Else
                oofSettings.InternalReply.Message = String.Empty
            End If
            Return oofSettings
        End If
    End Function

    ''' <summary>
    ''' Setup OOF-Settings for a user
    ''' </summary>
    ''' <param name="oofSettings">Independentsoft.Exchange.OutOfOffice</param>
    ''' <remarks></remarks>
    Public Sub SetOofSettings(ByVal oofSettings As Independentsoft.Exchange.OutOfOffice)
        TraceUtils.WriteLine("SetOofSettings: " & Me.User.Mail)

        Try

            ' Any exception in this method, including a failed WebServiceSet, reaches the outer
            ' Catch and is thrown on unchanged.
            If cWS Is Nothing Then
                cWS = New clsWebService(cSettings.User, cSettings.Password, cSettings.Domain, False)
            End If

            ' If the session cannot be opened, nothing is sent and no error is raised.
            If cWS.InitSession2010(Me.User.Mail) = False Then
                Exit Sub
            End If

            ' Only State, ExternalAudience, Duration and the two replies are copied into this new
            ' object. Anything else on the incoming object is not sent.
            Dim settings As Independentsoft.Exchange.OutOfOffice = New Independentsoft.Exchange.OutOfOffice()
            settings.State = oofSettings.State
            settings.ExternalAudience = oofSettings.ExternalAudience

            ' Without a Duration on the input, the new object keeps its default, so no time window
            ' is sent.
            If Not oofSettings.Duration Is Nothing Then
                settings.Duration = New Independentsoft.Exchange.TimeDuration(oofSettings.Duration.StartTime, oofSettings.Duration.EndTime)
            End If

            TraceUtils.WriteLine("SetOofSettings - 1")
            Dim DirectionString As String
            DirectionString = String.Empty

            Dim myFontString As String
            myFontString = String.Empty
            ' The size is used only when a face is set, e.g. face Arial and size 2 give
            ' "<font face="Arial" size= 2>".
            If Not String.IsNullOrEmpty(myFontFace) Then
                myFontString = "<font face=""" & myFontFace & """"
                If Not String.IsNullOrEmpty(myFontSize) Then
                    myFontString = myFontString & " size= " & myFontSize
                End If
                myFontString = myFontString & ">"
            End If

            TraceUtils.WriteLine("SetOofSettings - 2")
            Try
                ' This changes the caller's oofSettings object in place, so afterwards its replies
                ' hold the HTML form. An empty reply stays empty and is not wrapped.
                If String.IsNullOrEmpty(oofSettings.ExternalReply.Message) Then
                    oofSettings.ExternalReply.Message = String.Empty
                Else
                    oofSettings.ExternalReply.Message = GetOofMessageHtmlRepresentation(oofSettings.ExternalReply.Message, myFontString)
                End If
            Catch ex As Exception
                TraceUtils.WriteLine(ex.ToString)
            End Try

            TraceUtils.WriteLine("SetOofSettings - 3")

            ' At this point the external reply is already HTML, so the copy is not converted a
            ' second time. Both audiences then get identical markup.
            If String.IsNullOrEmpty(oofSettings.InternalReply.Message) Then
                TraceUtils.WriteLine("SetOofSettings - 4a")
                'Table is empty -> set to content of oofSettings.ExternalReply.Message
                oofSettings.InternalReply.Message = oofSettings.ExternalReply.Message
            Else
                TraceUtils.WriteLine("SetOofSettings - 4b")
                If String.IsNullOrEmpty(oofSettings.InternalReply.Message) Then
                    oofSettings.InternalReply.Message = String.Empty
                Else
                    oofSettings.InternalReply.Message = GetOofMessageHtmlRepresentation(oofSettings.InternalReply.Message, myFontString)
                End If
            End If

            TraceUtils.WriteLine("SetOofSettings - 5")
            Dim hasBodyTag As Boolean = False
            Dim hasBodyTagInternal As Boolean = False
            Try


                ' A reply counts as HTML when it contains "<body" or "<div>" in any letter case.
                ' The Try only traces errors, leaving the flags False.
                If oofSettings.ExternalReply.Message.ToLower.IndexOf("<body") > -1 Then
                    hasBodyTag = True
                End If

                If hasBodyTag = False Then
                    If oofSettings.ExternalReply.Message.ToLower.IndexOf("<div>") > -1 Then
                        hasBodyTag = True
                    End If
                End If

                If oofSettings.InternalReply.Message.ToLower.IndexOf("<body") > -1 Then
                    hasBodyTagInternal = True
                End If

                If hasBodyTagInternal = False Then
                    If oofSettings.InternalReply.Message.ToLower.IndexOf("<div>") > -1 Then
                        hasBodyTagInternal = True
                    End If
                End If
            Catch ex As Exception
                TraceUtils.WriteLine("Error SetOofSettings - 5: {0}", ex.ToString)
            End Try


            TraceUtils.WriteLine("SetOofSettings - 6")
            settings.ExternalReply = New Independentsoft.Exchange.ReplyBody

            ' Messages marked as HTML go out unchanged. Any other text has its line breaks
            ' replaced, so "A" + NewLine + "B" becomes "A<br>B".
            If hasBodyTag Then
                settings.ExternalReply.Message = oofSettings.ExternalReply.Message
            Else
                settings.ExternalReply.Message = oofSettings.ExternalReply.Message.Replace(Environment.NewLine, "<br>")
            End If
            '-----------------------------------------------------------------
            TraceUtils.WriteLine("SetOofSettings - 7")
            settings.InternalReply = New Independentsoft.Exchange.ReplyBody

            If hasBodyTagInternal Then
                settings.InternalReply.Message = oofSettings.InternalReply.Message
            Else
                settings.InternalReply.Message = oofSettings.InternalReply.Message.Replace(Environment.NewLine, "<br>")
            End If

            '-----------------------------------------------------------------
            TraceUtils.WriteLine("SetOofSettings - 8")
            Try
                ' A send failure is traced with its details and thrown again, so the rule reset
                ' below is skipped.
                cWS.WebServiceSet(Me.User, settings)
            Catch exWebServiceSetOofSettings As Exception
                TraceUtils.WriteLine("ERROR SetOofSettings - 8: {0}", exWebServiceSetOofSettings.ToString)
                Throw
            End Try
            '-----------------------------------------------------------------
            TraceUtils.WriteLine("SetOofSettings - 9")
            ' An exception from ResetOoFRules is swallowed, so the reply update still counts as
            ' done.
            If cSettings.chkResetOofRules Then
                Try
                    ResetOoFRules()
                Catch ex As Exception

                End Try
            End If
        Catch exSetOofSettings As Exception
            Throw
        End Try
    End Sub

    Private Function GetOofMessageTextRepresentation(ByVal source As String) As String
        ' Anything before the first "<html" (any case) is cut off. Text without it is wrapped, so
        ' "Hi" becomes "<html><body>Hi</body></html>" before conversion.
        If source.IndexOf("<html", StringComparison.OrdinalIgnoreCase) >= 0 Then
            source = source.Substring(source.IndexOf("<html", StringComparison.OrdinalIgnoreCase))
        Else
            source = String.Format("<html><body>{0}</body></html>", source)
        End If

        Dim converter As New [SautinSoft].HtmlToRtf()

        If converter IsNot Nothing Then
            converter.Serial = "<HTMLTORTF-SERIAL>"
            converter.PreserveHyperlinks = True
            ' The converter is set to emit plain text while keeping hyperlinks, and the converted
            ' string is returned.
            converter.OutputFormat = SautinSoft.HtmlToRtf.eOutputFormat.Text
            Return converter.ConvertString(source)
        End If

    End Function

    Private Function GetOofMessageHtmlRepresentation(ByVal source As String, ByVal FontString As String) As String
        TraceUtils.WriteLine("GetOofMessageHtmlRepresentation - 1")
        TraceUtils.WriteLine("Source: " & source)
        ' Empty or Nothing input gives an empty string, and any error during formatting also gives
        ' an empty string.
        If String.IsNullOrEmpty(source) Then
            Return String.Empty
        Else
            Try
                ' Line breaks become "<br>" only when the text holds no "</html>". A full HTML
                ' document keeps its own layout.
                If source.ToLower.Contains("</html>") = False Then
                    source = source.Replace(Environment.NewLine, "<br>")

                End If

                ' Text not already starting with "<div>" is wrapped. For example, "Back soon" with
                ' font string "<font face="Arial" size= 2>" becomes "<div><font face="Arial" size=
                ' 2>Back soon</font></div>", and without a font string it becomes "<div>Back
                ' soon</div>".
                If String.IsNullOrEmpty(FontString) Then
                    If source.ToLower.StartsWith("<div>") = False Then
                        source = String.Format("<div>{0}</div>", source)
                    End If

                Else
                    If source.ToLower.StartsWith("<div>") = False Then
                        source = String.Format("<div>{0}{1}</font></div>", FontString, source)
                    End If
                End If
                Return source
            Catch ex As Exception
                TraceUtils.WriteLine("EX GetOofMessageHtmlRepresentation: " & ex.ToString)
                Return String.Empty
            End Try

        End If
    End Function

    ''' <summary>
    ''' Returns a new ForwardInfo. In EWS-only mode, the shared mySelected_user is also updated when
    ''' a forwarding rule is found.
    ''' </summary>
    Public Function GetForwardInfo() As ForwardInfo

        Dim forwardInfo As ForwardInfo = New ForwardInfo
        ' The shared mySelected_user is loaded once from the directory and then reused by later
        ' calls.
        If mySelected_user Is Nothing Then
            mySelected_user = myADcontroller.GetUserBysAMAccountName(_user.Login)
        End If
        ' Outside EWS-only mode, both values come from the directory attributes of
        ' mySelected_user.
        If Not WorkModeEWSOnly Then
            forwardInfo.AltRecipient = mySelected_user.AltRecipient
            forwardInfo.DeliverAndRedirect = mySelected_user.DeliverAndRedirect
        Else
            ' In EWS-only mode, the target comes from cWS.RuleForwardingUser and is swapped for
            ' the GAL display name. A found rule always sets DeliverAndRedirect to True. With no
            ' rule, AltRecipient stays empty and DeliverAndRedirect keeps its default.
            forwardInfo.AltRecipient = cWS.RuleForwardingUser
            If Not String.IsNullOrEmpty(forwardInfo.AltRecipient) Then
                Dim theAltUser As User = cWS.GetGALUserBysAMAccountName(forwardInfo.AltRecipient)
                forwardInfo.AltRecipient = theAltUser.OurDisplayName
                forwardInfo.DeliverAndRedirect = True
                mySelected_user.AltRecipient = theAltUser.OurDisplayName
                mySelected_user.DeliverAndRedirect = True
            End If
        End If

        Return forwardInfo
    End Function

    Public Sub SetForwardInfo(ByVal info As ForwardInfo)
        If Not WorkModeEWSOnly Then
            ' The directory write happens only when the session's requested server version is
            ' above Exchange2010. Otherwise the call does nothing and reports nothing.
            If cWS.ewsService.RequestServerVersion > Independentsoft.Exchange.RequestServerVersion.Exchange2010 Then
                myADcontroller.SetForwardingAddressForUser(_user, info.AltRecipient, info.DeliverAndRedirect)
            End If
        Else
            TraceUtils.WriteLine(String.Format("WorkModeEWSOnly {0} - Exit SetForwardInfo", WorkModeEWSOnly))
            Exit Sub
        End If
    End Sub

    Public Sub ResetForwardInfo()
        If WorkModeEWSOnly Then
            TraceUtils.WriteLine(String.Format("WorkModeEWSOnly {0} - Exit ResetForwardInfo", WorkModeEWSOnly))
            Exit Sub

        Else
            ' A failed directory reset is traced and swallowed, so callers never see an error from
            ' this method.
            Try
                If Not myADcontroller Is Nothing Then
                    myADcontroller.ResetForwardingAddressForUser(_user)
                End If
            Catch ex As Exception
                TraceUtils.WriteLine(String.Format("ERROR ResetForwardInfo: {0}", ex.ToString))
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Clears every forwarding field, including the 14 indexed slots that SetValuesForForwarding
    ''' fills from xData. This keeps a previous target's data out of replaced text.
    ''' </summary>
    Private Sub BlankValuesForForwarding()
        'forwarding
        _user.AltRecipient = String.Empty
        _user.AltRecipientmail = String.Empty
        _user.AltRecipienttelephoneNumber = String.Empty
        _user.AltRecipientMobile = String.Empty
        _user.AltRecipientfacsimileTelephoneNumber = String.Empty
        _user.AltRecipienthomePhone = String.Empty
        _user.altgivenName = String.Empty
        _user.altsn = String.Empty
        _user.altTitle = String.Empty
        _user.altDisplayname = String.Empty

        For idx As Integer = 1 To 14
            _user(idx) = String.Empty
        Next
    End Sub

    Private Sub SetValuesForForwarding(ByVal info As ForwardInfo)
        ' A disabled ForwardInfo leaves the user's forwarding fields untouched.
        If info.Enabled = False Then Exit Sub

        If Not WorkModeEWSOnly Then
            ' Outside EWS-only mode, AltRecipient is treated as a distinguished name for the
            ' directory lookup.
            Dim forwardUser As User = myADcontroller.GetUserByDistinguishedName(info.AltRecipient)
            'forwarding
            _user.AltRecipient = forwardUser.DisplayName
            _user.AltRecipientmail = forwardUser.Mail
            _user.AltRecipienttelephoneNumber = forwardUser.TelephoneNumber
            _user.AltRecipientMobile = forwardUser.mobile
            _user.AltRecipientfacsimileTelephoneNumber = forwardUser.FacsimileTelephoneNumber
            _user.AltRecipienthomePhone = forwardUser.homePhone
            _user.altgivenName = forwardUser.givenName
            _user.altsn = forwardUser.sn
            _user.altTitle = forwardUser.title
            _user.altDisplayname = forwardUser.DisplayName

            For idx As Integer = 1 To 14
                _user(idx) = forwardUser.xData(idx)
            Next
        Else
            Dim TheAlternateRecipient As String = info.AltRecipient


            Dim tmpString As String = TheAlternateRecipient
            ' In EWS-only mode, only the text inside the first pair of square brackets is used as
            ' the account name. For example, "Name [login]" gives "login". Text without "[" is
            ' used whole.
            If TheAlternateRecipient.IndexOf("[") > -1 Then
                tmpString = TheAlternateRecipient.Substring(TheAlternateRecipient.IndexOf("[") + 1)
                tmpString = tmpString.Substring(0, tmpString.IndexOf("]"))
            End If

            ' The extracted account name is written back into info.AltRecipient before the GAL
            ' lookup.
            info.AltRecipient = tmpString
            '------------------------------------------------------------

            Dim forwardUser As User = cWS.GetGALUserBysAMAccountName(info.AltRecipient)
            'forwarding
            _user.AltRecipient = forwardUser.DisplayName
            _user.AltRecipientmail = forwardUser.Mail
            _user.AltRecipienttelephoneNumber = forwardUser.TelephoneNumber
            _user.AltRecipientMobile = forwardUser.mobile
            _user.AltRecipientfacsimileTelephoneNumber = forwardUser.FacsimileTelephoneNumber
            _user.AltRecipienthomePhone = forwardUser.homePhone
            _user.altgivenName = forwardUser.givenName
            _user.altsn = forwardUser.sn
            _user.altTitle = forwardUser.title
            _user.altDisplayname = forwardUser.DisplayName

            For idx As Integer = 1 To 14
                _user(idx) = forwardUser.xData(idx)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Follows absences that start exactly on the candidate return date, including time of day. On
    ''' a match, the candidate moves to one working day after the end date (truncated to midnight)
    ''' of that appointment, and the search starts again. It stops when no appointment starts on the
    ''' candidate. For example, candidate Mon and an absence Mon to Wed give Thu.
    ''' </summary>
    Private Function CheckReturnDate(ByVal Appointments As List(Of UserPropertiesInfo), ByVal StartDate As Date, ByVal str_usr As String) As Date
        Dim newDate As Date = StartDate
        Dim occurence As Integer
        Dim newStartDate As Date

        Do While True
            occurence = 0
            newStartDate = StartDate

            ' Each pass follows only the first appointment in list order whose start matches. The
            ' loop ends only after a pass with no match, so back-to-back absences keep pushing the
            ' date forward.
            For i As Integer = 0 To Appointments.Count - 1

                If Appointments.Item(i).From = newStartDate Then
                    occurence = occurence + 1
                    newStartDate = Appointments.Item(i).To
                    newStartDate = DateSerial(newStartDate.Year, newStartDate.Month, newStartDate.Day)
                    newDate = AddWorkingDays(newStartDate, 1)
                    Exit For
                End If
            Next

            If occurence = 0 Then
                Return newDate
            End If
            StartDate = newDate
        Loop
    End Function

    ''' <summary>
    ''' Extends an absence end date through adjoining absences. It takes AddWorkingDays(StartDate,
    ''' 1). If an appointment starts exactly at that value, time included, the end becomes that
    ''' appointment's To, and the search repeats from there. With no match, the current end date is
    ''' returned unchanged.
    ''' </summary>
    Private Function CheckUntilDate(ByVal Appointments As List(Of UserPropertiesInfo), ByVal StartDate As Date, ByVal str_usr As String) As Date
        Dim newDate As Date = StartDate
        Dim occurence As Integer
        Dim newStartDate As Date

        Do While True
            occurence = 0
            ' The candidate is not truncated to midnight, so only appointments whose From equals
            ' it to the exact time extend the end date.
            newStartDate = AddWorkingDays(StartDate, 1)

            For i As Integer = 0 To Appointments.Count - 1

                If Appointments.Item(i).From = newStartDate Then
                    occurence = occurence + 1
                    newDate = Appointments.Item(i).To
                    Exit For
                End If
            Next

            If occurence = 0 Then
                Return newDate
            End If
            StartDate = newDate
        Loop
    End Function

    ' Replace Variables in Text and HTML
    Public Function ReplaceTextVariables(ByVal source As String, ByVal Appointments As List(Of UserPropertiesInfo), ByVal forwardInfo As ForwardInfo, ByVal AInfo As UserPropertiesInfo, ByVal MessageIsForExternal As Boolean) As String

        ' Forwarding fields are filled or cleared first, so the replacement below never sees a
        ' previous target's data.
        If forwardInfo.Enabled Then
            SetValuesForForwarding(forwardInfo)
        Else
            BlankValuesForForwarding()
        End If

        'Begin: System-set-variables
        _user.oofFrom = AInfo.From.ToString
        _user.oofTo = AInfo.To.ToString
        ' The raw To is replaced at once by the extended end that CheckUntilDate finds across
        ' adjoining absences.
        _user.oofTo = CheckUntilDate(Appointments, AInfo.To, _user.Login).ToString
        _user.personalInfo = AInfo.NoteXtnd
        Try
            ' When start and extended end are the same moment, only oofAt is set, and oofFrom and
            ' oofTo are blanked. For example, From and To both Monday 00:00 with no following
            ' absence gives oofAt Monday 00:00.
            If CDate(_user.oofFrom) = CDate(_user.oofTo) Then
                _user.oofAt = _user.oofTo
                _user.oofFrom = ""
                _user.oofTo = ""
            Else
                _user.oofAt = ""
            End If
        Catch ex As Exception
            ' If a value cannot be parsed as a date, the two strings are compared as text instead.
            If (_user.oofFrom = _user.oofTo) Then
                _user.oofAt = _user.oofTo
                _user.oofFrom = ""
                _user.oofTo = ""
            Else
                _user.oofAt = ""
            End If
        End Try
        ' The shared forwarding notice texts are standard when forwarding is disabled, or enabled
        ' with InfoOnly. They are empty when forwarding is enabled without InfoOnly.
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
        Dim AInfo_To As Date = AInfo.To
        ' The return day is counted from the end date with its time removed. AddWorkingDays then
        ' moves one day on, and CheckReturnDate skips over any absences that start on that day.
        AInfo_To = DateSerial(AInfo_To.Year, AInfo_To.Month, AInfo_To.Day)
        Dim oofBack_plus1 As Date
        oofBack_plus1 = AddWorkingDays(AInfo_To, 1)
        oofBack_plus1 = CheckReturnDate(Appointments, oofBack_plus1, _user.Login)
        _user.oofBack = oofBack_plus1

        ' Replace Variables
        Dim rp As New clsReplacement
        Dim IsHTML As Boolean = False

        ' The same "<body" or "<div>" test as in SetOofSettings chooses between HTML and
        ' plain-text substitution.
        If source.ToLower.IndexOf("<body") > -1 Then
            IsHTML = True
        End If

        If IsHTML = False Then
            If source.ToLower.IndexOf("<div>") > -1 Then
                IsHTML = True
            End If
        End If

        If IsHTML Then
            Return rp.ReplaceHTMVariable(_user, source, MessageIsForExternal)
        Else
            Return rp.ReplaceTxTVariable(_user, source, MessageIsForExternal)
        End If
    End Function

    ''' <summary>
    ''' Walks the folder tree depth-first from folderId, requesting all properties at each level.
    ''' Dictionary.Add throws on an Id that is already stored, so a second walk over the same
    ''' folders fails unless foldersTable is cleared first.
    ''' </summary>
    Protected Sub SearchFolderStructure(ByVal folderId As Independentsoft.Exchange.FolderId)
        Dim response As Independentsoft.Exchange.FindFolderResponse = cWS.ewsService.FindFolder(folderId, Independentsoft.Exchange.FolderPropertyPath.AllPropertyPaths)

        For i As Integer = 0 To response.Folders.Count - 1
            Dim root As Independentsoft.Exchange.Folder = response.Folders(i)
            foldersTable.Add(root.FolderId.Id, root)
            Debug.Print(root.DisplayName)

            If root.HasSubFolders Then
                SearchFolderStructure(root.FolderId)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates an absence appointment either in the configured resource mailbox or in a public
    ''' folder. databaseID is stored on the item so DateKillInPublicFolder2010 can find it later.
    ''' </summary>
    Public Sub DateToPublicFolder2010(ByVal databaseID As String, ByVal sTartdate As Date, ByVal eNddate As Date, ByVal sUbject As String, ByVal OutOfOffice As Boolean)
        If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010: START")
        ' In resource-mailbox mode, the configured public folder name is used as the mailbox and
        ' the body is left empty.
        If cSettings.PublicFolderIsRessourceMailbox Then
            Dim TheResource As String = cSettings.PublicFolder
            If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010 RMailBox: " & TheResource)
            DateToLocalFolder2010(TheResource, databaseID, sTartdate, eNddate, sUbject, "", OutOfOffice)
            If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010 EXIT RMailBox")
            Exit Sub
        End If


        'Ermitteln ob public Folder vorhanden ist
        Dim findFolderResponse As FindFolderResponse
        findFolderResponse = cWS.ewsService.FindFolder(StandardFolder.PublicFoldersRoot)

        Dim PublicFolder As Independentsoft.Exchange.Folder = Nothing
        Dim FolderFound As Boolean = False

        ' Only the direct children of the public folders root are searched, and the name match
        ' ignores letter case.
        For i As Integer = 0 To findFolderResponse.Folders.Count - 1
            PublicFolder = findFolderResponse.Folders(i)
            If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010: Search: " & PublicFolder.ToString & " Found: " & findFolderResponse.Folders(i).ToString)
            If PublicFolder.DisplayName.ToLower = cSettings.PublicFolder.ToLower Then
                FolderFound = True
                Exit For
            End If
        Next

        ' With no match, a message box is shown and no appointment is created.
        If FolderFound = False Then
            Windows.Forms.MessageBox.Show("Public Folder 2010 not found")
        Else
            'MYNEW
            If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010: 1 = " & sUbject)

            Dim appointment As Independentsoft.Exchange.Appointment = New Independentsoft.Exchange.Appointment

            appointment.Subject = sUbject
            appointment.Body = New Independentsoft.Exchange.Body(sUbject & " --- Start: " & sTartdate & " --- Ende: " & eNddate)
            If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010: 2")
            appointment.StartTime = sTartdate
            If OutOfOffice Then
                If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010: 3a")
                ' An out-of-office entry becomes an all-day event, and its end moves one day later
                ' to include the last day. For example, Monday to Wednesday is stored as ending
                ' Thursday.
                eNddate = DateAdd(DateInterval.Day, 1, eNddate)
                appointment.IsAllDayEvent = True
            Else
                If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010: 3b")
                appointment.IsAllDayEvent = False
            End If

            If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010: 4")
            appointment.EndTime = eNddate
            If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010: 5")
            appointment.MeetingStatus = Independentsoft.Exchange.MeetingStatus.Meeting
            If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010: 6")
            appointment.BusyStatus = Independentsoft.Exchange.BusyStatus.OutOfOffice
            If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010: 7")

            Try
                ' The local UTC offset is rounded to whole hours by CInt, so an offset of 5.5
                ' hours becomes 6. Errors here are traced only in DebugMode.
                Dim myTimeZone As System.TimeZone = System.TimeZone.CurrentTimeZone
                Dim myTSUTCOffset As System.TimeSpan = myTimeZone.GetUtcOffset(Now)
                Dim UTCOffset As Double = myTSUTCOffset.TotalHours
                appointment.MeetingTimeZone = New Independentsoft.Exchange.TimeZone(CInt(UTCOffset))
                appointment.MeetingTimeZone.Offset.IsNegative = True
            Catch ex As Exception
                If DebugMode Then TraceUtils.WriteLine("ERROR DateToLocalPublicFolder2010 tz: " & ex.ToString)
            End Try

            Try
                Dim timeZones As GetServerTimeZonesResponse = cWS.ewsService.GetServerTimeZones()
                Dim myTimeZone As TimeZoneDefinition = Nothing
                For Each timeZone As TimeZoneDefinition In timeZones.TimeZoneDefinitions
                    ' Any server time zone whose name contains "Berlin" is kept, and the last
                    ' match wins. With no match, StartTimeZone is set to Nothing.
                    If timeZone.Name.IndexOf("Berlin") > -1 Then
                        myTimeZone = timeZone
                    End If
                Next
                appointment.StartTimeZone = myTimeZone
            Catch ex As Exception
                If DebugMode Then TraceUtils.WriteLine("ERROR DateToLocalPublicFolder2010 tz1: " & ex.ToString)
            End Try

            '-----------------------------------------
            If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010: 8")
            ' This named string property "id" in the Common property set carries databaseID. The
            ' delete methods search on the same property definition.
            Dim propertyName As Independentsoft.Exchange.PropertyName = New Independentsoft.Exchange.PropertyName("id", Independentsoft.Exchange.StandardPropertySet.Common, Independentsoft.Exchange.MapiPropertyType.String)
            If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010: 9")
            Dim extendedProperty As Independentsoft.Exchange.ExtendedProperty = New Independentsoft.Exchange.ExtendedProperty(propertyName, databaseID)
            If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010: 10")
            appointment.ExtendedProperties.Add(extendedProperty)
            If DebugMode Then TraceUtils.WriteLine("DateToLocalPublicFolder2010: 11")


            ' CreateItem errors are not caught here and propagate to the caller.
            Dim addressItem As Independentsoft.Exchange.ItemId = cWS.ewsService.CreateItem(appointment, PublicFolder.FolderId)

        End If
        'End OF Send Local Appointment
    End Sub

    Public Sub ResetOoFRules()
        'MYNEW
        Dim poTimeConstraint As New Dictionary(Of String, String)
        poTimeConstraint.Add("loadMessage", "")

    End Sub

    ''' <summary>
    ''' An empty RessourceMailbox selects the calendar of cWS.ewsMailbox. Otherwise the calendar of
    ''' the cSettings.PublicFolder mailbox is used; the argument is only tested for emptiness. bOdy
    ''' is only traced. CreateItem errors are traced in DebugMode and thrown.
    ''' </summary>
    Public Sub DateToLocalFolder2010(ByVal RessourceMailbox As String, ByVal databaseID As String, ByVal sTartdate As Date, ByVal eNddate As Date, ByVal sUbject As String, ByVal bOdy As String, ByVal OutOfOffice As Boolean)
        If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: START")
        Dim appointment As Independentsoft.Exchange.Appointment = New Independentsoft.Exchange.Appointment

        '-----------------------------------------
        Dim PublicFolder As Independentsoft.Exchange.StandardFolderId
        '-----------------------------------------
        ' Check OOF-Public-Folder Ressource-Mailbox
        If String.IsNullOrEmpty(RessourceMailbox) Then
            ' With no resource mailbox given, the item goes to the calendar of the session mailbox
            ' cWS.ewsMailbox.
            PublicFolder = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Calendar, cWS.ewsMailbox)
        Else
            _ewsRessource = New Independentsoft.Exchange.Mailbox(cSettings.PublicFolder)
            TraceUtils.WriteLine("--> Service-Ressource UserView: " & _ewsRessource.EmailAddress)
            PublicFolder = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Calendar, _ewsRessource)
        End If
        '-----------------------------------------

        'MYNEW
        If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 1 = " & sUbject)
        appointment.Subject = sUbject
        appointment.Body = New Independentsoft.Exchange.Body(sUbject & " --- Start: " & sTartdate & " --- Ende: " & eNddate)
        If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 2 = " & bOdy)

        appointment.StartTime = sTartdate
        If OutOfOffice Then
            If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 3a")
            ' Same all-day rule as the public-folder path: the end moves one day later. For
            ' example, Friday becomes Saturday.
            eNddate = DateAdd(DateInterval.Day, 1, eNddate)
            appointment.IsAllDayEvent = True
        Else
            If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 3b")
            appointment.IsAllDayEvent = False
        End If
        If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 4")
        appointment.EndTime = eNddate
        If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 5")
        appointment.MeetingStatus = Independentsoft.Exchange.MeetingStatus.Meeting
        If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 6")
        appointment.BusyStatus = Independentsoft.Exchange.BusyStatus.OutOfOffice
        If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 7")

        Try
            Dim myTimeZone As System.TimeZone = System.TimeZone.CurrentTimeZone
            Dim myTSUTCOffset As System.TimeSpan = myTimeZone.GetUtcOffset(Now)
            Dim UTCOffset As Double = myTSUTCOffset.TotalHours

            If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 8")
            ' The whole-hour offset is derived as in DateToPublicFolder2010, and errors are traced
            ' only in DebugMode.
            appointment.MeetingTimeZone = New Independentsoft.Exchange.TimeZone(CInt(UTCOffset))
            appointment.MeetingTimeZone.Offset.IsNegative = True
            If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 9")
        Catch ex As Exception
            If DebugMode Then TraceUtils.WriteLine("ERROR DateToLocalFolder2010 tz: " & ex.ToString)
        End Try

        Try
            Dim timeZones As GetServerTimeZonesResponse = cWS.ewsService.GetServerTimeZones()
            Dim myTimeZone As TimeZoneDefinition = Nothing
            For Each timeZone As TimeZoneDefinition In timeZones.TimeZoneDefinitions
                ' Again, the last server time zone whose name contains "Berlin" is kept, and the
                ' result is Nothing when none matches.
                If timeZone.Name.IndexOf("Berlin") > -1 Then
                    myTimeZone = timeZone
                End If
            Next
            appointment.StartTimeZone = myTimeZone
        Catch ex As Exception
            If DebugMode Then TraceUtils.WriteLine("ERROR DateToLocalFolder2010 tz1: " & ex.ToString)
        End Try


        '-----------------------------------------
        Dim propertyName As Independentsoft.Exchange.PropertyName = New Independentsoft.Exchange.PropertyName("id", Independentsoft.Exchange.StandardPropertySet.Common, Independentsoft.Exchange.MapiPropertyType.String)
        ' The tag must match the one written here, because DateKillInLocalFolder2010 searches on
        ' the same "id" property.
        Dim extendedProperty As Independentsoft.Exchange.ExtendedProperty = New Independentsoft.Exchange.ExtendedProperty(propertyName, databaseID)
        If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 10")
        appointment.ExtendedProperties.Add(extendedProperty)
        If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 11")

        Try
            Dim addressItem As Independentsoft.Exchange.ItemId = cWS.ewsService.CreateItem(appointment, PublicFolder)
            If DebugMode Then TraceUtils.WriteLine("Itemid: " & addressItem.Id)
        Catch ex As Exception
            If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010 ex1: " & ex.ToString)
            Throw
        End Try
        If DebugMode Then TraceUtils.WriteLine("DateToLocalFolder2010: 12")
    End Sub

    ''' <summary>
    ''' Deletes every appointment whose "id" property equals info.Id, either in the resource mailbox
    ''' or in the public folder found by name.
    ''' </summary>
    Public Sub DateKillInPublicFolder2010(ByVal info As UserPropertiesInfo)
        If cSettings.PublicFolderIsRessourceMailbox Then
            Dim TheResource As String = cSettings.PublicFolder
            If DebugMode Then TraceUtils.WriteLine("DateKillInPublicFolder2010 RMailBox: " & TheResource)
            DateKillInLocalFolder2010(TheResource, info)
            If DebugMode Then TraceUtils.WriteLine("DateKillInPublicFolder2010 EXIT RMailBox")
            Exit Sub
        End If

        Dim propertyName As Independentsoft.Exchange.PropertyName = New Independentsoft.Exchange.PropertyName("id", Independentsoft.Exchange.StandardPropertySet.Common, Independentsoft.Exchange.MapiPropertyType.String)
        ' The match is exact equality on the string form of info.Id.
        Dim restriction As Independentsoft.Exchange.IsEqualTo = New Independentsoft.Exchange.IsEqualTo(propertyName, info.Id.ToString)

        Dim findFolderResponse As FindFolderResponse
        findFolderResponse = cWS.ewsService.FindFolder(StandardFolder.PublicFoldersRoot)

        Dim PublicFolder As Independentsoft.Exchange.Folder = Nothing
        Dim FolderFound As Boolean = False

        For i As Integer = 0 To findFolderResponse.Folders.Count - 1
            PublicFolder = findFolderResponse.Folders(i)
            If PublicFolder.DisplayName.ToLower = cSettings.PublicFolder.ToLower Then
                FolderFound = True
                Exit For
            End If
        Next

        If FolderFound = False Then
            Windows.Forms.MessageBox.Show("Public Folder 2010 not found")
        Else
            'MYNEW
            Dim findItemResponse As FindItemResponse = cWS.ewsService.FindItem(PublicFolder.FolderId, AppointmentPropertyPath.AllPropertyPaths, restriction)

            ' Only Appointment items are deleted, without sending meeting notices. An error on one
            ' item shows a message box, and the loop goes on with the rest.
            For i As Integer = 0 To findItemResponse.Items.Count - 1
                If TypeOf (findItemResponse.Items(i)) Is Independentsoft.Exchange.Appointment Then
                    Try
                        Dim response As Response = cWS.ewsService.DeleteItem(findItemResponse.Items(i).ItemId, SendMeetingInvitations.None)
                    Catch ex As Exception
                        MessageBox.Show(ex.ToString)
                    End Try

                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Removes the tagged appointments from either the session calendar or the resource-mailbox
    ''' calendar, chosen as in DateToLocalFolder2010.
    ''' </summary>
    Public Sub DateKillInLocalFolder2010(ByVal RessourceMailbox As String, ByVal info As UserPropertiesInfo)
        Dim propertyName As Independentsoft.Exchange.PropertyName = New Independentsoft.Exchange.PropertyName("id", Independentsoft.Exchange.StandardPropertySet.Common, Independentsoft.Exchange.MapiPropertyType.String)
        Dim restriction As Independentsoft.Exchange.IsEqualTo = New Independentsoft.Exchange.IsEqualTo(propertyName, info.Id.ToString)

        Dim PublicFolder As Independentsoft.Exchange.StandardFolderId
        '-----------------------------------------
        ' Check OOF-Public-Folder Ressource-Mailbox
        If String.IsNullOrEmpty(RessourceMailbox) Then
            PublicFolder = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Calendar, cWS.ewsMailbox)
        Else
            _ewsRessource = New Independentsoft.Exchange.Mailbox(cSettings.PublicFolder)
            TraceUtils.WriteLine("--> Service-Ressource UserView: " & _ewsRessource.EmailAddress)
            PublicFolder = New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Calendar, _ewsRessource)
        End If
        '-----------------------------------------

        Dim findItemResponse As FindItemResponse = cWS.ewsService.FindItem(PublicFolder, Independentsoft.Exchange.AppointmentPropertyPath.AllPropertyPaths, restriction)

        For i As Integer = 0 To findItemResponse.Items.Count - 1
            If TypeOf (findItemResponse.Items(i)) Is Independentsoft.Exchange.Appointment Then
                ' Items are moved to Deleted Items rather than removed outright. A failure is not
                ' caught, so it stops the loop and leaves any remaining matches in place.
                Dim response As Response = cWS.ewsService.DeleteItem(findItemResponse.Items(i).ItemId, DeleteType.MoveToDeletedItems)
            End If
        Next
    End Sub

    Public Function GetReadUserMailbox() As String
        TraceUtils.WriteLine("GetReadUserMailbox 2010")
        ' Needs cWS to be created and its mailbox set, which in this class happens only through
        ' GetOofSettings or SetOofSettings.
        Return cWS.ewsMailbox.EmailAddress
    End Function

End Class
