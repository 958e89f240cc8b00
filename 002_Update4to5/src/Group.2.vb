''' <summary>
''' Holds one group's directory data (name, description, distinguished name, visibility flags, an
''' extra string and a user list), and ToString gives the name. Assigning a Group copies its fields,
''' but the user list is an ArrayList reference, so every copy shares one list.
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

    Private _xDataX As String
    ''' <summary>
    ''' Only this constructor creates the user list. It leaves DistinguishedName as Nothing and
    ''' HideFromAddressLists as False, and a Group made with New Group() has Users as Nothing.
    ''' </summary>
    Sub New(ByVal name As String)
        _name = name
        _description = String.Empty
        _hidden = False
        _xDataX = String.Empty
        _users = New ArrayList
    End Sub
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
    ''' <summary>
    ''' Being read-only stops only the list from being replaced, so callers add and remove users
    ''' through the returned reference.
    ''' </summary>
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
