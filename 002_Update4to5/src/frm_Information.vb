''' <summary>
''' Status window with three text lines (version, user and status) kept in a three-slot array
''' indexed 0 to 2. Assigning through the default indexer stores the text and refreshes all three
''' labels.
''' </summary>
Public Class frm_Information
    Inherits System.Windows.Forms.Form

    Private _StatusInfo(2) As String

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        Control.CheckForIllegalCrossThreadCalls = False

    End Sub

    Default Public Property StatusInfo(ByVal line As Integer) As String
        Get
            StatusInfo = _StatusInfo(line)
        End Get
        Set(ByVal Value As String)
            ' An index outside 0 to 2 throws here before any label changes.
            _StatusInfo(line) = Value
            ChangeStatusText()
        End Set
    End Property

    Public Sub ChangeStatusText()

        Try

            If Me.InvokeRequired Then
                ' Re-runs itself on the UI thread, so the labels are written only on the thread
                ' that owns them.
                Me.Invoke(New MethodInvoker(AddressOf ChangeStatusText))
                Exit Sub
            End If

            lblVersionInfo.Text = _StatusInfo(0)
            lblUserInfo.Text = _StatusInfo(1)
            lblStatusInfo.Text = _StatusInfo(2)

        Catch ex As Exception

        End Try

    End Sub

End Class
