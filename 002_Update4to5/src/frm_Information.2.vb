''' <summary>
''' Shows three status lines in labels; setting any index through the default property stores the
''' text and refreshes all three labels together.
''' </summary>
Public Class frm_Information
    ''' <summary>
    ''' Upper bound 2 allows indices 0 to 2, so other indices throw before any label changes.
    ''' </summary>
    Private _StatusInfo(2) As String

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
    End Sub

    Default Public Property StatusInfo(ByVal line As Integer) As String
        Get
            Return _StatusInfo(line)
        End Get
        Set(ByVal Value As String)
            _StatusInfo(line) = Value
            ChangeStatusText()
        End Set
    End Property

    Sub ChangeStatusText()
        Try
            ' Off the UI thread, Invoke re-enters this method on the UI thread and waits for it to
            ' finish, and errors on either path are swallowed.
            If Me.InvokeRequired Then
                Dim method As New MethodInvoker(AddressOf ChangeStatusText)
                Me.Invoke(method)
            Else
                lblVersionInfo.Text = _StatusInfo(0)
                lblUserInfo.Text = _StatusInfo(1)
                lblStatusInfo.Text = _StatusInfo(2)
            End If
        Catch ex As Exception
            'ignore errors during update
        End Try

    End Sub


End Class
