' Holds the program's configuration as one mutable object. The constructor gives most settings a
' starting value, and each value is then read and written through its property, whose setter
' accepts anything without validation. Connection data (domain, user, password, Exchange server)
' goes from the shared cSettings instance into CheckSettings, which builds an ADController and
' stores it in Update4to5.myADcontroller, so those fields must hold their final values before that
' call. AppPath and Reload are shared and need no instance. GroupInfoList and UsersTable hold
' lists of GroupInfo and UsersTableReader records and start out as Nothing.
Imports System.IO

#Region "Settings"
Public Class Settings
    ''' <summary>
    ''' Backing fields for the language and the two default subject lists. The constructor never
    ''' assigns UserLanguage, so it reads Nothing until a caller sets it.
    ''' </summary>
    Private _userLanguage As String, _DEFSubject_EN As List(Of String), _DEFSubject_DE As List(Of String)
    Public Property UserLanguage() As String
        Get
            Return _userLanguage
        End Get
        Set(ByVal value As String)
            _userLanguage = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the stored list itself, not a copy, so a caller that adds or removes
    ''' entries changes the setting directly. The same holds for DEFSubject_DE.
    ''' </summary>
    Public Property DEFSubject_EN() As List(Of String)
        Get
            Return _DEFSubject_EN
        End Get
        Set(ByVal value As List(Of String))
            _DEFSubject_EN = value
        End Set
    End Property
    Public Property DEFSubject_DE() As List(Of String)
        Get
            Return _DEFSubject_DE
        End Get
        Set(ByVal value As List(Of String))
            _DEFSubject_DE = value
        End Set
    End Property

    ''' <summary>
    ''' Field initializers run before this body, so every value assigned here overrides them. For
    ''' example, INI_Quantity starts at 1 from its initializer and ends at 10, and UseSSL2010 goes
    ''' from False to True.
    ''' </summary>
    Public Sub New()
        ' Any exception is written to the console and swallowed, so construction still returns an
        ' object. Every assignment after the failing one is skipped, and those fields keep their
        ' initializer or their type default (Nothing, False or 0).
        Try
            ExchangeServer = "mailsrv01.example"
            MultiServer = True

            ' The server version is held as a string. UseFBA2010 and UseSSL2010 are separate
            ' flags, so changing the version leaves them as they are.
            ExchangeSrvVersion = "2010"
            UseFBA2010 = True
            UseSSL2010 = True


            Me.User = "oofadmin"
            ' The password, the domain and all four EWS fields start as empty strings rather than
            ' Nothing. They read Nothing after construction only if a caller assigns it.
            Password = ""
            Domain = ""
            EWSMail = ""
            EWSServerUrl = ""
            EWSTemplateUrl = ""
            EWSSettingsUrl = ""
            ' The three calendar numbers are stored as given with no range check, so a negative or
            ' oversized value is kept as is.
            Dayfinder = 30
            DaysOfWeek = 5
            StartDayOfWeek = 0
            SetOnly = True
            AllowScheduled = True
            AllowDateTemplate = True
            ShowCalendarOptions = False
            SetLocal = False
            SetPublic = False
            ' The folder name is the same text as the first entry of DEFSubject_DE, but the two
            ' are separate strings and changing one leaves the other alone.
            PublicFolder = "Abwesend"
            ' The @@-prefixed tokens carry the names of the User properties sn and givenName. This
            ' class only stores the text and replaces nothing in it.
            PublicText = "@@sn, @@givenName"
            ' This is a .NET custom date format: two-digit day, two-digit month and four-digit
            ' year joined by dots, with leading zeros kept. For example, the ninth day of the
            ' third month prints as 09.03 followed by the year.
            DateFormatString = "dd.MM.yyyy"
            PublicFolderIsRessourceMailbox = False
            AllowEMailAccess = False
            AllowTask = False
            AllowCalendar = False
            AllowEMailAccessGroup = ""
            HideCategoryMail = ""
            AllowDelegateAccess = False
            GroupDelegate = ""
            ' Six entries separated by semicolons, each set to 3. The string is stored whole and
            ' is not split or checked here.
            DelegateConfig = "3;3;3;3;3;3"
            SendDelegateReport = False
            AdminPass = "admin"
            Name = "Ihr Name für Hilfe"
            EMail = "Ihre E-Mail Adresse für Hilfe"
            SubjectOnlyFromList = False
            SaveOOFState = True
            AllowTimeLine = False
            HideUserPreview = False
            ' Kept as a relative folder name. This class never joins it to AppPath or any other
            ' base directory.
            TemplateDir = "Vorlagen"

            FontFace = ""
            FontSize = ""
            ' FontFace and FontSize start empty, and FontSize is text, not a number, so a reader
            ' has to convert it before using it as a size.
            UseHTMFormat = False

            ResetAccount = "Administrator"
            ' The delay is stored as the text 5, not as an Integer, so any arithmetic on it needs
            ' a conversion first.
            DelayTime = "5"
            ResetOnResetAccount = False
            chkForceIntExtAtreset = False

            ' User.CanChangeForwarding passes this through CInt and uses the result as an index
            ' into the 16-slot xData array, so only whole-number text from 0 to 15 works there.
            ' The default 15 picks the last slot, while 16 or non-numeric text makes that property
            ' throw.
            xtensionAttribut = "15"
            LowerCaseMail = False
            chkResetOofRules = False
            ShowADPickerBn = False
            ShowCNOUSelector = False
            ShowADGroupSelector = False
            ShowOUSelector = False


            ' Log mailing starts off and every mail field starts empty. The fields are independent
            ' strings, and nothing checks that they are filled when the flag is turned on.
            MailLogsOverMail = False
            MailServer = ""
            MailUser = ""
            MailPass = ""
            MailTo = ""
            MailFrom = ""
            MailSubject = ""

            ' The INI_ values are ordinary stored settings. INI_MaintenanceDate is held as text
            ' and not parsed here, and INI_Serial is kept as an opaque string.
            INI_Username = "Trial User"
            INI_Quantity = 10
            INI_MaintenanceDate = "20.07.2008"
            INI_MaintenanceDuration = 1
            INI_Serial = "@@@@@-@@@@@-@@@@@-@@@@@"

            ' Both subject lists are built new for each instance, so two Settings objects never
            ' share list contents. Each list holds three entries whose positions line up by
            ' meaning: the _DE list has German texts and the _EN list the English ones.
            DEFSubject_DE = New List(Of String)
            DEFSubject_DE.Add("Abwesend")
            DEFSubject_DE.Add("Schulung")
            DEFSubject_DE.Add("Urlaub")

            DEFSubject_EN = New List(Of String)
            DEFSubject_EN.Add("Out of office")
            DEFSubject_EN.Add("On course")
            DEFSubject_EN.Add("On Holiday")

        Catch e As Exception
            Console.WriteLine("Error: " & e.Message)
        End Try
    End Sub

#Region "Instance management"
    ''' <summary>
    ''' Computed on every read from the location of the assembly that contains Settings. It gives
    ''' the folder of that file, not the current working directory.
    ''' </summary>
    Public Shared ReadOnly Property AppPath() As String

        Get
            Return New FileInfo(GetType(Settings).Assembly.Location).DirectoryName
        End Get

    End Property


    ''' <summary>
    ''' Must run after cSettings is assigned, because the With block reads it and a Nothing instance
    ''' throws NullReferenceException. Each call builds a new ADController from Domain, User,
    ''' Password and ExchangeServer, passing an empty string as the fifth argument, and replaces
    ''' Update4to5.myADcontroller. Call it again after changing those settings to get a controller
    ''' built from the new values.
    ''' </summary>
    Friend Shared Sub CheckSettings()
        With cSettings
            Update4to5.myADcontroller = New ADController(.Domain, .User, .Password, .ExchangeServer, "")
        End With
    End Sub


    ''' <summary>
    ''' Shared, so one flag serves every Settings instance. It starts True, and Reload only sets it
    ''' back to True.
    ''' </summary>
    Private Shared _needUpdate As Boolean = True
    Public Shared Sub Reload()
        _needUpdate = True
    End Sub


#End Region


#Region "General Part"

    ''' <summary>
    ''' From here on, each property is a plain stored value: the getter returns the field and the
    ''' setter assigns without validation or change notification, so no setter rejects any value.
    ''' </summary>
    Private _DelegateConfig As String
    Public Property DelegateConfig() As String
        Get
            Return _DelegateConfig
        End Get
        Set(ByVal value As String)
            _DelegateConfig = value
        End Set
    End Property

    ''' <summary>
    ''' User, Password and Domain are the credentials CheckSettings hands to ADController, together
    ''' with ExchangeServer.
    ''' </summary>
    Private _user As String
    Public Property User() As String
        Get
            Return _user
        End Get
        Set(ByVal value As String)
            _user = value
        End Set
    End Property

    Private _password As String
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

    Private _domain As String
    Public Property Domain() As String
        Get
            Return _domain
        End Get
        Set(ByVal value As String)
            _domain = value
        End Set
    End Property

    Private _exchangeServer As String
    Public Property ExchangeServer() As String
        Get
            Return _exchangeServer
        End Get
        Set(ByVal value As String)
            _exchangeServer = value
        End Set
    End Property

    ''' <summary>
    ''' The False initializers on UseSSL2010 and UseFBA2010 are replaced by True in the constructor.
    ''' They survive only if construction stops before those lines.
    ''' </summary>
    Private _useSSL2010 As Boolean = False
    Public Property UseSSL2010() As Boolean
        Get
            Return _useSSL2010
        End Get
        Set(ByVal value As Boolean)
            _useSSL2010 = value
        End Set
    End Property

    Private _useFBA2010 As Boolean = False
    Public Property UseFBA2010() As Boolean
        Get
            Return _useFBA2010
        End Get
        Set(ByVal value As Boolean)
            _useFBA2010 = value
        End Set
    End Property

    Private _EWSMail As String
    Public Property EWSMail() As String
        Get
            Return _EWSMail
        End Get
        Set(ByVal value As String)
            _EWSMail = value
        End Set
    End Property

    Private _EWSServerUrl As String
    Public Property EWSServerUrl() As String
        Get
            Return _EWSServerUrl
        End Get
        Set(ByVal value As String)
            _EWSServerUrl = value
        End Set
    End Property

    Private _EWSTemplateUrl As String
    Public Property EWSTemplateUrl() As String
        Get
            Return _EWSTemplateUrl
        End Get
        Set(ByVal value As String)
            _EWSTemplateUrl = value
        End Set
    End Property

    Private _EWSSettingsUrl As String
    Public Property EWSSettingsUrl() As String
        Get
            Return _EWSSettingsUrl
        End Get
        Set(ByVal value As String)
            _EWSSettingsUrl = value
        End Set
    End Property

    Private _AllowDelegateAccess As Boolean
    Public Property AllowDelegateAccess() As Boolean
        Get
            Return _AllowDelegateAccess
        End Get
        Set(ByVal value As Boolean)
            _AllowDelegateAccess = value
        End Set
    End Property

    Private _GroupDelegate As String
    Public Property GroupDelegate() As String
        Get
            Return _GroupDelegate
        End Get
        Set(ByVal value As String)
            _GroupDelegate = value
        End Set
    End Property

    Private _HideCategoryMail As String
    Public Property HideCategoryMail() As String
        Get
            Return _HideCategoryMail
        End Get
        Set(ByVal value As String)
            _HideCategoryMail = value
        End Set
    End Property

    Private _DelayTime As String
    Public Property DelayTime() As String
        Get
            Return _DelayTime
        End Get
        Set(ByVal value As String)
            _DelayTime = value
        End Set
    End Property


    Private _adminPass As String
    Public Property AdminPass() As String
        Get
            Return _adminPass
        End Get
        Set(ByVal value As String)
            _adminPass = value
        End Set
    End Property

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Private _EMail As String
    Public Property EMail() As String
        Get
            Return _EMail
        End Get
        Set(ByVal value As String)
            _EMail = value
        End Set
    End Property

    Private _INI_Username As String
    Public Property INI_Username() As String
        Get
            Return _INI_Username
        End Get
        Set(ByVal value As String)
            _INI_Username = value
        End Set
    End Property

    ''' <summary>
    ''' The initializer of 1 applies only when the constructor stops before its INI_Quantity line;
    ''' otherwise the value is 10.
    ''' </summary>
    Private _INI_Quantity As Integer = 1
    Public Property INI_Quantity() As Integer
        Get
            Return _INI_Quantity
        End Get
        Set(ByVal value As Integer)
            _INI_Quantity = value
        End Set
    End Property

    Private _INI_MaintenanceDate As String = "01.01.2010"
    Public Property INI_MaintenanceDate() As String
        Get
            Return _INI_MaintenanceDate
        End Get
        Set(ByVal value As String)
            _INI_MaintenanceDate = value
        End Set
    End Property

    ''' <summary>
    ''' The initializer and the constructor both give 1, so the duration starts at 1 whether or not
    ''' construction completes.
    ''' </summary>
    Private _INI_MaintenanceDuration As Integer = 1
    Public Property INI_MaintenanceDuration() As Integer
        Get
            Return _INI_MaintenanceDuration
        End Get
        Set(ByVal value As Integer)
            _INI_MaintenanceDuration = value
        End Set
    End Property


    Private _INI_Serial As String
    Public Property INI_Serial() As String
        Get
            Return _INI_Serial
        End Get
        Set(ByVal value As String)
            _INI_Serial = value
        End Set
    End Property


    Private _Dayfinder As Integer
    Public Property Dayfinder() As Integer
        Get
            Return _Dayfinder
        End Get
        Set(ByVal value As Integer)
            _Dayfinder = value
        End Set
    End Property

    Private _StartDayOfWeek As Integer
    Public Property StartDayOfWeek() As Integer
        Get
            Return _StartDayOfWeek
        End Get
        Set(ByVal value As Integer)
            _StartDayOfWeek = value
        End Set
    End Property


    Private _DaysOfWeek As Integer
    Public Property DaysOfWeek() As Integer
        Get
            Return _DaysOfWeek
        End Get
        Set(ByVal value As Integer)
            _DaysOfWeek = value
        End Set
    End Property

    Private _SetOnly As Boolean
    Public Property SetOnly() As Boolean
        Get
            Return _SetOnly
        End Get
        Set(ByVal value As Boolean)
            _SetOnly = value
        End Set
    End Property

    Private _SetPublic As Boolean
    Public Property SetPublic() As Boolean
        Get
            Return _SetPublic
        End Get
        Set(ByVal value As Boolean)
            _SetPublic = value
        End Set
    End Property

    Private _SetLocal As Boolean
    Public Property SetLocal() As Boolean
        Get
            Return _SetLocal
        End Get
        Set(ByVal value As Boolean)
            _SetLocal = value
        End Set
    End Property

    Private _PublicFolder As String
    Public Property PublicFolder() As String
        Get
            Return _PublicFolder
        End Get
        Set(ByVal value As String)
            _PublicFolder = value
        End Set
    End Property

    Private _PublicText As String
    Public Property PublicText() As String
        Get
            Return _PublicText
        End Get
        Set(ByVal value As String)
            _PublicText = value
        End Set
    End Property

    Private _MultiServer As Boolean
    Public Property MultiServer() As Boolean
        Get
            Return _MultiServer
        End Get
        Set(ByVal value As Boolean)
            _MultiServer = value
        End Set
    End Property

    Private _DateFormatString As String
    Public Property DateFormatString() As String
        Get
            Return _DateFormatString
        End Get
        Set(ByVal value As String)
            _DateFormatString = value
        End Set
    End Property

    Private _AllowEMailAccess As Boolean
    Public Property AllowEMailAccess() As Boolean
        Get
            Return _AllowEMailAccess
        End Get
        Set(ByVal value As Boolean)
            _AllowEMailAccess = value
        End Set
    End Property
    ''' <summary>
    ''' The backing field name differs from the property name AllowEMailAccessGroup, so search for
    ''' both when tracing this value.
    ''' </summary>
    Private _AllowEMailGroup As String
    Public Property AllowEMailAccessGroup() As String
        Get
            Return _AllowEMailGroup
        End Get
        Set(ByVal value As String)
            _AllowEMailGroup = value
        End Set
    End Property

    Private _AllowTask As Boolean
    Public Property AllowTask() As Boolean
        Get
            Return _AllowTask
        End Get
        Set(ByVal value As Boolean)
            _AllowTask = value
        End Set
    End Property

    Private _ShowCalendarOptions As Boolean
    Public Property ShowCalendarOptions() As Boolean
        Get
            Return _ShowCalendarOptions
        End Get
        Set(ByVal value As Boolean)
            _ShowCalendarOptions = value
        End Set
    End Property

    Private _SendDelegateReport As Boolean
    Public Property SendDelegateReport() As Boolean
        Get
            Return _SendDelegateReport
        End Get
        Set(ByVal value As Boolean)
            _SendDelegateReport = value
        End Set
    End Property

    Private _AllowCalendar As Boolean
    Public Property AllowCalendar() As Boolean
        Get
            Return _AllowCalendar
        End Get
        Set(ByVal value As Boolean)
            _AllowCalendar = value
        End Set
    End Property

    Private _ShowADPickerBn As Boolean
    Public Property ShowADPickerBn() As Boolean
        Get
            Return _ShowADPickerBn
        End Get
        Set(ByVal value As Boolean)
            _ShowADPickerBn = value
        End Set
    End Property
    Private _ShowCNOUSelector As Boolean
    Public Property ShowCNOUSelector() As Boolean
        Get
            Return _ShowCNOUSelector
        End Get
        Set(ByVal value As Boolean)
            _ShowCNOUSelector = value
        End Set
    End Property
    Private _ShowADGroupSelector As Boolean
    Public Property ShowADGroupSelector() As Boolean
        Get
            Return _ShowADGroupSelector
        End Get
        Set(ByVal value As Boolean)
            _ShowADGroupSelector = value
        End Set
    End Property
    Private _ShowOUSelector As Boolean
    Public Property ShowOUSelector() As Boolean
        Get
            Return _ShowOUSelector
        End Get
        Set(ByVal value As Boolean)
            _ShowOUSelector = value
        End Set
    End Property

    Private _chkResetOofRules As Boolean
    Public Property chkResetOofRules() As Boolean
        Get
            Return _chkResetOofRules
        End Get
        Set(ByVal value As Boolean)
            _chkResetOofRules = value
        End Set
    End Property

    Private _LowerCaseMail As Boolean = False
    Public Property LowerCaseMail() As Boolean
        Get
            Return _LowerCaseMail
        End Get
        Set(ByVal value As Boolean)
            _LowerCaseMail = value
        End Set
    End Property

    Private _UseHTMFormat As Boolean
    Public Property UseHTMFormat() As Boolean
        Get
            Return _UseHTMFormat
        End Get
        Set(ByVal value As Boolean)
            _UseHTMFormat = value
        End Set
    End Property

    Private _FontFace As String
    Public Property FontFace() As String
        Get
            Return _FontFace
        End Get
        Set(ByVal value As String)
            _FontFace = value
        End Set
    End Property

    Private _FontSize As String
    Public Property FontSize() As String
        Get
            Return _FontSize
        End Get
        Set(ByVal value As String)
            _FontSize = value
        End Set
    End Property
    Private _allowTimeline As Boolean
    Public Property AllowTimeLine() As Boolean
        Get
            Return _allowTimeline
        End Get
        Set(ByVal value As Boolean)
            _allowTimeline = value
        End Set
    End Property

    Private _chkForceIntExtAtreset As Boolean
    Public Property chkForceIntExtAtreset() As Boolean
        Get
            Return _chkForceIntExtAtreset
        End Get
        Set(ByVal value As Boolean)
            _chkForceIntExtAtreset = value
        End Set
    End Property

    Private _SubjectOnlyFromList As Boolean
    Public Property SubjectOnlyFromList() As Boolean
        Get
            Return _SubjectOnlyFromList
        End Get
        Set(ByVal value As Boolean)
            _SubjectOnlyFromList = value
        End Set
    End Property

    Private _ResetAccount As String
    Public Property ResetAccount() As String
        Get
            Return _ResetAccount
        End Get
        Set(ByVal value As String)
            _ResetAccount = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by _ExchangeServerVersion, although the property is named ExchangeSrvVersion.
    ''' </summary>
    Private _ExchangeServerVersion As String
    Public Property ExchangeSrvVersion() As String
        Get
            Return _ExchangeServerVersion
        End Get
        Set(ByVal value As String)
            _ExchangeServerVersion = value
        End Set
    End Property
    Private _ResetOnResetAccount As Boolean
    Public Property ResetOnResetAccount() As Boolean
        Get
            Return _ResetOnResetAccount
        End Get
        Set(ByVal value As Boolean)
            _ResetOnResetAccount = value
        End Set
    End Property

    Private _SaveOOFState As Boolean
    Public Property SaveOOFState() As Boolean
        Get
            Return _SaveOOFState
        End Get
        Set(ByVal value As Boolean)
            _SaveOOFState = value
        End Set
    End Property

    Private _hideUserPreview As Boolean
    Public Property HideUserPreview() As Boolean
        Get
            Return _hideUserPreview
        End Get
        Set(ByVal value As Boolean)
            _hideUserPreview = value
        End Set
    End Property

    Private _TemplateDir As String
    Public Property TemplateDir() As String
        Get
            Return _TemplateDir
        End Get
        Set(ByVal value As String)
            _TemplateDir = value
        End Set
    End Property

    Private _MailLogsOverMail As Boolean
    Public Property MailLogsOverMail() As Boolean
        Get
            Return _MailLogsOverMail
        End Get
        Set(ByVal value As Boolean)
            _MailLogsOverMail = value
        End Set
    End Property

    Private _MailServer As String
    Public Property MailServer() As String
        Get
            Return _MailServer
        End Get
        Set(ByVal value As String)
            _MailServer = value
        End Set
    End Property

    Private _MailUser As String
    Public Property MailUser() As String
        Get
            Return _MailUser
        End Get
        Set(ByVal value As String)
            _MailUser = value
        End Set
    End Property

    Private _MailPass As String
    Public Property MailPass() As String
        Get
            Return _MailPass
        End Get
        Set(ByVal value As String)
            _MailPass = value
        End Set
    End Property

    Private _MailTo As String
    Public Property MailTo() As String
        Get
            Return _MailTo
        End Get
        Set(ByVal value As String)
            _MailTo = value
        End Set
    End Property

    Private _MailFrom As String
    Public Property MailFrom() As String
        Get
            Return _MailFrom
        End Get
        Set(ByVal value As String)
            _MailFrom = value
        End Set
    End Property

    Private _MailSubject As String
    Public Property MailSubject() As String
        Get
            Return _MailSubject
        End Get
        Set(ByVal value As String)
            _MailSubject = value
        End Set
    End Property


    Private _AllowScheduled As Boolean
    Public Property AllowScheduled() As Boolean
        Get
            Return _AllowScheduled
        End Get
        Set(ByVal value As Boolean)
            _AllowScheduled = value
        End Set
    End Property


    Private _AllowDateTemplate As Boolean
    Public Property AllowDateTemplate() As Boolean
        Get
            Return _AllowDateTemplate
        End Get
        Set(ByVal value As Boolean)
            _AllowDateTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' The False initializer matches both the Boolean default and the constructor's value, so all
    ''' three agree.
    ''' </summary>
    Private _PublicFolderIsRessourceMailbox As Boolean = False
    Public Property PublicFolderIsRessourceMailbox() As Boolean
        Get
            Return _PublicFolderIsRessourceMailbox
        End Get
        Set(ByVal value As Boolean)
            _PublicFolderIsRessourceMailbox = value
        End Set
    End Property


    Private _xtensionAttribut As String
    Public Property xtensionAttribut() As String
        Get
            Return _xtensionAttribut
        End Get
        Set(ByVal value As String)
            _xtensionAttribut = value
        End Set
    End Property


    ''' <summary>
    ''' Not set in the constructor, so it reads Nothing until a list is assigned. The getter returns
    ''' that list itself, not a copy.
    ''' </summary>
    Private _GroupInfoList As List(Of GroupInfo)
    Public Property GroupInfoList() As List(Of GroupInfo)
        Get
            Return _GroupInfoList
        End Get
        Set(ByVal value As List(Of GroupInfo))
            _GroupInfoList = value
        End Set
    End Property

    ''' <summary>
    ''' Also Nothing after construction. Each UsersTableReader added to the list starts with empty
    ''' strings and False flags.
    ''' </summary>
    Private _UsersTable As List(Of UsersTableReader)
    Public Property UsersTable() As List(Of UsersTableReader)
        Get
            Return _UsersTable
        End Get
        Set(ByVal value As List(Of UsersTableReader))
            _UsersTable = value
        End Set
    End Property

#End Region

End Class
#End Region
