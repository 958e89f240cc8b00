''' <summary>
''' Holds forwarding settings as mutable state: an alternate recipient plus two independent flags.
''' Forwarding counts as enabled only according to whether a recipient is set.
''' </summary>
Public Class ForwardInfo
    Private _altRecipient As String = String.Empty
    Private _deliverAndRedirect As Boolean = False
    Private _infoOnly As Boolean = False

    Public ReadOnly Property Enabled() As Boolean
        Get
            ' The flags play no part here. The field starts empty, so a new instance is disabled,
            ' and setting Nothing or an empty string disables it again.
            Return Not String.IsNullOrEmpty(AltRecipient)
        End Get
    End Property

    Public Property AltRecipient() As String
        Get
            Return _altRecipient
        End Get
        Set(ByVal Value As String)
            _altRecipient = Value
        End Set
    End Property

    Public Property DeliverAndRedirect() As Boolean
        Get
            Return _deliverAndRedirect
        End Get
        Set(ByVal Value As Boolean)
            _deliverAndRedirect = Value
        End Set
    End Property

    Public Property InfoOnly() As Boolean
        Get
            Return _infoOnly
        End Get
        Set(ByVal Value As Boolean)
            _infoOnly = Value
        End Set
    End Property
End Class
