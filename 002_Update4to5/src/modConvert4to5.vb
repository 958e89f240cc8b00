' Keeps the program's shared state as public module fields and provides helpers that read and
' change it: date formatting, an EWS login check, working-day arithmetic, an SMTP report mail, a
' lookup of a group's template for a user, and a fixed English/German text table. Mail settings
' flow from cSettings through EndWithSendEMailReport into PlainTextAuthentication, which builds
' and sends the message. CheckSettings shares cWS with the rest of the program and writes
' WorkModeEWSAuthenticatedUser, and it only proceeds when WorkModeEWSOnly is already True.
' CheckforOtherTemplate falls back to the group whose name equals the all-users text from
' ReturnLanguageString, so its result depends on INI_StartUpLanguage. Both ReturnLanguageString
' and getDatStr read language and culture settings, so those settings should be set before any
' lookup or formatting.
Imports System.IO
Imports System.Net.Mail
Imports System.DirectoryServices
Imports Janus.Windows.GridEX
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Net
Imports Independentsoft.Exchange
Imports Independentsoft.Webdav
Imports System.Globalization
Imports Update4to5.DB
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Reflection

''' <summary>
''' A Module's members are Shared and can be used anywhere without the module name, so each field
''' below is one process-wide value that every caller reads and changes in place.
''' </summary>
Module modConvert4to5


    ''' <summary>
    ''' A field declared without an initializer starts at its type's default: Nothing for reference
    ''' types, False for Boolean, 0 for numbers and Date.MinValue for Date.
    ''' </summary>
    Public MainSettingsFile As String
    Public CurrentUser_Appointments As List(Of UserPropertiesInfo)
    Public myADcontroller As ADController
    Public mySelected_group As GroupInfo
    Public mySelected_user As User
    Public Const sevZipSerial = "XXXX-XXXX-XXXX-XXXX"
    Public JumInTimeTemp As Date
    Public conStr As String
    Public Date_MaintenanceDate As Date
    ''' <summary>
    ''' CheckSettings creates this instance when it is Nothing and sets it back to Nothing on each
    ''' branch that completes, whether it succeeds or fails.
    ''' </summary>
    Public cWS As clsWebService
    Public ErrArray As String()

    ''' <summary>
    ''' CheckSettings declines to authenticate unless this is True, so it has to be set before that
    ''' call.
    ''' </summary>
    Public WorkModeEWSOnly As Boolean = False
    ''' <summary>
    ''' Verwaltete Einstellungen.
    ''' </summary>
    Public cSettings As New Settings
    ''' <summary>
    ''' Held as text in day.month.year form, not as a Date.
    ''' </summary>
    Public AD2ContactLastSyncDate As String = "01.01.2006"
    ''' <summary>
    ''' CheckSettings stores the Mail value of the directory entry found after a successful EWS
    ''' login here.
    ''' </summary>
    Public WorkModeEWSAuthenticatedUser As String = String.Empty
    Public LastSucessFullADController As String = String.Empty
    Public bUsrAdmin As Boolean
    Public lastSIEServer As String = String.Empty

    Public AutoValueAll As String = "0"

    Public connProvider As AccessDBConnectionProvider

    Public Demoversion As Boolean
    Public DatabaseConnected As Boolean = False
    Public fWait As frmwait

#Region "Private Variables"
    Public globalRecurrence As Independentsoft.Exchange.Recurrence
    ''' <summary>
    ''' Nullable, so "no manual date" is distinct from any real date, including Date.MinValue.
    ''' </summary>
    Public SetManualStartDate As Date?
    Public SetManualEndDate As Date?
#End Region
#Region "Login Things"
    Public blnAuthenticated As Boolean = False
    Public strLoggedInUser As String = String.Empty
    Public strLoggedInUserLanguage As String = String.Empty
    Public strViewForUser As String = String.Empty
    Public bnViewShowFwdPnl As Boolean = True
    Public bnViewShowDateBtn As Boolean = True
    Public bnViewShowHideGrpMnu As Boolean = True
    Public StrShowOnlyThisGrp As String = String.Empty
#End Region
#Region "Augen Formatierung"
    ''' <summary>
    ''' Year, month and day without separators, so sorting the text gives the same order as sorting
    ''' the dates, and the form does not depend on language or date-order settings.
    ''' </summary>
    Public SQLFormatString As String = "yyyyMMdd"
    ''' <summary>
    ''' Same date part with a 24-hour time; HH and mm/ss are zero-padded, so nine o'clock is written
    ''' as 09.
    ''' </summary>
    Public SQLFormatStringDateTime As String = "yyyyMMdd HH:mm:ss"
    ''' <summary>
    ''' The backslashes escape # and /, so both appear literally. An unescaped / would be replaced
    ''' by the culture's date separator, for example a dot under German settings. M and d are
    ''' unpadded: month 3, day 5 gives #3/5/ followed by the four-digit year and a closing #. This
    ''' is the hash-delimited month/day/year form that Access SQL uses for date literals.
    ''' </summary>
    Public FormatString As String = "\#M\/d\/yyyy\#"
    ''' <summary>
    ''' H, m and s are unpadded, so five past nine and three seconds is written as 9:5:3 inside the
    ''' hashes. The escaped space keeps the date and time parts apart.
    ''' </summary>
    Public FormatStringDateTime As String = "\#M\/d\/yyyy\ H:m:s\#"
#End Region
#Region "Dateimanipulation"
    Public strTempListe As String() = Nothing
    Public DBPath As String = String.Empty
    Public PathForOpen As String = String.Empty
    Public SelectedUserLogin As String = String.Empty
#End Region
#Region " ConfigFiles"
    Public UserDialog_User As String = String.Empty

#End Region
#Region "STARTUPS"
#Region "Startflags"
    Public GroupSettingsRunning As Boolean = False
    Public TempDatesAllowed As Boolean = True
    Public NoControlPanel As Boolean = False
    Public ProgrammNoControlPanel As Boolean = False
    Public ControlPanelInfoOnly As Boolean = False
    Public ForwardView1 As Boolean = False
    Public ShowGraphicalInfo As Boolean = False
    Public RibbonGroupMinimized As Boolean = False

    Public DisableMessageField As Boolean = False
    Public DisableForwardPanel As Boolean = False
    Public DisableTimeLineButton As Boolean = False
    Public HideTemplateButton As Boolean = False
    Public HideReplaceButton As Boolean = False
    Public HideOptionButtons As Boolean = False
    Public DisableOptionButtons As Boolean = False
    Public HideDatePickers As Boolean = False
    Public CheckInfoOnlyAndDisable As Boolean = False
    Public CheckInfoPreSelect As Boolean = False
    Public UnCheckInfoOnlyAndDisable As Boolean = False
    Public CheckScheduledMessage As Boolean = False
    Public UnCheckScheduledMessage As Boolean = False
    Public CheckMessageToRecipientTooAndDisable As Boolean = False
    Public UnCheckMessageToRecipientTooAndDisable As Boolean = False

    Public UseOtherLdap As String = String.Empty
    Public UseOtherLdapforGAL As String = String.Empty
    Public UseOnlyThisExchange As String = String.Empty
    Public OtherRedemptionUser As String = "Administrator"
    Public OnlyAddThisExchange As String = String.Empty
    Public OtherLoginDomain As String = String.Empty
    Public MyDefinedGroups As String = String.Empty
    Public HideNoteLine As Boolean = False
    Public NoMessageChange As Boolean = False
    Public CheckCurrentState As Boolean = False
    Public Re_CheckCurrentState As Boolean = False
    Public NoSplash As Boolean = False
    Public GlobalDelay As Integer = 0
    Public ProxyUseDefaultCredentials As Boolean = False
    Public proxyHost As String = String.Empty
    Public proxyPort As Integer = 8080
    Public CurrentItemFullPath As String = String.Empty
    Public blnNoCheckDateConflicts As Boolean = False
    Public TotalMailBoxes As Integer = 0

    Public Mode_Automatic As Boolean = False

    Public myAppRunManual As Boolean = False
    Public AdminLogin As Boolean = False
    Public SetManualOoFState As Boolean = False
    Public SetManualTemplate As String = String.Empty
    Public GrpManualTemplate As String = String.Empty

    Public myAppFastExecute As Boolean = False
    Public myAppOptimalExecute As Boolean = False
    Public myAppTempExecute As Boolean = False
    Public myAppShowUsersOOF As Boolean = False
    Public XMLTreeFile As String = String.Empty
    Public CreateNewXMLTree As Boolean = False
    Public myAppHiddenUserReset As Boolean = False
    Public LogInRequired As Boolean = False

    Public SetOOFState As Boolean = False
    Public IgnoreAbsenceUsers As Boolean = False
    Public ResetOOFState As Boolean = False
    Public InitOOFState As Boolean = False
    Public SaveOOFState As Boolean = False
    Public SaveOOFStateFile As String = String.Empty
    Public DelayTime As Integer = 0
    Public OofStateAllOff As Boolean = False
    Public OofStateAllOn As Boolean = False

    Public SetJustSelectedGroups As Boolean = False
    Public UseOutlook As Boolean = False
    Public GlobalShowOnlyUserdialog As Boolean = False
    Public NoHide As Boolean = False
    Public LogFilePath As String = String.Empty
    Public PublicFolderServer As String = String.Empty
    Public ShowOnlyUnreadMessages As Boolean = False
    Public ForwardRequired As Boolean = False

    ''' <summary>
    ''' Paired defaults for one marker word: the plain variant is German and the OL variant English,
    ''' while the two current-value fields below start empty.
    ''' </summary>
    Public str_isMailForwardStandard As String = "nicht"
    Public str_isMailForwardStandardOL As String = "not"
    Public str_isMailForward As String = String.Empty
    Public str_isMailForwardOL As String = String.Empty

    Public myFontFace As String = String.Empty
    Public myFontSize As String = String.Empty

    Public SelectedTemplate_in_Mainform As String = String.Empty
    Public ReadOnStartup As Boolean = True

    Public DisableCategoryDropdown As Boolean = False

    Public SetSendAutomaticReply As Boolean = False
    Public SetNoSendAutomaticReply As Boolean = False
    Public SetSendJustToRecipient As Boolean = False
    Public SetSendtoall As Boolean = False
    Public CheckTimeZones As Boolean = False


    ''' <summary>
    ''' Kept as a single semicolon-separated string of eight numbers rather than as an array.
    ''' </summary>
    Public INI_oofl_GALDisplay As String = "16;12;12;0;0;12;12;12"

    ''' <summary>
    ''' Starts as a User built from an empty string instead of Nothing, so the field holds an object
    ''' before a real user is assigned.
    ''' </summary>
    Public CurrentUser As User = New User(String.Empty)
    Public myEMailMessageBody As String = String.Empty
    Public ShowMessageBoxOnMessage As Boolean = False
    Public DebugOnlyErrors As Boolean = False
    Public myErrorValue_Error As Boolean = False
    Public noInfoLog As Boolean = False
    Public LogFile As String = String.Empty
    Public InternLogFile As String = String.Empty
    Public OtherServer As String = String.Empty
    Public OtherDomain As String = String.Empty
    Public INI_MailLogsOverMail As Boolean = False
    Public INI_NoLog As Boolean = False
    Public SetADForwarding As Boolean = False
    Public s_adcontroller As String = String.Empty
    ''' <summary>
    ''' Both lists are created empty at start-up, so adding or looping works without first checking
    ''' for Nothing.
    ''' </summary>
    Public AppAllUsers As List(Of User) = New List(Of User)
    Public AppAllOnlyUsers As List(Of User) = New List(Of User)
#End Region
#End Region
#Region "DEBUGGING"
    Public DebugMode As Boolean = False
#End Region


    ''' <summary>
    ''' Formats a date using the short date pattern of the culture named in INI_FormatStringCulture,
    ''' so the output order and separators follow that culture rather than the machine's.
    ''' </summary>
    Public Function getDatStr(ByVal dat As Date) As String

        ' An empty or Nothing culture name is replaced by en-US in the shared field itself, so
        ' every later call and any other reader of the field also sees en-US.
        If String.IsNullOrEmpty(INI_FormatStringCulture) Then
            INI_FormatStringCulture = "en-US"
        End If
        ' germanStyle holds the format info of whatever culture is configured. An unknown culture
        ' name makes the CultureInfo constructor throw CultureNotFoundException, which is not
        ' caught here and reaches the caller.
        Dim germanStyle As DateTimeFormatInfo = New CultureInfo(INI_FormatStringCulture).DateTimeFormat
        ' The standard "d" specifier picks the culture's short pattern. Under en-US, month 3 day 5
        ' is written as 3/5/ plus the year, with no padding. Under a German culture it would be
        ' 05.03. plus the year.
        Return dat.ToString("d", germanStyle)

    End Function

    ''' <summary>
    ''' Einstellungen überprüfen (EWSonly)
    ''' </summary>
    ''' <param name="eUser"></param>
    ''' <param name="ePass"></param>
    ''' <param name="eDomain"></param>
    ''' <param name="eMail"></param>
    ''' <param name="eUseWIA"></param>
    ''' <returns></returns>
    ''' <remarks>EWSonly</remarks>
    Public Function CheckSettings(eUser As String, ePass As String, eDomain As String, eMail As String, eUseWIA As Boolean) As Boolean
        ' user & emailadress should not be empty, authenticate account.
        If (String.IsNullOrEmpty(eMail)) Then
            ' A missing address ends the check before any web service object is made, so cWS keeps
            ' whatever value it had.
            MessageBox.Show("E-Mail Adresse muss angegeben werden.", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Dim TempUser As User = Nothing

        ' The check works only in EWS-only mode; in any other mode the user sees an information
        ' box and gets False, and cWS is left untouched.
        If (WorkModeEWSOnly) Then

            ' An existing instance is reused as it is. The eUser, ePass, eDomain and eUseWIA of
            ' this call therefore only take effect when cWS is Nothing on entry.
            If (cWS Is Nothing) Then cWS = New clsWebService(eUser, ePass, eDomain, eUseWIA)

            ' eUseWIA is passed again here, so the same flag governs both construction and login.
            ' A False result drops the instance, so the next attempt starts from the credentials
            ' it is given.
            If Not cWS.AuthenticateExternalUser2010(eMail, eUseWIA) Then
                cWS = Nothing
                Return False
            Else
                ' get Auth User
                Try
                    ' The typed mail address is the value passed to the lookup. Any exception
                    ' counts as a failed check: cWS is discarded and False is returned without a
                    ' message box.
                    TempUser = cWS.GetGALUserBysAMAccountName(eMail)
                Catch ex As Exception
                    cWS = Nothing
                    Return False
                End Try

                ' The stored value is the Mail of the found entry, which may differ in form from
                ' the text the user typed.
                WorkModeEWSAuthenticatedUser = TempUser.Mail
                ' A successful lookup clears cWS, as does any failure, so the next call
                ' builds a new instance from the credentials it is given.
                cWS = Nothing

            End If

        Else
            MessageBox.Show("Nicht für diesen Kontext", "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        ' True means both the login and the directory lookup succeeded; on False, the caller does
        ' not learn which step failed.
        Return True

    End Function

    ''' <summary>
    ''' Adds calendar days first and then moves the end date off a weekend; weekends in between are
    ''' not skipped. Example: Thursday plus 3 lands on Sunday and is moved to Monday, whereas
    ''' counting three working days (Friday, Monday, Tuesday) would give Tuesday. Tuesday minus 3
    ''' lands on Saturday and steps back to Friday.
    ''' </summary>
    Public Function AddWorkingDays(ByVal DateIn As Date, ByVal ShiftDate As Integer) As Date
        'Add Weekends
        Dim result As Date = DateIn.AddDays(ShiftDate)
        ' Weekday with Sunday as the first day numbers Sunday 1 and Saturday 7, so the loop runs
        ' only while the date falls on a weekend and ends after at most two steps.
        While Weekday(result, FirstDayOfWeek.Sunday) = 1 Or Weekday(result, FirstDayOfWeek.Sunday) = 7
            ' IIf returns Object, which is converted to the Double that AddDays takes. The
            ' direction follows the sign of ShiftDate, and zero counts as forward, so a Saturday
            ' with a shift of 0 becomes the next Monday.
            result = result.AddDays(IIf(ShiftDate < 0, -1, 1))
        End While

        Return result
    End Function

    ''' <summary>
    ''' via plaintext per E-Mail versenden
    ''' </summary>
    ''' <param name="oServer"></param>
    ''' <param name="oUser"></param>
    ''' <param name="oPassword"></param>
    ''' <param name="oSendTo"></param>
    ''' <param name="oFrom"></param>
    ''' <param name="oSubject"></param>
    ''' <param name="oBody"></param>
    ''' <remarks></remarks>
    Public Sub PlainTextAuthentication(oServer As String, oUser As String, oPassword As String, oSendTo As String, oFrom As String, oSubject As String, oBody As String)
        ' MailMessage(from, to) parses both addresses, and the to text may list several addresses
        ' separated by commas. An invalid address throws FormatException before any connection is
        ' opened.
        Using message = New MailMessage(oFrom, oSendTo)
            message.Subject = oSubject
            ' With IsBodyHtml False, any markup in oBody is sent as literal text.
            message.IsBodyHtml = False
            message.Body = oBody

            ' Both Using blocks dispose the client and the message even when Send throws. The
            ' exception is not caught here and reaches the caller; EndWithSendEMailReport catches
            ' it.
            Using smtp = New SmtpClient(oServer)
                smtp.Host = oServer
                ' Set before Credentials, so the explicit account assigned below is the one used
                ' and not the account the process runs under.
                smtp.UseDefaultCredentials = False

                ' oUser and oPassword are wrapped in a NetworkCredential. Port and EnableSsl are
                ' not set here and stay at the SmtpClient defaults.
                Dim basicAuthenticationInfo = New NetworkCredential(oUser, oPassword)

                smtp.Credentials = basicAuthenticationInfo
                ' Send is synchronous: it blocks until the server accepts the message or an
                ' SmtpException is thrown.
                smtp.Send(message)
            End Using
        End Using


    End Sub


    ''' <summary>
    ''' endreport send out
    ''' </summary>
    ''' <param name="eMailBody"></param>
    ''' <remarks></remarks>
    Public Sub EndWithSendEMailReport(ByVal eMailBody As String)
        ' The end marker is appended directly to the body with no line break before it.
        ' Now.ToString uses the current culture's date and time format.
        eMailBody += "End RE-CCS - " & Now.ToString

        With cSettings
            'Log End Time if neccessary
            If .MailLogsOverMail = True Then
                ' Any failure while building or sending, such as a malformed address, an
                ' unreachable server or a rejected login, is caught below instead of ending the
                ' program.
                Try
                    Dim myTempSubject As String = .MailSubject

                    ' An empty or Nothing recipient skips sending without any message. MailSubject
                    ' is used as it is, even when empty.
                    If Not String.IsNullOrEmpty(.MailTo) Then
                        PlainTextAuthentication(.MailServer, .MailUser, .MailPass, .MailTo, .MailFrom, myTempSubject, eMailBody)
                    End If

                Catch ex As Exception
                    ' The full exception text appears in a modal box, so this call does not return
                    ' until someone closes it.
                    MessageBox.Show(ex.ToString, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End With
    End Sub


    ''' <summary>
    ''' Looks for the template of the first group the user is a member of
    ''' </summary>
    ''' <returns>The template of the group or String.Empty</returns>
    ''' <remarks>The group names are compared with the memberof entries of the user;
    ''' the group of all users is checked last.</remarks>
    Public Function CheckforOtherTemplate(ByVal user As User, ByVal myGroupInfoList As System.Collections.Generic.List(Of GroupInfo)) As String
        ' The outer Try turns any failure, for example a Nothing user, list or MemberOf array,
        ' into String.Empty. That is the same value as "no matching group", so callers cannot tell
        ' the two cases apart.
        Try
            TraceUtils.WriteLine($"Check Other Template for {user.Mail} while Paramter is given...")

            'check mailbox in group for specific template
            For i As Integer = 0 To myGroupInfoList.Count - 1
                Dim myTemplateName As String = myGroupInfoList.Item(i).Groupname

                TraceUtils.WriteLine($"Check if User {user.Login} in Group {myTemplateName}.")

                For j As Integer = 0 To user.MemberOf.Length - 1
                    ' This is a case-insensitive comparison of "cn=<group>" with the first part of
                    ' the distinguished name. The group "Sales" therefore does not match "CN=Sales
                    ' Team,...", and text inside other parts of the name is not matched.
                    If (user.MemberOf(j).ToLower & ",").StartsWith("cn=" & myTemplateName.ToLower & ",", StringComparison.Ordinal) Then
                        TraceUtils.WriteLine($"User {user.Login} found as Member of {myTemplateName}.")

                        ' The template is returned as stored, even if it is empty or Nothing. A
                        ' matching group with an empty template therefore still ends the search,
                        ' and the all-users pass below is not reached.
                        Dim tempTemplate As String = myGroupInfoList.Item(i).OOFTemplate

                        Try
                            Return tempTemplate
                        Catch ex As Exception
                            TraceUtils.WriteLine($"Template-Error: {ex}")
                            Return String.Empty
                        End Try
                    End If
                Next
            Next

            'check All Users Group
            For i As Integer = 0 To myGroupInfoList.Count - 1
                Dim myTemplateName As String = myGroupInfoList.Item(i).Groupname
                TraceUtils.WriteLine($"Check if User {user.Login} in Group {myTemplateName}.")
                If myTemplateName = ReturnLanguageString("xallUsersGroup") Then
                    TraceUtils.WriteLine($"User {user.Mail} found as Member of {myTemplateName}.")

                    Dim tempTemplate As String = myGroupInfoList.Item(i).OOFTemplate

                    Try
                        Return tempTemplate
                    Catch ex As Exception
                        TraceUtils.WriteLine($"Template-Error: {ex}")
                        Return String.Empty
                    End Try
                End If
            Next

            ' Reached when the list is empty or when neither pass found a group; the trace line
            ' names the standard template for this case.
            TraceUtils.WriteLine($"User {user.Login} in no Group found. Use Standard Template.")

            Return String.Empty

        Catch ex As Exception
            TraceUtils.WriteLine($"Template-Error: {ex}")
            Return String.Empty
        End Try


    End Function

    ''' <summary>
    '''     Wirft den Ausgabetext Entsprechend der Übergabe und des Systems aus...
    ''' </summary>
    ''' <param name="key">Die Benennung des Schlüssels.</param>
    ''' <returns>Geben den von der Sprachdatei übernommenen Wert als String zurück.</returns>
    ''' <remarks></remarks>
    Public Function ReturnLanguageString(ByVal key As String) As String

        ' Any setting that begins with "en" in any letter case, such as "en", "EN-us" or
        ' "english", selects the English table. Every other value, including an empty one, falls
        ' through to the German table.
        If INI_StartUpLanguage.ToLower.StartsWith("en", StringComparison.InvariantCultureIgnoreCase) Then
            ' Each key maps to one fixed text in each language, and both tables hold the same set
            ' of keys.
            Select Case key
                Case "MainSettingsNotFound"
                    Return "Mainsettings not found. Please contact your responsible IT Service Desk."
                Case "_of"
                    Return "of"
                Case "Aborted"
                    Return "Aborted"
                Case "Author2"
                    Return "Author (can read and create items)"
                Case "backToVersion"
                    Return "Go back to the previous version or extend your support in order to use this version."
                Case "calculate"
                    Return "calculating..."
                Case "Cancelled"
                    Return "Cancelled"
                Case "CanSetOnlyFullDay"
                    Return "You can set only Full-day-Appointments to Out-of-Office State"
                Case "CantSelectYourself"
                    Return "Can 't select yourself in forwarding. Please change."
                Case "contact"
                    Return "Our contact details can be found at www.vendor.example"
                Case "ContactSupport"
                    Return "Contact our Support."
                Case "CouldNotDeleteInPersonal"
                    Return "Item could not be deleted in personal folder."
                ' A few texts in both tables end with vbTab, and the tab is part of the returned
                ' string.
                Case "CouldNotDeleteInPublic"
                    Return "Item could not be deleted in public folder." & vbTab
                Case "CouldNotSetInPersonal"
                    Return "Could not set Item in personal folder"
                Case "CouldNotSetInPublic"
                    Return "Could not set Item in public folder"
                Case "CurrentDayinRange"
                    Return "In Schedule is current day."
                Case "DataBaseNotFound"
                    Return "Database not found!"
                Case "DateNotInRange"
                    Return "The Schedule-Range does not include current day. Change state to inside office?"
                Case "DateTodeleteIncludeCurrent"
                    Return "The date to delete include current day. Change state to inside office?"
                Case "DirCIManager"
                    Return "' located at ci-manager directory!"
                Case "DownloadAborted"
                    Return "Download aborted"
                Case "DownloadErrorOccured"
                    Return "An error occurred while downloading file. Possibe causes:" & vbTab
                Case "DownloadFileNotExist"
                    Return "1) File doesn't exist"
                Case "Downloading"
                    Return "Downloading"
                Case "DownloadServerError"
                    Return "2) Remote server error"
                Case "Downloadspeed"
                    Return "Download speed:"
                Case "DownloadSuccesfull"
                    Return "Successfully downloaded" & vbTab
                Case "Editor3"
                    Return "Editor (can read, create and modify items)" & vbTab
                Case "ErrorDeleteTemplate"
                    Return "The template was not deleted due to an error."
                Case "ErrorInfo"
                    Return "Error"
                Case "ErrorInitZip"
                    Return "Init of ZIP-Modul failed!"
                Case "File"
                    Return "File"
                ' Texts containing {0}, {1} or {2} are composite format strings for String.Format;
                ' "From0To1" expects three values and "InfoForwardinfo" two.
                Case "File0NotFound"
                    Return "File {0} not found!"
                Case "FileNotFound"
                    Return "File not found:"
                Case "Filesize"
                    Return "File size:"
                Case "FolderEditorNotFound"
                    Return "The folder 'Editor' was not found!"
                Case "ForwardIsAlreadyActive"
                    Return "Forwarding is already active. Will you deactivate it?"
                Case "Forwarduserrequired"
                    Return "A user for Forward to need to be selected"
                Case "Friday"
                    Return "Friday"
                Case "From"
                    Return "from"
                Case "From0To1"
                    Return "From {0} to {1}. {2}"
                Case "Info"
                    Return "Information"
                Case "InfoForwardinfo"
                    Return "{0} forward to {1}"
                Case "Insert1Char"
                    Return "Please enter at least one character for the search."
                Case "InstallComponent"
                    Return "Install required components by start of"
                Case "InvalidUrl"
                    Return "Please insert valid URL for download"
                Case "ItemCantbeadded"
                    Return "This item can't be added."
                Case "ItemCantbeupdated"
                    Return "This item can't be updated."
                Case "LicenceExpired0"
                    Return "You are using a version of your current license expires."
                Case "LicenceVaildto"
                    Return "Your license is valid up to and including the following version:"
                Case "LicenceX1"
                    Return "You have a trial license that has expired."
                Case "LicenceX2"
                    Return "If your payment has been received, was sent an unrestricted license key."
                Case "Lizences"
                    Return "Licences"
                Case "Load"
                    Return "Load"
                Case "LocalVersion"
                    Return "Local Version:"
                Case "Loginfailedheader"
                    Return "Login failed"
                Case "LogonAsAdmin"
                    Return "Logon with 'Admin'."
                Case "Mailbox"
                    Return "Mailbox"
                Case "Mailboxes"
                    Return "Mailboxes"
                Case "MailboxWithout"
                    Return "Mailbox: <without>"
                Case "Monday"
                    Return "Monday"
                Case "MsgError"
                    Return "Error"
                Case "MsgInformation"
                    Return "Information"
                Case "MsgQuestion"
                    Return "Question"
                Case "NoADConnection"
                    Return "No connection to Active Directory."
                Case "None0"
                    Return "None"
                Case "NotAZipFile"
                    Return "Invalid Zip-File:"
                Case "NoTemplateSetManually"
                    Return "No template exist. Set State Manually."
                Case "NotFound"
                    Return "not found."
                Case "OneTier"
                    Return "One Tier"
                Case "OOFtemplateIsEmpty"
                    Return "Template is empty or not exist." & vbTab
                Case "OutOfOffice"
                    Return "Out-Of-Office"
                Case "Path"
                    Return "Path"
                Case "PIA1"
                    Return "A required component 'PIA' needs to be installed"
                Case "PIA2"
                    Return "Will you do this automatically?"
                Case "PIAFile"
                    Return "'vs90_piaredist.exe' located at ci-manager directory!"
                Case "PIAHeader"
                    Return "Missed component"
                Case "PleaseSelectSubject"
                    Return "Please select out of office category for display in calendar and in other applications (e.g. Outlook)."
                Case "PleaseSelectTemplate"
                    Return "Please select template from list."
                Case "PleaseSelectUser"
                    Return "Please select User"
                Case "Question"
                    Return "Question"
                Case "ReadDatesInfo"
                    Return "Reading Dates"
                Case "ReadForwardingInfo"
                    Return "Reading forwarding information"
                Case "ReadMailboxes"
                    Return "Reading Mailboxes and Groups..."
                Case "ReadOoFState"
                    Return "Reading Out-of-Office state"
                Case "ReadUserData"
                    Return "Reading User-Data..."
                Case "RepresentativeRights"
                    Return "Representative Rights for"
                Case "Reviewer1"
                    Return "Reviewer (can read items)"
                Case "Saturday"
                    Return "Saturday"
                Case "SaveForwardInfo"
                    Return "Saving forwarding information"
                Case "SaveOoFState"
                    Return "Saving oof state"
                Case "Saveto"
                    Return "Save to:"
                Case "ScheduleConfilctswithItem"
                    Return "Schedule item conficts with following items:"
                Case "ScheduleConfilctswithExist"
                    Return "Schedule item conficts with a exist item!"
                Case "SelectUserFirst"
                    Return "Please Select a Forward-User"
                Case "SetStateManually"
                    Return "Set State Manually."
                Case "sGroup"
                    Return "Group"
                Case "ShouldIChangeorRefresh"
                    Return "Should current state set to out of office?"
                Case "Subject"
                    Return "Subject"
                Case "Sunday"
                    Return "Sunday"
                Case "TemplateNotFoundinDBPath"
                    Return "The Template 'Standard.txt' was not found in Database-Path."
                Case "TestFailed"
                    Return "Test failed."
                Case "TestSuccessfull"
                    Return "Test successfully."
                Case "TheSelectedTemplate"
                    Return "Selected Template"
                Case "thisIsVersion"
                    Return "This Is Version"
                Case "ThreeTiers"
                    Return "Three Tiers"
                Case "Thuesday"
                    Return "Thuesday"
                Case "Thursday"
                    Return "Thursday"
                Case "Today"
                    Return "Today"
                Case "TwoTiers"
                    Return "Two Tiers"
                Case "UpdateAfterRestart"
                    Return "Your software will be updated after next start."
                Case "UsernameOrPassWrong"
                    Return "Wrong username or password."
                Case "VersionisUpToDate"
                    Return "This version is already up to date."
                Case "WaitMessageHeader"
                    Return "ci-Out-of-Office Manager | Please wait..."
                Case "WasNotFound"
                    Return "was not found."
                Case "Wednesday"
                    Return "Wednesday"
                ' CheckforOtherTemplate finds the all-users group by comparing group names with
                ' this text, so it has to stay equal to that group's name in the group list.
                Case "xallUsersGroup"
                    Return "All Users (oof)"
                Case "xAllUsersText"
                    Return "All Users"
                Case "xtnGroupNode"
                    Return "Group"
                Case "xtnOUNode"
                    Return "OU"
                Case "xtnRootNode"
                    Return "Domain"
                Case "xtnUserNode"
                    Return "User"
                Case "InsertTemplateName"
                    Return "Insert new template name"
                Case "CreateNewTemplate"
                    Return "Create new template"
                Case "TemplateAlreadyExist"
                    Return "Template already exist. Please insert another name."
                Case "TemplateAdded"
                    Return "New template successfully added."
                Case "TemplateNotAdded"
                    Return "Could not add template."
                Case "TemplateUpdated"
                    Return "Template was successfully updated."
                Case "TemplateNotUpdated"
                    Return "Could not update template."
                ' A key that is not listed returns Nothing, not an empty string. Concatenating the
                ' result with & then adds nothing, but calling a method on it throws
                ' NullReferenceException.
                Case Else
                    Return Nothing
            End Select

        Else
            ' Same keys as the English table, partly in a different order near the end. A key
            ' added to only one table returns Nothing in the other language.
            Select Case key
                Case "MainSettingsNotFound"
                    Return "Basis Einstellungen nicht gefunden. Bitte kontaktieren Sie Ihren zuständigen IT Service Desk."
                Case "_of"
                    Return "von"
                Case "Aborted"
                    Return "Abgebrochen"
                Case "Author2"
                    Return "Stufe 2 (Elemente lesen und erstellen)"
                Case "backToVersion"
                    Return "Wechseln Sie zurück auf die vorherige Version bzw. verlängern Sie Ihren Support, um diese Version einsetzen zu können."
                Case "calculate"
                    Return "berechne..."
                Case "Cancelled"
                    Return "Abbruch"
                Case "CanSetOnlyFullDay"
                    Return "Es können nur ganztägige Termine als Abwesend gesetzt werden"
                Case "CantSelectYourself"
                    Return "Sie können sich nicht selbst für eine Weiterleitung auswählen."
                Case "contact"
                    Return "Unsere Kontaktdaten finden Sie im Internet unter www.vendor.example"
                Case "ContactSupport"
                    Return "Setzen Sie sich ggf mit unserem Support in Verbindung."
                Case "CouldNotDeleteInPersonal"
                    Return "Termin konnte nicht im persönlichen Ordner gelöscht werden."
                Case "CouldNotDeleteInPublic"
                    Return "Termin konnte nicht im öffentlichen Ordner gelöscht werden."
                Case "CouldNotSetInPersonal"
                    Return "Termin konnte nicht im persönlichen Ordner gesetzt werden"
                Case "CouldNotSetInPublic"
                    Return "Termin konnte nicht im öffentlichen Ordner gesetzt werden"
                Case "CurrentDayinRange"
                    Return "Der Termin enthält den heutigen Tag."
                Case "DataBaseNotFound"
                    Return "Datenbank wurde nicht gefunden!"
                Case "DateNotInRange"
                    Return "Der zu aktualisierende Termin enthält den heutigen Tag nicht. Soll der Status auf Anwesend gesetzt werden?"
                Case "DateTodeleteIncludeCurrent"
                    Return "Der zu löschende Termin enthält den heutigen Tag. Soll der Status auf Anwesend gesetzt werden?"
                Case "DirCIManager"
                    Return "' im Verzeichnis ci-manager!"
                Case "DownloadAborted"
                    Return "Download abgebrochen"
                Case "DownloadErrorOccured"
                    Return "Es ist ein Fehler aufgetreten. Mögliche Ursachen:"
                Case "DownloadFileNotExist"
                    Return "1) Datei existiert nicht. (Prüfen Sie ob es ein Versionsupdate gibt!)"
                Case "Downloading"
                    Return "Download"
                Case "DownloadServerError"
                    Return "2) Remote-Server Fehler"
                Case "Downloadspeed"
                    Return "Download - Geschwindigkeit"
                Case "DownloadSuccesfull"
                    Return "Download erfolgreich"
                Case "Editor3"
                    Return "Stufe 3 (Elemente lesen, erstellen und ändern)"
                Case "ErrorDeleteTemplate"
                    Return "Die Vorlage konnte nicht gelöscht werden."
                Case "ErrorInfo"
                    Return "Fehler"
                Case "ErrorInitZip"
                    Return "Init des ZIP-Modul fehlgeschlagen!"
                Case "File"
                    Return "Datei"
                Case "File0NotFound"
                    Return "Die Datei {0} wurde nicht gefunden!"
                Case "FileNotFound"
                    Return "Datei nicht gefunden:" & vbTab
                Case "Filesize"
                    Return "Dateigröße"
                Case "FolderEditorNotFound"
                    Return "Der Ordner 'Editor' wurde nicht gefunden!"
                Case "ForwardIsAlreadyActive"
                    Return "Eine Weiterleitung ist derzeit aktiv. Möchten Sie diese deaktivieren?"
                Case "Forwarduserrequired"
                    Return "Es ist ein Benutzer unter Weiterleiten an zu wählen"
                Case "Friday"
                    Return "Freitag"
                Case "From"
                    Return "vom"
                Case "From0To1"
                    Return "Von {0} bis {1}. {2}"
                Case "Info"
                    Return "Hinweis"
                Case "InfoForwardinfo"
                    Return "{0} Weiterleitung an {1}"
                Case "Insert1Char"
                    Return "Geben Sie mindestens 1 Zeichen für die Suche ein."
                Case "InstallComponent"
                    Return "Installieren Sie die fehlenden Komponenten duch Starten von"
                Case "InvalidUrl"
                    Return "Keine gültige URL für den Download"
                Case "ItemCantbeadded"
                    Return "Dieser Eintrag kann nicht hinzugefügt werden."
                Case "ItemCantbeupdated"
                    Return "Dieser Eintrag kann nicht aktualisiert werden."
                Case "LicenceExpired0"
                    Return "Sie verwenden eine Version, für die Ihr aktueller Lizenzkey abgelaufen ist."
                Case "LicenceVaildto"
                    Return "Ihr Lizenzkey ist bis einschliesslich folgender Version gültig:"
                Case "LicenceX1"
                    Return "Sie haben eine vorläufige Lizenz, die abgelaufen ist."
                Case "LicenceX2"
                    Return "Sofern Ihre Zahlung eingegangen ist, wurde ein unbeschränkter Lizenzschlüssel versendet."
                Case "Lizences"
                    Return "Lizenzen"
                Case "Load"
                    Return "Lade"
                Case "LocalVersion"
                    Return "Lokale Version:"
                Case "Loginfailedheader"
                    Return "Login fehlgeschlagen"
                Case "LogonAsAdmin"
                    Return "Melden Sie sich mit 'Admin' an. / Logon with 'Admin'."
                Case "Mailbox"
                    Return "Postfach"
                Case "Mailboxes"
                    Return "Postfächer"
                Case "MailboxWithout"
                    Return "Postfach: <ohne>"
                Case "Monday"
                    Return "Montag"
                Case "MsgError"
                    Return "Fehler"
                Case "MsgInformation"
                    Return "Information"
                Case "MsgQuestion"
                    Return "Frage"
                Case "NoADConnection"
                    Return "Keine Verbindung zum Active Directory."
                Case "None0"
                    Return "Keine"
                Case "NotAZipFile"
                    Return "Ungültige Zip-Datei:"
                Case "NoTemplateSetManually"
                    Return "Es existiert keine Vorlage. Ändern Sie den Status manuell."
                Case "NotFound"
                    Return "nicht gefunden."
                Case "OneTier"
                    Return "Eine Anzeige"
                Case "OOFtemplateIsEmpty"
                    Return "Vorlage ist leer oder existiert nicht."
                Case "OutOfOffice"
                    Return "Out-Of-Office"
                Case "Path"
                    Return "Pfad"
                Case "PIA1"
                    Return "Es ist erforderlich eine Komponente 'PIA' zu installieren."
                Case "PIA2"
                    Return "Möchten Sie dies automatisch tun?"
                Case "PIAFile"
                    Return "'vs90_piaredist.exe' im Verzeichnis ci-manager!"
                Case "PIAHeader"
                    Return "Fehlende Komponente"
                Case "PleaseSelectSubject"
                    Return "Bitte tragen Sie den Grund/Betreff des Termins/Ihrer Abwesenheit ein. Diese wird im Kalender und in anderen Programmen (z.B. Outlook) angezeigt."
                Case "PleaseSelectTemplate"
                    Return "Bitte wählen Sie eine Vorlage aus der Liste."
                Case "PleaseSelectUser"
                    Return "Wählen sie einen Benutzer"
                Case "Question"
                    Return "Frage"
                Case "ReadDatesInfo"
                    Return "Lese Termine"
                Case "ReadForwardingInfo"
                    Return "Lese Weiterleitungs-Information"
                Case "ReadMailboxes"
                    Return "Postfächer und Gruppen werden eingelesen..."
                Case "ReadOoFState"
                    Return "Lese Abwesenheits-Status"
                Case "ReadUserData"
                    Return "Benutzerdaten werden eingelesen..."
                Case "RepresentativeRights"
                    Return "Stellvertreter-Rechte für"
                Case "Reviewer1"
                    Return "Stufe 1 (Elemente lesen)"
                Case "Saturday"
                    Return "Samstag"
                Case "SaveForwardInfo"
                    Return "Weiterleitungs-Information speichern"
                Case "SaveOoFState"
                    Return "Abwesenheits-Status speichern"
                Case "Saveto"
                    Return "Speichern"
                Case "ScheduleConfilctswithItem"
                    Return "Der Termin erzeugt einen Konflikt mit folgenden Einträgen:"
                Case "ScheduleConfilctswithExist"
                    Return "Der Termin erzeugt einen Konflikt mit einem bereits vorhandenen!"
                Case "SelectUserFirst"
                    Return "Bitte wählen Sie einen Weiterleitungs-Benutzer"
                Case "SetStateManually"
                    Return "Setzen Sie den Abwesenheitsstatus manuell."
                Case "sGroup"
                    Return "Gruppe"
                Case "ShouldIChangeorRefresh"
                    Return "Soll der Status auf Abwesend gesetzt werden bzw. eine Aktualisierung erfolgen?"
                Case "Subject"
                    Return "Betreff"
                Case "Sunday"
                    Return "Sonntag"
                Case "TemplateNotFoundinDBPath"
                    Return "Die Vorlage 'Standard.txt' wurde nicht im Datenbank-Pfad gefunden."
                Case "TestFailed"
                    Return "Test gescheitert."
                Case "TestSuccessfull"
                    Return "Test erfolgreich."
                Case "TheSelectedTemplate"
                    Return "Die angegebene Vorlage"
                Case "thisIsVersion"
                    Return "Bei dieser Version handelt es sich um:"
                Case "ThreeTiers"
                    Return "Drei Anzeigen"
                Case "Thuesday"
                    Return "Dienstag"
                Case "Thursday"
                    Return "Donnerstag"
                Case "Today"
                    Return "Heute"
                Case "TwoTiers"
                    Return "Zwei Anzeigen"
                Case "UpdateAfterRestart"
                    Return "Ihre Software wird nach dem nächsten Start aktualisiert."
                Case "UsernameOrPassWrong"
                    Return "Benutzername oder Passwort falsch."
                Case "VersionisUpToDate"
                    Return "Diese Version ist bereits aktuell."
                Case "WaitMessageHeader"
                    Return "ci-Out-of-Office Manager | Bitte warten..."
                Case "WasNotFound"
                    Return "wurde nicht gefunden."
                Case "Wednesday"
                    Return "Mittwoch"
                Case "InsertTemplateName"
                    Return "Bitte geben Sie den Namen der Vorlage ein"
                Case "CreateNewTemplate"
                    Return "Neue Vorlage erstellen"
                Case "TemplateAlreadyExist"
                    Return "Vorlage existiert bereits. Bitte geben Sie einen anderen Namen an."
                Case "TemplateAdded"
                    Return "Neue Vorlage wurde hinzugefügt."
                Case "TemplateNotAdded"
                    Return "Vorlage konnte nicht hinzugefügt werden."
                Case "TemplateUpdated"
                    Return "Die Vorlage wurde aktualisiert."
                Case "TemplateNotUpdated"
                    Return "Die Vorlage konnte nicht aktualisiert werden."
                ' Here the all-users group name and the xAllUsersText text are the same, "Alle
                ' Benutzer", whereas the English table returns two different texts for these keys.
                Case "xallUsersGroup"
                    Return "Alle Benutzer"
                Case "xAllUsersText"
                    Return "Alle Benutzer"
                Case "xtnGroupNode"
                    Return "Gruppe"
                Case "xtnOUNode"
                    Return "OU"
                Case "xtnRootNode"
                    Return "Domäne"
                Case "xtnUserNode"
                    Return "Benutzer"
                ' As in the English table, an unlisted key returns Nothing.
                Case Else
                    Return Nothing
            End Select

        End If
    End Function

End Module
