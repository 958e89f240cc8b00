''' <summary>
''' Wait dialog showing a spinning indicator and a status caption that callers change through
''' UpdateLBL and dismiss with Close.
''' </summary>
Public Class frmwait

    Private Sub frmwait_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Lets other threads set the caption without throwing a cross-thread exception.
        CheckForIllegalCrossThreadCalls = False
        Me.Text = ReturnLanguageString("WaitMessageHeader")
        StartProcess(lbProcess.Text)
    End Sub

    Public Sub StartProcess(ByVal description As String)
        lbProcess.Text = description
        LoadingCircle1.Active = True
        LoadingCircle1.Visible = True
        processPanel.Visible = True
    End Sub

    Public Sub UpdateLBL(ByVal description As String)
        lbProcess.Text = description
        ' Pumps pending messages so the new caption paints while the caller's thread stays busy.
        Application.DoEvents()
    End Sub

    Public Sub Close()
        MyBase.Close()
    End Sub


End Class
