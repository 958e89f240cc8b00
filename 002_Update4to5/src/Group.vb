''' <summary>
''' Carries one directory group's data as a value type: a name, a description, a distinguished name,
''' two hiding flags and an untyped list of users. The Sub New(name) constructor sets the name, sets
''' the description and xDataX to empty strings, sets Hidden to False and creates the users list,
''' while DistinguishedName stays Nothing and HideFromAddressLists stays False. A Group made with
''' the default structure constructor has no list, so Users returns Nothing. Copying a Group copies
''' its fields, but both copies share one ArrayList, so users added through either copy show in
''' both. ToString returns Name.
''' </summary>
Public Structure Group

    Private _distinguishedName As String
    Public Property DistinguishedName() As String
        Get
            Return _distinguishedName
        End Get
        Set(ByVal value As String)
            _distinguishedName = value
        End Set
    End Property

    Public Sub New(ByVal name As String)
        _name = name
        _description = String.Empty
        _hidden = False
        _xDataX = String.Empty

        _users = New ArrayList()
    End Sub
    Private _xDataX As String
    Public Property xDataX() As String
        Get
            Return _xDataX
        End Get
        Set(ByVal value As String)
            _xDataX = value
        End Set
    End Property

    Private _name As String
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Private _description As String
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Private _hidden As Boolean
    Public Property Hidden() As Boolean
        Get
            Return _hidden
        End Get
        Set(ByVal value As Boolean)
            _hidden = value
        End Set
    End Property

    Private _users As ArrayList
    Public ReadOnly Property Users() As ArrayList
        Get
            Return _users
        End Get
    End Property

    Private _HideFromAddressLists As Boolean
    Public Property HideFromAddressLists() As Boolean
        Get
            Return _HideFromAddressLists
        End Get
        Set(ByVal value As Boolean)
            _HideFromAddressLists = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return _name
    End Function
End Structure
