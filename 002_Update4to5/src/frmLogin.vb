' Shows a login dialog and records the outcome in shared variables (blnAuthenticated, bUsrAdmin,
' strLoggedInUser) that other code can read after the form closes. The name Admin is checked
' against a stored password. Any other name is checked by AuthenticateUser against a directory
' domain. Init can prefill the user name, and the Load handler then sets the captions in English
' or German.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices

Public Class frmLogin

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Cursor.Current = Cursors.WaitCursor
        ' The match ignores case but not spaces, so "admin" takes this branch while " Admin" goes
        ' to the directory check.
        If String.Compare(txtUserName.Text, "Admin", True) = 0 Then
            Try

                Dim StrSQL As String = "Select * from Preferences"
                ' The password is compared untrimmed and exactly, as in the directory path below.
                If txtPassword.Text = cSettings.AdminPass Then
                    ' On success both flags are set and the form closes, so the caller learns the
                    ' result from these shared variables.
                    bUsrAdmin = True
                    blnAuthenticated = True
                    strLoggedInUser = txtUserName.Text.Trim
                    Me.Close()
                Else
                    bUsrAdmin = False
                    blnAuthenticated = False
                    TraceUtils.WriteLine("MBox 104")
                    MessageBox.Show(ReturnLanguageString("UsernameOrPassWrong"), _
                                    ReturnLanguageString("Loginfailedheader"), _
                                    MessageBoxButtons.OK, _
                                    MessageBoxIcon.Error)
                    ' Selecting the old password lets the user retype it at once while the dialog
                    ' stays open.
                    txtPassword.SelectAll()
                End If

            Catch expErr As Exception
                MsgBox(expErr.ToString)
            End Try
        Else
            ' An empty OtherLoginDomain means the domain comes from
            ' modActiveDirectory.GetDomainName; otherwise the configured domain is used.
            If OtherLoginDomain = String.Empty Then
                blnAuthenticated = AuthenticateUser(modActiveDirectory.GetDomainName, txtUserName.Text.Trim, txtPassword.Text)
            Else
                blnAuthenticated = AuthenticateUser(OtherLoginDomain, txtUserName.Text.Trim, txtPassword.Text)
            End If
            bUsrAdmin = False ' Even if Authentication failed, this Bit Must be 0

            Cursor.Current = Cursors.Default
            If blnAuthenticated Then
                strLoggedInUser = txtUserName.Text.Trim
                ' SetLanguage sets this label to "False" only in its English branch.
                lblAuthenticated.Text = "True"
                Me.Close()
            Else
                TraceUtils.WriteLine("MBox 106")
                MessageBox.Show(ReturnLanguageString("UsernameOrPassWrong"), _
                                ReturnLanguageString("Loginfailedheader"), _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.Error)
                ' On failure the caller sees Cancel.
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                txtPassword.SelectAll()
            End If
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Clearing the flag here means an earlier success is not reported after Cancel.
        blnAuthenticated = False
        Me.Close()
    End Sub

    Public Function Init() As Boolean

        ' If this runs before the form loads, the English branch of SetLanguage keeps this name.
        txtUserName.Text = Environment.UserName
    End Function

    Private Sub frmLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetLanguage()
    End Sub
    Private Sub SetLanguage()
        ' Any setting starting with "en", in any case, picks English. Every other value gets the
        ' German captions, which leave the OK caption, this label and the user name as they were.
        If INI_StartUpLanguage.ToLower.StartsWith("en", StringComparison.InvariantCultureIgnoreCase) Then
            Me.Text = "Login --- CI-OoF Update 4 -> 5"
            Me.cmdCancel.Text = "Cancel"
            Me.cmdOK.Text = "OK"
            Me.Label1.Text = "User"
            Me.Label2.Text = "Password"
            Me.lblAuthenticated.Text = "False"
            If txtUserName.Text = String.Empty Then Me.txtUserName.Text = "Admin"
        Else
            Me.Text = "Anmelden --- CI-OoF Update 4 -> 5"
            Me.cmdCancel.Text = "Abbrechen"
            Me.Label1.Text = "Benutzer"
            Me.Label2.Text = "Passwort"
        End If
    End Sub

End Class
