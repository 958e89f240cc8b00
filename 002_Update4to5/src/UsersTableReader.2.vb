''' <summary>
''' Holds one row of per-user options (id, name, language, three display flags and a group filter)
''' as plain read/write values. Settings.UsersTable keeps a list of these rows.
''' </summary>
Public Class UsersTableReader

#Region " Properties "


    ''' <summary>
    ''' Every string field starts as String.Empty, so a new row reads Nothing for them only if a
    ''' setter assigns it.
    ''' </summary>
    Dim _Usr_id As String = String.Empty
    Dim _Username As String = String.Empty
    Dim _Language As String = String.Empty
    ''' <summary>
    ''' The three Boolean flags have no initializer and start False, so an unfilled row has all
    ''' three options off.
    ''' </summary>
    Dim _ShowForwardPanel As Boolean
    Dim _ShowDateButton As Boolean
    Dim _ShowHideGrpMnu As Boolean
    Dim _ShowOnlyThisGrp As String = String.Empty


    Public Property Usr_id() As String
        Get
            Return Me._Usr_id
        End Get
        Set(ByVal value As String)
            Me._Usr_id = value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return Me._Username
        End Get
        Set(ByVal value As String)
            Me._Username = value
        End Set
    End Property


    Public Property Language() As String
        Get
            Return Me._Language
        End Get
        Set(ByVal value As String)
            Me._Language = value
        End Set
    End Property

    Public Property ShowForwardPanel() As Boolean
        Get
            Return Me._ShowForwardPanel
        End Get
        Set(ByVal value As Boolean)
            Me._ShowForwardPanel = value
        End Set
    End Property
    Public Property ShowDateButton() As Boolean
        Get
            Return Me._ShowDateButton
        End Get
        Set(ByVal value As Boolean)
            Me._ShowDateButton = value
        End Set
    End Property
    Public Property ShowHideGrpMnu() As Boolean
        Get
            Return Me._ShowHideGrpMnu
        End Get
        Set(ByVal value As Boolean)
            Me._ShowHideGrpMnu = value
        End Set
    End Property


    ''' <summary>
    ''' The text is not checked against any group list here, and it starts empty.
    ''' </summary>
    Public Property ShowOnlyThisGrp() As String
        Get
            Return Me._ShowOnlyThisGrp
        End Get
        Set(ByVal value As String)
            Me._ShowOnlyThisGrp = value
        End Set
    End Property
#End Region


End Class
