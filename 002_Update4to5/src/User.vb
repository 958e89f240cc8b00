''' <summary>
''' Holds one directory user's attributes, out-of-office data and forwarding details as plain
''' read/write values for other code to fill and read. The constructor takes the login and sets most
''' string fields, both xData arrays and the SID to empty strings, leaving a few fields at Nothing
''' or their type defaults. Equals compares only ObjectSid, while ToString shows the display name.
''' CanChangeForwarding is the one computed member, and it reads the shared cSettings to choose
''' which xData slot to test.
''' </summary>
Public Class User

#Region " Properties "

    ''' <summary>
    ''' Holds the OutOfOffice object from the Exchange library by reference. The constructor leaves
    ''' it Nothing, so reading its members before one is assigned throws NullReferenceException.
    ''' </summary>
    Private _oofSettings As Independentsoft.Exchange.OutOfOffice

    ''' <summary>
    ''' Not initialized in the constructor, so PublicDelegates returns Nothing until a list is
    ''' assigned. The getter hands out the stored list itself.
    ''' </summary>
    Private _publicDelegates As List(Of String)

    Public Property OofSettings() As Independentsoft.Exchange.OutOfOffice
        Get
            Return _oofSettings
        End Get
        Set(ByVal value As Independentsoft.Exchange.OutOfOffice)
            _oofSettings = value
        End Set
    End Property
    Public Property PublicDelegates() As List(Of String)
        Get
            Return _publicDelegates
        End Get
        Set(ByVal value As List(Of String))
            _publicDelegates = value
        End Set
    End Property


    Private _objectSid As String
    Public Property ObjectSid() As String
        Get
            Return _objectSid
        End Get
        Set(ByVal value As String)
            _objectSid = value
        End Set
    End Property

    Private _ExchangeID As String
    Public Property ExchangeID() As String
        Get
            Return _ExchangeID
        End Get
        Set(ByVal value As String)
            _ExchangeID = value
        End Set
    End Property

    Private _givenname As String
    Public Property givenName() As String
        Get
            Return _givenname
        End Get
        Set(ByVal value As String)
            _givenname = value
        End Set
    End Property
    Private _sn As String
    Public Property sn() As String
        Get
            Return _sn
        End Get
        Set(ByVal value As String)
            _sn = value
        End Set
    End Property
    ''' <summary>
    ''' _initials is one of the few strings the constructor skips, so initials reads Nothing, not an
    ''' empty string, until it is set.
    ''' </summary>
    Private _initials As String
    Public Property initials() As String
        Get
            Return _initials
        End Get
        Set(ByVal value As String)
            _initials = value
        End Set
    End Property

    ''' <summary>
    ''' Set from the constructor argument and stored as given, even when that argument is Nothing or
    ''' empty.
    ''' </summary>
    Private _login As String
    Public Property Login() As String
        Get
            Return _login
        End Get
        Set(ByVal value As String)
            _login = value
        End Set
    End Property

    Private _mail As String
    Public Property Mail() As String
        Get
            Return _mail
        End Get
        Set(ByVal value As String)
            _mail = value
        End Set
    End Property

    Private _mailnick As String
    Public Property MailNickName() As String
        Get
            Return Me._mailnick
        End Get
        Set(ByVal value As String)
            Me._mailnick = value
        End Set
    End Property
    Private _displayName As String
    Public Property DisplayName() As String
        Get
            Return Me._displayName
        End Get
        Set(ByVal value As String)
            Me._displayName = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor also skips this field, so OurDisplayName starts as Nothing while DisplayName
    ''' starts empty. ToString uses only DisplayName.
    ''' </summary>
    Private _OurDisplayName As String
    Public Property OurDisplayName() As String
        Get
            Return Me._OurDisplayName
        End Get
        Set(ByVal value As String)
            Me._OurDisplayName = value
        End Set
    End Property


    ''' <summary>
    ''' Starts as Nothing. The getter returns the array itself, so changing an element through it
    ''' changes the array this user stores.
    ''' </summary>
    Private _memberOf As String()
    Public Property MemberOf() As String()
        Get
            Return Me._memberOf
        End Get
        Set(ByVal value As String())
            Me._memberOf = value
        End Set
    End Property

    Private _distinguishedName As String
    Public Property DistinguishedName() As String
        Get
            Return Me._distinguishedName
        End Get
        Set(ByVal value As String)
            Me._distinguishedName = value
        End Set
    End Property

    Private _altRecipient As String
    Public Property AltRecipient() As String
        Get
            Return Me._altRecipient
        End Get
        Set(ByVal value As String)
            Me._altRecipient = value
        End Set
    End Property


    ''' <summary>
    ''' HideFromAddressLists and DeliverAndRedirect are not set in the constructor, so they start
    ''' False by the Boolean default. fwdInfoOnly is given that same value explicitly.
    ''' </summary>
    Private _HideFromAddressLists As Boolean
    Public Property HideFromAddressLists() As Boolean
        Get
            Return Me._HideFromAddressLists
        End Get
        Set(ByVal value As Boolean)
            Me._HideFromAddressLists = value
        End Set
    End Property


    Private _deliverAndRedirect As Boolean
    Public Property DeliverAndRedirect() As Boolean
        Get
            Return Me._deliverAndRedirect
        End Get
        Set(ByVal value As Boolean)
            Me._deliverAndRedirect = value
        End Set
    End Property

    Private _fwdInfoOnly As Boolean
    Public Property fwdInfoOnly() As Boolean
        Get
            Return Me._fwdInfoOnly
        End Get
        Set(ByVal value As Boolean)
            Me._fwdInfoOnly = value
        End Set
    End Property

    ''' <summary>
    ''' The four oof values are held as text and never parsed or checked here, so their format is
    ''' whatever the caller wrote. All four start empty.
    ''' </summary>
    Private _oofFrom As String
    Public Property oofFrom() As String
        Get
            Return Me._oofFrom
        End Get
        Set(ByVal value As String)
            Me._oofFrom = value
        End Set
    End Property

    Private _oofTo As String
    Public Property oofTo() As String
        Get
            Return Me._oofTo
        End Get
        Set(ByVal value As String)
            Me._oofTo = value
        End Set
    End Property

    Private _oofAt As String
    Public Property oofAt() As String
        Get
            Return Me._oofAt
        End Get
        Set(ByVal value As String)
            Me._oofAt = value
        End Set
    End Property

    Private _oofBack As String
    Public Property oofBack() As String
        Get
            Return Me._oofBack
        End Get
        Set(ByVal value As String)
            Me._oofBack = value
        End Set
    End Property

    Private _altRecipientmail As String
    Public Property AltRecipientmail() As String
        Get
            Return Me._altRecipientmail
        End Get
        Set(ByVal value As String)
            Me._altRecipientmail = value
        End Set
    End Property

    Private _altRecipienttelephoneNumber As String
    Public Property AltRecipienttelephoneNumber() As String
        Get
            Return Me._altRecipienttelephoneNumber
        End Get
        Set(ByVal value As String)
            Me._altRecipienttelephoneNumber = value
        End Set
    End Property

    ''' <summary>
    ''' _altRecipientmobile and _AltRecipienthomePhone are the two alternate-recipient strings the
    ''' constructor leaves out. They read Nothing, while the other alt fields read empty.
    ''' </summary>
    Private _altRecipientmobile As String
    Public Property AltRecipientMobile() As String
        Get
            Return Me._altRecipientmobile
        End Get
        Set(ByVal value As String)
            Me._altRecipientmobile = value
        End Set
    End Property

    Private _altRecipientfacsimileTelephoneNumber As String
    Public Property AltRecipientfacsimileTelephoneNumber() As String
        Get
            Return Me._altRecipientfacsimileTelephoneNumber
        End Get
        Set(ByVal value As String)
            Me._altRecipientfacsimileTelephoneNumber = value
        End Set
    End Property

    Private _AltRecipienthomePhone As String
    Public Property AltRecipienthomePhone() As String
        Get
            Return Me._AltRecipienthomePhone
        End Get
        Set(ByVal value As String)
            Me._AltRecipienthomePhone = value
        End Set
    End Property

    Private _altgivenname As String
    Public Property altgivenName() As String
        Get
            Return Me._altgivenname
        End Get
        Set(ByVal value As String)
            Me._altgivenname = value
        End Set
    End Property

    Private _alttitle As String
    Public Property altTitle() As String
        Get
            Return Me._alttitle
        End Get
        Set(ByVal value As String)
            Me._alttitle = value
        End Set
    End Property

    Private _altdisplayname As String
    Public Property altDisplayname() As String
        Get
            Return Me._altdisplayname
        End Get
        Set(ByVal value As String)
            Me._altdisplayname = value
        End Set
    End Property

    Private _altsn As String
    Public Property altsn() As String
        Get
            Return Me._altsn
        End Get
        Set(ByVal value As String)
            Me._altsn = value
        End Set
    End Property

    ''' <summary>
    ''' New String(14) makes 15 slots, indices 0 to 14, one fewer than xData. An index outside that
    ''' range throws IndexOutOfRangeException.
    ''' </summary>
    Private _altxData As String() = New String(14) {}
    ''' <summary>
    ''' Because this is the Default property, indexing the object itself, as in user(3), reads or
    ''' writes this array, not xData.
    ''' </summary>
    Default Public Property altxData(ByVal i As Integer) As String
        Get
            Return _altxData(i)
        End Get
        Set(ByVal value As String)
            _altxData(i) = value
        End Set
    End Property

    ''' <summary>
    ''' New String(15) makes 16 slots, indices 0 to 15. That is the range Settings.xtensionAttribut
    ''' has to convert to for CanChangeForwarding to work.
    ''' </summary>
    Private _xData As String() = New String(15) {}
    Public Property xData(ByVal i As Integer) As String
        Get
            Return _xData(i)
        End Get
        Set(ByVal value As String)
            _xData(i) = value
        End Set
    End Property
    ''' <summary>
    ''' Converts cSettings.xtensionAttribut with CInt and compares that xData slot with x, ignoring
    ''' case, so it returns False only for x or X. With the default 15, a slot holding X gives
    ''' False, while the empty string from the constructor gives True. Nothing also gives True,
    ''' because String.Compare ranks it below any string. Text that CInt cannot convert throws
    ''' InvalidCastException, and a number outside 0 to 15 throws IndexOutOfRangeException.
    ''' </summary>
    Public ReadOnly Property CanChangeForwarding() As Boolean
        Get
            Return String.Compare(xData(CInt(cSettings.xtensionAttribut)), "x", True) <> 0
        End Get
    End Property

    Private _description As String
    Public Property Description() As String
        Get
            Return Me._description
        End Get
        Set(ByVal value As String)
            Me._description = value
        End Set
    End Property

    Private _telephoneNumber As String
    Public Property TelephoneNumber() As String
        Get
            Return Me._telephoneNumber
        End Get
        Set(ByVal value As String)
            Me._telephoneNumber = value
        End Set
    End Property

    Private _facsimileTelephoneNumber As String
    Public Property FacsimileTelephoneNumber() As String
        Get
            Return Me._facsimileTelephoneNumber
        End Get
        Set(ByVal value As String)
            Me._facsimileTelephoneNumber = value
        End Set
    End Property

    Private _PhysicalDeliveryOfficeName As String
    Public Property PhysicalDeliveryOfficeName() As String
        Get
            Return Me._PhysicalDeliveryOfficeName
        End Get
        Set(ByVal value As String)
            Me._PhysicalDeliveryOfficeName = value
        End Set
    End Property

    Private _otherTelephone As String
    Public Property otherTelephone() As String
        Get
            Return Me._otherTelephone
        End Get
        Set(ByVal value As String)
            Me._otherTelephone = value
        End Set
    End Property

    Private _wWWHomepage As String
    Public Property wWWHomepage() As String
        Get
            Return Me._wWWHomepage
        End Get
        Set(ByVal value As String)
            Me._wWWHomepage = value
        End Set
    End Property

    Private _url As String
    Public Property url() As String
        Get
            Return Me._url
        End Get
        Set(ByVal value As String)
            Me._url = value
        End Set
    End Property

    Private _streetAdress As String
    Public Property streetAdress() As String
        Get
            Return Me._streetAdress
        End Get
        Set(ByVal value As String)
            Me._streetAdress = value
        End Set
    End Property

    Private _postOfficeBox As String
    Public Property postOfficeBox() As String
        Get
            Return Me._postOfficeBox
        End Get
        Set(ByVal value As String)
            Me._postOfficeBox = value
        End Set
    End Property

    Private _l As String
    Public Property l() As String
        Get
            Return Me._l
        End Get
        Set(ByVal value As String)
            Me._l = value
        End Set
    End Property

    Private _st As String
    Public Property st() As String
        Get
            Return Me._st
        End Get
        Set(ByVal value As String)
            Me._st = value
        End Set
    End Property

    Private _postalCode As String
    Public Property postalCode() As String
        Get
            Return Me._postalCode
        End Get
        Set(ByVal value As String)
            Me._postalCode = value
        End Set
    End Property

    Private _CO As String
    Public Property CO() As String
        Get
            Return Me._CO
        End Get
        Set(ByVal value As String)
            Me._CO = value
        End Set
    End Property

    Private _UserPrincipalName As String
    Public Property UserPrincipalName() As String
        Get
            Return Me._UserPrincipalName
        End Get
        Set(ByVal value As String)
            Me._UserPrincipalName = value
        End Set
    End Property

    Private _personalTitle As String
    Public Property personalTitle() As String
        Get
            Return Me._personalTitle
        End Get
        Set(ByVal value As String)
            Me._personalTitle = value
        End Set
    End Property

    Private _personalInfo As String
    Public Property personalInfo() As String
        Get
            Return Me._personalInfo
        End Get
        Set(ByVal value As String)
            Me._personalInfo = value
        End Set
    End Property

    Private _extensionName As String
    Public Property extensionName() As String
        Get
            Return Me._extensionName
        End Get
        Set(ByVal value As String)
            Me._extensionName = value
        End Set
    End Property

    Private _info As String
    Public Property info() As String
        Get
            Return Me._info
        End Get
        Set(ByVal value As String)
            Me._info = value
        End Set
    End Property

    Private _title As String
    Public Property title() As String
        Get
            Return Me._title
        End Get
        Set(ByVal value As String)
            Me._title = value
        End Set
    End Property

    Private _department As String
    Public Property department() As String
        Get
            Return Me._department
        End Get
        Set(ByVal value As String)
            Me._department = value
        End Set
    End Property

    Private _company As String
    Public Property company() As String
        Get
            Return Me._company
        End Get
        Set(ByVal value As String)
            Me._company = value
        End Set
    End Property

    Private _manager As String
    Public Property manager() As String
        Get
            Return Me._manager
        End Get
        Set(ByVal value As String)
            Me._manager = value
        End Set
    End Property

    Private _cn As String
    Public Property cn() As String
        Get
            Return Me._cn
        End Get
        Set(ByVal value As String)
            Me._cn = value
        End Set
    End Property

    Private _logonWorkstations As String
    Public Property logonWorkstations() As String
        Get
            Return Me._logonWorkstations
        End Get
        Set(ByVal value As String)
            Me._logonWorkstations = value
        End Set
    End Property

    Private _profilePath As String
    Public Property profilePath() As String
        Get
            Return Me._profilePath
        End Get
        Set(ByVal value As String)
            Me._profilePath = value
        End Set
    End Property

    Private _scriptPath As String
    Public Property scriptPath() As String
        Get
            Return Me._scriptPath
        End Get
        Set(ByVal value As String)
            Me._scriptPath = value
        End Set
    End Property

    Private _homeDirectory As String
    Public Property homeDirectory() As String
        Get
            Return Me._homeDirectory
        End Get
        Set(ByVal value As String)
            Me._homeDirectory = value
        End Set
    End Property

    Private _homeDrive As String
    Public Property homeDrive() As String
        Get
            Return Me._homeDrive
        End Get
        Set(ByVal value As String)
            Me._homeDrive = value
        End Set
    End Property

    Private _homePhone As String
    Public Property homePhone() As String
        Get
            Return Me._homePhone
        End Get
        Set(ByVal value As String)
            Me._homePhone = value
        End Set
    End Property

    Private _otherHomePhone As String
    Public Property otherHomePhone() As String
        Get
            Return Me._otherHomePhone
        End Get
        Set(ByVal value As String)
            Me._otherHomePhone = value
        End Set
    End Property

    Private _pager As String
    Public Property pager() As String
        Get
            Return Me._pager
        End Get
        Set(ByVal value As String)
            Me._pager = value
        End Set
    End Property

    Private _otherPager As String
    Public Property otherPager() As String
        Get
            Return Me._otherPager
        End Get
        Set(ByVal value As String)
            Me._otherPager = value
        End Set
    End Property

    Private _mobile As String
    Public Property mobile() As String
        Get
            Return Me._mobile
        End Get
        Set(ByVal value As String)
            Me._mobile = value
        End Set
    End Property

    Private _otherMobile As String
    Public Property otherMobile() As String
        Get
            Return Me._otherMobile
        End Get
        Set(ByVal value As String)
            Me._otherMobile = value
        End Set
    End Property

    Private _otherFacsimileTelephoneNumber As String
    Public Property otherFacsimileTelephoneNumber() As String
        Get
            Return Me._otherFacsimileTelephoneNumber
        End Get
        Set(ByVal value As String)
            Me._otherFacsimileTelephoneNumber = value
        End Set
    End Property

    Private _ipPhone As String
    Public Property ipPhone() As String
        Get
            Return Me._ipPhone
        End Get
        Set(ByVal value As String)
            Me._ipPhone = value
        End Set
    End Property

    Private _otherIpPhone As String
    Public Property otherIpPhone() As String
        Get
            Return Me._otherIpPhone
        End Get
        Set(ByVal value As String)
            Me._otherIpPhone = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor never sets these, so whenCreated and whenChanged read DateTime.MinValue
    ''' until they are assigned.
    ''' </summary>
    Private _whenCreated As DateTime
    Private _whenChanged As DateTime
#End Region

    ''' <summary>
    ''' Fills most string fields with String.Empty, so readers can call string methods on them
    ''' without a Nothing check. The exceptions are initials, OurDisplayName, AltRecipientMobile and
    ''' AltRecipienthomePhone, plus the members that are not strings.
    ''' </summary>
    Public Sub New(ByVal login As String)
        _login = login
        Me._ExchangeID = String.Empty
        Me._displayName = String.Empty
        Me._mailnick = String.Empty
        Me._mail = String.Empty

        Me._oofFrom = String.Empty
        Me._oofTo = String.Empty
        Me._oofAt = String.Empty
        Me._oofBack = String.Empty

        Me._fwdInfoOnly = False
        Me._description = String.Empty
        Me._givenname = String.Empty
        Me._sn = String.Empty

        Me._telephoneNumber = String.Empty
        Me._facsimileTelephoneNumber = String.Empty
        Me._PhysicalDeliveryOfficeName = String.Empty
        Me._otherTelephone = String.Empty

        Me._wWWHomepage = String.Empty
        Me._url = String.Empty
        Me._streetAdress = String.Empty
        Me._postOfficeBox = String.Empty

        Me._l = String.Empty
        Me._st = String.Empty
        Me._postalCode = String.Empty
        Me._CO = String.Empty

        Me._UserPrincipalName = String.Empty
        Me._info = String.Empty
        Me._title = String.Empty
        Me._department = String.Empty

        Me._company = String.Empty
        Me._manager = String.Empty
        Me._logonWorkstations = String.Empty
        Me._profilePath = String.Empty

        Me._scriptPath = String.Empty
        Me._homeDirectory = String.Empty
        Me._homeDrive = String.Empty
        Me._homePhone = String.Empty

        Me._otherHomePhone = String.Empty
        Me._pager = String.Empty
        Me._otherPager = String.Empty
        Me._mobile = String.Empty

        Me._otherMobile = String.Empty
        Me._otherFacsimileTelephoneNumber = String.Empty
        Me._ipPhone = String.Empty
        Me._otherIpPhone = String.Empty

        Me._cn = String.Empty
        Me._distinguishedName = String.Empty
        Me._personalTitle = String.Empty
        Me._extensionName = String.Empty

        Me._personalInfo = String.Empty
        Me._altRecipient = String.Empty
        Me._altRecipientmail = String.Empty
        Me._altRecipienttelephoneNumber = String.Empty

        Me._altRecipientfacsimileTelephoneNumber = String.Empty
        Me._altgivenname = String.Empty
        Me._altsn = String.Empty
        Me._altdisplayname = String.Empty

        Me._alttitle = String.Empty
        ' The loop bounds match the array sizes: 0 to 15 for xData and 0 to 14 for altxData. If
        ' either array is widened without its loop, the extra slots stay Nothing.
        For i = 0 To 15
            _xData(i) = String.Empty
        Next
        For i = 0 To 14
            _altxData(i) = String.Empty
        Next

        _objectSid = String.Empty
    End Sub


    ''' <summary>
    ''' Returns the display name, which is String.Empty after construction, so a user never given
    ''' one prints as an empty string rather than as the type name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _displayName
    End Function

    ''' <summary>
    ''' Compares by SID only; Nothing or an object that is not a User gives False.
    ''' Two users that still hold the empty SID from the constructor count as equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As User = TryCast(obj, User)
        If other Is Nothing Then Return False
        ' The VB string = operator is case-sensitive under the default Option Compare Binary and
        ' treats Nothing and the empty string as equal, so a SID set to Nothing still matches an
        ' empty one.
        Return _objectSid = other.ObjectSid
    End Function

    Public Property whenCreated() As DateTime
        Get
            Return _whenCreated
        End Get
        Set(ByVal value As DateTime)
            _whenCreated = value
        End Set
    End Property

    Public Property whenChanged() As DateTime
        Get
            Return _whenChanged
        End Get
        Set(ByVal value As DateTime)
            _whenChanged = value
        End Set
    End Property

End Class
