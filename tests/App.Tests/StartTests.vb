' Checks start-up and shutdown of the application without the cloud fixture: the remembered e-mail
' on the login form, the login button's enabled rule, the confirm-on-close dialog, and the warning
' for an exception on the UI thread. The assembly attribute below turns off parallel test runs for
' the whole test assembly, so sessions never run at the same time on the fixed ports, the shared
' registry value and the clipboard.
Imports Microsoft.Win32
Imports MELDAREL.velneVia.L4ToGrpc

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests

    Private Shared Sub RememberEmail(email As String)
        ' Written before the session starts, so the login form finds this value when it loads.
        Using key = Registry.CurrentUser.CreateSubKey("Software\AlbeLia\EvacCloudConnect")
            key.SetValue("LastUserEmail", email)
        End Using
    End Sub

    <Fact>
    Public Sub StartShowsTheLoginScreenWithTheLastEmail()
        RememberEmail("installer@example.com")
        Using session = AppSession.Start()
            ' The ?. with False treats a login form that does not exist yet as not visible.
            session.WaitUntil(Function() If(session.MainWindow.GetUserLoginForm()?.Visible, False))
            Dim login = session.MainWindow.GetUserLoginForm()
            Assert.Equal("installer@example.com", session.OnUi(Function() login.tbxUserEmail.Text))
            ' The button is enabled only when both the e-mail and the password are non-empty,
            ' checked here in three states.
            Assert.False(session.OnUi(Function() login.btnUserLogIn.Enabled))
            session.OnUi(Sub() login.tbxUserPass.Text = "secret")
            Assert.True(session.OnUi(Function() login.btnUserLogIn.Enabled))
            session.OnUi(Sub() login.tbxUserEmail.Text = "")
            Assert.False(session.OnUi(Function() login.btnUserLogIn.Enabled))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingAsksAndNoKeepsTheWindowOpenYesEndsTheProgram()
        Using session = AppSession.Start()
            session.WaitUntil(Function() If(session.MainWindow.GetUserLoginForm()?.Visible, False))
            session.Post(Sub() session.MainWindow.Close())
            session.Answer(DialogResult.No)
            ' Waits 500 ms so that a shutdown wrongly started by No has time to show in Ended.
            Threading.Thread.Sleep(500)
            Assert.False(session.Ended)
            Assert.True(session.OnUi(Function() session.MainWindow.Visible AndAlso session.MainWindow.Enabled))

            session.Post(Sub() session.MainWindow.Close())
            session.Answer(DialogResult.Yes)
            ' Yes must end the program within 30 and leave no RunError.
            AppSession.WaitFor(Function() If(session.Ended, "", Nothing), 30)
            Assert.Null(session.RunError)
        End Using
    End Sub

    <Fact>
    Public Sub UnhandledExceptionOnTheUiThreadShowsTheWarningAndTheProgramGoesOn()
        Using session = AppSession.Start()
            session.WaitUntil(Function() If(session.MainWindow.GetUserLoginForm()?.Visible, False))
            ' A paint handler of the login screen fails once, as any event handler on the UI thread may.
            Dim failed As Boolean = False
            session.OnUi(Sub()
                             Dim login = session.MainWindow.GetUserLoginForm()
                             AddHandler login.Paint, Sub()
                                                         ' The flag makes only the first paint throw, so
                                                         ' later repaints of the form work and the program
                                                         ' can go on.
                                                         If failed Then Return
                                                         failed = True
                                                         Throw New InvalidOperationException("unexpected")
                                                     End Sub
                             ' Invalidate forces a repaint, which raises Paint and so the
                             ' exception.
                             login.Invalidate()
                         End Sub)
            ' The first box is answered with OK and its text is kept for the caption check.
            Dim message = session.Answer(DialogResult.OK)
            ' Mono keeps every earlier session's handler on its process-wide ThreadException event,
            ' and each shows its own box.
            session.AnswerAll()
            ' The warning box's caption, not the fatal one's.
            Assert.Contains(Localization.StringTable.GetText84(), message)
            Assert.False(session.Ended)
            Assert.True(session.OnUi(Function() session.MainWindow.Visible AndAlso session.MainWindow.Enabled))
        End Using
    End Sub

End Class
