' Covers signing in, wrong credentials, choosing between several accounts, going back, and logging
' out, all against the StandIn fixture. The shared helper SignIn fills the login form and presses
' the button until the sign-in has really begun. Cell reads a grid cell by its column's
' DataPropertyName. Other test classes use both helpers.
Imports System.Drawing
Imports Microsoft.Win32
Imports MELDAREL.velneVia.L4ToGrpc
Imports Localization

Public Class SignInTests
    Implements IClassFixture(Of StandIn)

    Public Shared Sub SignIn(session As AppSession, email As String, password As String)
        ' The form's Load fills in the remembered e-mail and clears the password, and it may come
        ' after the form shows, so the fields are filled and the button pressed again until the
        ' sign-in has begun (the login screen is left, or a box tells why not).
        Dim login As frmUserLoginClass = Nothing
        ' The lambda returns Nothing when this attempt did not get the sign-in going, so the whole
        ' fill-and-click is tried again, for up to 60.
        AppSession.WaitFor(Function()
                               login = session.OnUi(Function() session.MainWindow.GetUserLoginForm())
                               ' The form may not exist yet or may still be hidden, and filling it
                               ' then would be undone or lost.
                               If login Is Nothing OrElse Not session.OnUi(Function() login.Visible) Then Return Nothing
                               session.OnUi(Sub()
                                                login.tbxUserEmail.Text = email
                                                login.tbxUserPass.Text = password
                                            End Sub)
                               ' The click is posted rather than run through OnUi, so this thread
                               ' does not wait for the click handler and can go on polling while
                               ' it runs.
                               session.Post(Sub() login.btnUserLogIn.PerformClick())
                               ' Each attempt polls up to 30 times at 100 ms, about 3 s, for a
                               ' message box, the login form hidden, or the wait dialog shown.
                               For Each wait In Enumerable.Range(0, 30)
                                   If session.MessageBoxForm() IsNot Nothing OrElse Not session.OnUi(Function() login.Visible) OrElse session.OnUi(Function() session.MainWindow.GetWaitDialogForm().Visible) Then Return login
                                   Threading.Thread.Sleep(100)
                               Next
                               Return Nothing
                           End Function, 60)
    End Sub

    Public Shared Function Cell(grid As DataGridView, row As Integer, propertyName As String) As Object
        ' First throws if no column has that DataPropertyName, and the raw cell Value is returned,
        ' not its formatted text.
        Return grid.Rows(row).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.OwningColumn.DataPropertyName = propertyName).Value
    End Function

    <Fact>
    Public Sub SignInWithOneAccountShowsItsSystemsAndRemembersTheEmail()
        Using session = AppSession.Start()
            SignIn(session, "installer@cloud.test", "installer-pw")
            Dim systems = session.MainWindow.GetCoreSystemsForm()
            session.WaitUntil(Function() systems.Visible AndAlso systems.UserCoreSystemsGrid.Rows.Count = 2)
            ' Maps each system uid to its connected flag, so the check does not depend on row
            ' order.
            Dim connected = session.OnUi(Function() Enumerable.Range(0, 2).ToDictionary(Function(i) CStr(Cell(systems.UserCoreSystemsGrid, i, "uid")), Function(i) CBool(Cell(systems.UserCoreSystemsGrid, i, "connected"))))
            Assert.True(connected("sysIns1"))
            Assert.False(connected("sysIns2"))
            ' The grid draws the text of its cells: dark pixels inside the unselected row's name cell.
            Assert.True(session.OnUi(Function()
                                         Dim grid = systems.UserCoreSystemsGrid
                                         Using picture As New Bitmap(grid.Width, grid.Height)
                                             grid.DrawToBitmap(picture, New Rectangle(Point.Empty, grid.Size))
                                             Dim cell = grid.GetCellDisplayRectangle(systems.CoreNameColumn.Index, 1, True)
                                             Return Enumerable.Range(cell.Left, cell.Width).Any(Function(x) Enumerable.Range(cell.Top, cell.Height).Any(Function(y) picture.GetPixel(x, y).GetBrightness() < 0.5))
                                         End Using
                                     End Function))
            ' Row headers, when shown, paint through the same handler with column index -1.
            session.OnUi(Sub()
                             Dim grid = systems.UserCoreSystemsGrid
                             grid.RowHeadersVisible = True
                             Using picture As New Bitmap(grid.Width, grid.Height)
                                 grid.DrawToBitmap(picture, New Rectangle(Point.Empty, grid.Size))
                             End Using
                         End Sub)
            Assert.Equal("installer@cloud.test", session.OnUi(Function() systems.EmailValueLabel.Text))
            ' After a successful sign-in the e-mail is stored in the current user's registry,
            ' which StartTests relies on when it reads it back at start.
            Assert.Equal("installer@cloud.test", Registry.CurrentUser.OpenSubKey("Software\AlbeLia\EvacCloudConnect").GetValue("LastUserEmail"))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordAndRefusedProfileWarnAndStayOnTheLoginScreen()
        Using session = AppSession.Start()
            SignIn(session, "installer@cloud.test", "wrong")
            ' Answer presses OK on the box and returns its text, which must contain the
            ' wrong-password message.
            Assert.Contains(StringTable.GetText471(), session.Answer(DialogResult.OK))
            SignIn(session, "operator@cloud.test", "operator-pw")
            ' A valid password whose profile is refused gets a different message (GetText472) and
            ' also stays on the login screen.
            Assert.Contains(StringTable.GetText472(), session.Answer(DialogResult.OK))
            Assert.True(session.OnUi(Function() session.MainWindow.GetUserLoginForm().Visible AndAlso Not session.MainWindow.GetCoreSystemsForm().Visible))
        End Using
    End Sub

    <Fact>
    Public Sub SeveralAccountsChooseOneGoBackToTheChoiceAndToTheLoginScreen()
        Using session = AppSession.Start()
            SignIn(session, "admin@cloud.test", "admin-pw")
            Dim accounts = session.MainWindow.GetAccountSelectForm()
            ' The Reporter account is not offered.
            session.WaitUntil(Function() accounts.Visible AndAlso accounts.dgvAccounts.Rows.Count = 3)
            session.OnUi(Sub()
                             ' The account is found through the row's bound UserAuth object and
                             ' not by its position, so the sort order of the grid does not matter.
                             Dim valencia = accounts.dgvAccounts.Rows.Cast(Of DataGridViewRow)().First(Function(r) DirectCast(r.DataBoundItem, FireBaseClient.UserAuth).userUid = "accValencia")
                             accounts.dgvAccounts.ClearSelection()
                             valencia.Selected = True
                             accounts.btnContinue.PerformClick()
                         End Sub)
            Dim systems = session.MainWindow.GetCoreSystemsForm()
            session.WaitUntil(Function() systems.Visible AndAlso systems.UserCoreSystemsGrid.Rows.Count = 2)
            ' The uids are sorted before comparing, so only the set of systems of the chosen
            ' account is checked.
            Assert.Equal({"sysVal1", "sysVal2"}, session.OnUi(Function() Enumerable.Range(0, 2).Select(Function(i) CStr(Cell(systems.UserCoreSystemsGrid, i, "uid"))).OrderBy(Function(u) u).ToArray()))

            ' Back to the choice: the account chosen last is preselected.
            session.OnUi(Sub() systems.LogOutButton.PerformClick())
            session.WaitUntil(Function() accounts.Visible AndAlso accounts.dgvAccounts.SelectedRows.Count = 1)
            ' The preselected row's bound item must be the account chosen before.
            Assert.Equal("accValencia", session.OnUi(Function() DirectCast(accounts.dgvAccounts.SelectedRows(0).DataBoundItem, FireBaseClient.UserAuth).userUid))

            session.OnUi(Sub() accounts.btnBackToLogin.PerformClick())
            session.WaitUntil(Function() session.MainWindow.GetUserLoginForm().Visible AndAlso Not accounts.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub LogOutWithOneAccountReturnsToTheLoginScreen()
        Using session = AppSession.Start()
            ' With a single account, log out goes straight back to the login screen, which still
            ' holds the e-mail.
            SignIn(session, "installer@cloud.test", "installer-pw")
            Dim systems = session.MainWindow.GetCoreSystemsForm()
            session.WaitUntil(Function() systems.Visible)
            session.OnUi(Sub() systems.LogOutButton.PerformClick())
            session.WaitUntil(Function() session.MainWindow.GetUserLoginForm().Visible AndAlso Not systems.Visible)
            Assert.Equal("installer@cloud.test", session.OnUi(Function() session.MainWindow.GetUserLoginForm().tbxUserEmail.Text))
        End Using
    End Sub

End Class
