''' <summary>
''' Holds one row of user settings: an id, a name, a language, three Boolean display switches and a
''' group name, each behind a read/write property with a private field. The string fields start as
''' empty strings, so a fresh instance returns no Nothing unless a caller assigns one. The Boolean
''' switches start False until set.
''' </summary>
Public Class UsersTableReader


    Private _Usr_id As String = String.Empty

    Private _Username As String = String.Empty

    Private _Language As String = String.Empty

    Private _ShowForwardPanel As Boolean

    Private _ShowDateButton As Boolean

    Private _ShowHideGrpMnu As Boolean

    Private _ShowOnlyThisGrp As String = String.Empty


    ''' <summary>
    ''' Setters store whatever value is passed, including Nothing, with no checking.
    ''' </summary>
    Public Property Usr_id() As String
        Get
            Return _Usr_id
        End Get
        Set(ByVal Value As String)
            _Usr_id = Value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return _Username
        End Get
        Set(ByVal Value As String)
            _Username = Value
        End Set
    End Property

    Public Property Language() As String
        Get
            Return _Language
        End Get
        Set(ByVal Value As String)
            _Language = Value
        End Set
    End Property

    Public Property ShowForwardPanel() As Boolean
        Get
            Return _ShowForwardPanel
        End Get
        Set(ByVal Value As Boolean)
            _ShowForwardPanel = Value
        End Set
    End Property

    Public Property ShowDateButton() As Boolean
        Get
            Return _ShowDateButton
        End Get
        Set(ByVal Value As Boolean)
            _ShowDateButton = Value
        End Set
    End Property


    Public Property ShowHideGrpMnu() As Boolean
        Get
            Return _ShowHideGrpMnu
        End Get
        Set(ByVal Value As Boolean)
            _ShowHideGrpMnu = Value
        End Set
    End Property


    Public Property ShowOnlyThisGrp() As String
        Get
            Return _ShowOnlyThisGrp
        End Get
        Set(ByVal Value As String)
            _ShowOnlyThisGrp = Value
        End Set
    End Property

End Class
