''' <summary>
''' The update window: moves the version 4 settings, templates, groups and users into the
''' version 5 service mailbox and writes the version 5 configuration.
''' </summary>
Public Class frmMain

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The mailbox already in the settings fills the box; clicking Update stores the trimmed
        ' edit back.
        txtEWSMail.Text = cSettings.EWSMail
        SetLanguage()
    End Sub

    Private Sub SetLanguage()
        ' Any language starting with en gives English texts; every other value gives German.
        If INI_StartUpLanguage.ToLower.StartsWith("en", StringComparison.InvariantCultureIgnoreCase) Then
            Me.Text = "CI-OoF Update 4 -> 5"
            Me.lblEWSMail.Text = "Service mailbox:"
            Me.btnUpdate.Text = "Update"
            Me.btnInternetUpdate.Text = "Internet update"
        Else
            Me.Text = "CI-OoF Aktualisierung 4 -> 5"
            Me.lblEWSMail.Text = "Service-Postfach:"
            Me.btnUpdate.Text = "Aktualisieren"
            Me.btnInternetUpdate.Text = "Internet Update"
        End If
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        lstSteps.Items.Clear()
        cSettings.EWSMail = txtEWSMail.Text.Trim
        fWait = New frmwait
        fWait.Show()
        ' The steps run in this order on the UI thread; later ones use cWS, so when this step
        ' fails they run against whatever cWS held before.
        RunStep("Exchange", Sub() cWS = New clsWebService(cSettings.User, cSettings.Password, cSettings.Domain, False))
        RunStep("Settings", Sub() cWS.Service_Settings_Create())
        RunStep("Templates", Sub() cWS.Service_Template_Upload_All())
        RunStep("Groups", Sub()
                              ' The groups and users are kept in cSettings as well as uploaded.
                              cSettings.GroupInfoList = New xTGroups(connProvider).GetIAlltems
                              cWS.UploadGroups(cSettings.GroupInfoList)
                          End Sub)
        RunStep("Users", Sub()
                             cSettings.UsersTable = OofDb.SelectAllUsers()
                             cWS.Service_UsersTable_Create(cSettings.UsersTable)
                         End Sub)
        RunStep(IniFile, Sub() XMLWriter5(IniFile))
        ' Reached even when steps fail, since RunStep catches each exception.
        fWait.Close()
        fWait = Nothing
    End Sub

    ''' <summary>
    ''' Runs one update step while the wait window names it, and lists its outcome.
    ''' </summary>
    Private Sub RunStep(ByVal stepName As String, ByVal work As Action)
        fWait.UpdateLBL(stepName)
        ' A failing step is logged and listed but does not stop the ones after it.
        Try
            work()
            lstSteps.Items.Add(stepName & ": OK")
        Catch ex As Exception
            TraceUtils.WriteException(ex)
            lstSteps.Items.Add(stepName & ": " & ReturnLanguageString("ErrorInfo") & " - " & ex.Message)
        End Try
        ' Lets the list and the wait window repaint between steps, as the whole update blocks the
        ' UI thread.
        Application.DoEvents()
    End Sub

    Private Sub btnInternetUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInternetUpdate.Click
        ' Using disposes the dialog once ShowDialog returns.
        Using frm As New IUpdate
            frm.ShowDialog(Me)
        End Using
    End Sub

End Class
