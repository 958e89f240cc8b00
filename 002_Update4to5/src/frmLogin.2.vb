' Login dialog that fills the shared login state read elsewhere: bUsrAdmin, blnAuthenticated and
' strLoggedInUser. The name Admin is checked against the stored admin password, and any other name
' is authenticated against a directory domain. Init may be called before the form loads to prefill
' the Windows user name, and Load then applies captions for the startup language.
Imports System.DirectoryServices
Imports System.Security.Principal

Public Class frmLogin

    ''' <summary>
    ''' Set by Init so that SetLanguage does not replace the prefilled name with Admin.
    ''' </summary>
    Private blnUserNamePreset As Boolean

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Cursor.Current = Cursors.WaitCursor

        ' The comparison ignores case but does not trim, so admin or ADMIN takes this path. A name
        ' with surrounding spaces goes to directory authentication instead.
        If String.Compare(txtUserName.Text, "Admin", True) = 0 Then
            Try
                ' The password is compared untrimmed, as in the directory path below.
                If txtPassword.Text = cSettings.AdminPass Then
                    bUsrAdmin = True
                    blnAuthenticated = True
                    strLoggedInUser = txtUserName.Text.Trim
                    Me.Close()
                Else
                    bUsrAdmin = False
                    blnAuthenticated = False
                    TraceUtils.WriteLine("MBox 104")
                    MessageBox.Show(ReturnLanguageString("UsernameOrPassWrong"), ReturnLanguageString("Loginfailedheader"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ' When the form is shown with ShowDialog, setting DialogResult closes it with
                    ' Cancel. Selecting the password text lets a retry overwrite it.
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
                    txtPassword.SelectAll()
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        Else

            ' An empty OtherLoginDomain means the domain from modActiveDirectory is used.
            If OtherLoginDomain = String.Empty Then
                blnAuthenticated = AuthenticateUser(modActiveDirectory.GetDomainName, txtUserName.Text.Trim, txtPassword.Text)
            Else
                blnAuthenticated = AuthenticateUser(OtherLoginDomain, txtUserName.Text.Trim, txtPassword.Text)
            End If
            ' Directory logins never get admin rights, even when they succeed.
            bUsrAdmin = False
            Cursor.Current = Cursors.Default
            If blnAuthenticated = True Then
                strLoggedInUser = txtUserName.Text.Trim
                lblAuthenticated.Text = "True"
                Me.Close()
            Else
                TraceUtils.WriteLine("MBox 106")
                MessageBox.Show(ReturnLanguageString("UsernameOrPassWrong"), ReturnLanguageString("Loginfailedheader"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                txtPassword.SelectAll()
            End If
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Cancelling clears the shared flag, so callers see a failed login.
        blnAuthenticated = False
        Me.Close()
    End Sub

    Public Function Init() As Boolean
        ' If this runs before the form loads, the English branch of SetLanguage keeps this name.
        txtUserName.Text = Environment.UserName
        blnUserNamePreset = True
    End Function

    Private Sub frmLogin_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetLanguage()
    End Sub

    Private Sub SetLanguage()
        ' Any language starting with en gets English captions and resets the status label and
        ' default user. Every other value gets German captions and leaves the OK text, the status
        ' label and the user name unchanged.
        If modXML4.INI_StartUpLanguage.ToLower.StartsWith("en", StringComparison.InvariantCultureIgnoreCase) Then
            Me.Text = "Login --- TorriLor Update 4 -> 5"
            Me.cmdCancel.Text = "Cancel"
            Me.cmdOK.Text = "OK"
            Me.Label1.Text = "User"
            Me.Label2.Text = "Password"
            Me.lblAuthenticated.Text = "False"
            If Not blnUserNamePreset Then Me.txtUserName.Text = "Admin"
        Else
            Me.Text = "Anmelden --- TorriLor Update 4 -> 5"
            Me.cmdCancel.Text = "Abbrechen"

            Me.Label1.Text = "Benutzer"
            Me.Label2.Text = "Passwort"
        End If
    End Sub
End Class
