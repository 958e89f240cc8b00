''' <summary>
''' Wait dialog that shows a spinner and a status label. Load turns off cross-thread call checks, so
''' callers on other threads can change the text through UpdateLBL, which then pumps pending
''' messages.
''' </summary>
Public Class frmwait

    Private Sub frmwait_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Control.CheckForIllegalCrossThreadCalls = False

        Me.Text = ReturnLanguageString("WaitMessageHeader")

        Call StartProcess(lbProcess.Text)
    End Sub

    Public Sub StartProcess(ByVal description As String)
        lbProcess.Text = description
        LoadingCircle1.Active = True
        LoadingCircle1.Visible = True
        processPanel.Visible = True
    End Sub

    Public Sub UpdateLBL(ByVal description As String)
        lbProcess.Text = description
        Application.DoEvents()
    End Sub

    Public Overloads Sub Close()

        MyBase.Close()

    End Sub

End Class
