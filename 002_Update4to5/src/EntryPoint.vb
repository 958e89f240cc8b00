' Holds the shared application context and splash form used at startup, and delays building the
' main window until the message loop first goes idle. Per-user language and view settings are
' looked up by user name and copied into shared settings. Once the main form exists, an unhandled
' UI-thread exception is logged and then shown in a message box.
Imports System.Windows.Forms

Class EntryPoint

    ''' <summary>
    ''' Must be set before Application.Idle fires, because Application_Idle reads and assigns its
    ''' MainForm.
    ''' </summary>
    Public Shared _context As ApplicationContext
    Public Shared _splash As Form

    Private Shared Sub ResetUserOOF(ByVal samAccountname As String)

        Dim objExAttrib As New UserResource(samAccountname)
        objExAttrib.ResetOOF()

    End Sub

    ''' <summary>
    ''' Reads only the first matching row. On a match it copies the language and display flags into
    ''' shared settings and returns True; otherwise it returns False. The reader is disposed on both
    ''' paths, since Finally runs even after the early Return.
    ''' </summary>
    Private Shared Function CheckNormalUser(ByVal user As String) As Boolean

        Dim usr As UsersDataReader = OofDb.SelectUserByName(user)

        Try

            If usr.Read Then

                strLoggedInUserLanguage = usr.Language
                bnViewShowFwdPnl = usr.ShowForwardPanel
                bnViewShowDateBtn = usr.ShowDateButton
                bnViewShowHideGrpMnu = usr.ShowHideGrpMnu
                StrShowOnlyThisGrp = usr.ShowOnlyThisGrp

            Else

                Return False

            End If

        Finally
            If Not usr Is Nothing Then usr.Dispose()
        End Try

        Return (True)

    End Function

    ''' <summary>
    ''' Does the same lookup and settings copy as CheckNormalUser, with the same True/False result.
    ''' </summary>
    Private Shared Function CheckUserView(ByVal user As String) As Boolean

        Dim usr As UsersDataReader = OofDb.SelectUserByName(user)

        Try

            If usr.Read Then

                strLoggedInUserLanguage = usr.Language
                bnViewShowFwdPnl = usr.ShowForwardPanel
                bnViewShowDateBtn = usr.ShowDateButton
                bnViewShowHideGrpMnu = usr.ShowHideGrpMnu
                StrShowOnlyThisGrp = usr.ShowOnlyThisGrp

            Else

                Return False

            End If

        Finally
            If Not usr Is Nothing Then usr.Dispose()
        End Try

        Return (True)

    End Function

    Private Shared Sub Application_Idle(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If _context.MainForm Is Nothing Then

            ' Unhooked first, so the main form is built on the first idle pass only.
            RemoveHandler Application.Idle, AddressOf Application_Idle

            ' The exception handler is attached only here, just before the main form is created.
            AddHandler Application.ThreadException, AddressOf Application_ThreadException

            _context.MainForm = New frmMain()
            _context.MainForm.Show()
            _context.MainForm.Focus()

            If (Not _splash Is Nothing) Then

                ' The 100 ms pause keeps the splash up briefly after the main form is shown and
                ' focused.
                System.Threading.Thread.Sleep(100)

                _splash.Close()

                _splash = Nothing

            End If
        End If

    End Sub

    Private Shared Sub Application_ThreadException(ByVal sender As System.Object, ByVal e As System.Threading.ThreadExceptionEventArgs)

        TraceUtils.WriteException(e.Exception)

        ' The caption comes from the language lookup for "ErrorInfo".
        MsgBox(e.Exception.Message, MsgBoxStyle.Critical, ReturnLanguageString("ErrorInfo"))

    End Sub

End Class
