''' <summary>
''' Holds mail-forwarding settings: an alternate recipient and two flags, DeliverAndRedirect and
''' InfoOnly, each stored and returned exactly as set, with no checks. Enabled is not stored but
''' worked out on each read: it is True only when AltRecipient is neither Nothing nor empty, so
''' clearing the recipient turns forwarding off whatever the flags say.
''' </summary>
Public Class ForwardInfo
    Private _altRecipient As String = String.Empty
    Private _deliverAndRedirect As Boolean = False
    Private _infoOnly As Boolean = False
    Public ReadOnly Property Enabled() As Boolean
        Get
            Return Not String.IsNullOrEmpty(AltRecipient)
        End Get
    End Property
    Public Property AltRecipient() As String
        Get
            Return _altRecipient
        End Get
        Set(ByVal value As String)
            _altRecipient = value
        End Set
    End Property
    Public Property DeliverAndRedirect() As Boolean
        Get
            Return _deliverAndRedirect
        End Get
        Set(ByVal value As Boolean)
            _deliverAndRedirect = value
        End Set
    End Property
    Public Property InfoOnly() As Boolean
        Get
            Return _infoOnly
        End Get
        Set(ByVal value As Boolean)
            _infoOnly = value
        End Set
    End Property
End Class
