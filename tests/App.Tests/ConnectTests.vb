' xUnit tests that drive the program through AppSession: they sign in, pick a system from the
' grid, connect, and check the connection screen, the web URLs, disconnection, and sessions ended
' from the cloud side. ConnectTo, Connected and Library are shared helpers, also used by
' ConnectionWatchdogTests, which runs against ShortLivedStandIn and stops and restarts it. Each
' test opens its own session in a Using block, so Dispose ends the program even when an assertion
' fails.
Imports MELDAREL.velneVia.L4ToGrpc
Imports Localization

Public Class ConnectTests
    Implements IClassFixture(Of StandIn)

    ''' <summary>
    ''' Signs in as the installer and asks to connect to the system with the given uid.
    ''' </summary>
    Public Shared Sub ConnectTo(session As AppSession, systemUid As String)
        ' Signs in only when the systems form is not already showing, so a second ConnectTo in the
        ' same test reuses the list. The null-conditional turns a missing form into False.
        If Not session.OnUi(Function() If(session.MainWindow.GetCoreSystemsForm()?.Visible, False)) Then SignInTests.SignIn(session, "installer@cloud.test", "installer-pw")
        Dim systems = session.MainWindow.GetCoreSystemsForm()
        ' The tests expect the installer to see exactly two systems. Waiting for the enabled
        ' button keeps the click from landing before the list is ready.
        session.WaitUntil(Function() systems.Visible AndAlso systems.UserCoreSystemsGrid.Rows.Count = 2 AndAlso systems.ConnectButton.Enabled)
        ' Selecting and clicking are one piece of UI work, so a live refresh cannot restore the
        ' earlier selection between them; it is posted because the click may open a modal box.
        session.Post(Sub()
                         ' The row is found by its uid cell, not by position; First throws if no
                         ' row has that uid.
                         Dim row = systems.UserCoreSystemsGrid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(SignInTests.Cell(systems.UserCoreSystemsGrid, r.Index, "uid")) = systemUid)
                         ' Clearing first leaves the target row as the only selected one when the
                         ' button is clicked.
                         systems.UserCoreSystemsGrid.ClearSelection()
                         row.Selected = True
                         systems.ConnectButton.PerformClick()
                     End Sub)
    End Sub

    ''' <summary>
    ''' Waits up to 60 seconds for the status label to show StringTable.GetText58's text.
    ''' </summary>
    Public Shared Function Connected(session As AppSession) As frmUserCoreConnectionClass
        Dim connection = session.MainWindow.GetCoreConnectionForm()
        session.WaitUntil(Function() connection.Visible AndAlso connection.CoreConnectionStatusShow.Text = StringTable.GetText58(), 60)
        Return connection
    End Function

    ''' <summary>
    ''' The program's connected library.
    ''' </summary>
    Public Shared Function Library(session As AppSession) As L4ToGrpcClient
        ' Reads the private _grpcClient field by reflection; if the field is renamed, GetField
        ' returns Nothing and this line throws.
        Return DirectCast(GetType(MainForm).GetField("_grpcClient", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(session.MainWindow), L4ToGrpcClient)
    End Function

    <Fact>
    Public Sub ConnectShowsTheConnectionScreenWithTheSystem()
        Using session = AppSession.Start()
            ConnectTo(session, "sysIns1")
            Dim connection = Connected(session)
            ' The expected values follow the same order as the controls in the array below.
            Assert.Equal({"School Campus East", "Madrid Installations", "CC-25-0401", "Core-S", "School Campus", "Spain", "Alcala", "Madrid Installer", "Madrid Installations", "Installer"},
                         session.OnUi(Function() {connection.SystemNameValue.Text, connection.SystemAccountValue.Text, connection.SerialNumberValue.Text, connection.SystemModelValue.Text, connection.ProjectValue.Text, connection.CountryValue.Text, connection.LocationValue.Text, connection.UserValue.Text, connection.UserAccountValue.Text, connection.ProfileValue.Text}))
            ' The SSH panel is there for this model.
            Assert.True(session.OnUi(Function() connection.SshGroupBox.Visible))
        End Using
    End Sub

    <Fact>
    Public Sub AnOfflineSystemAsksFirstAndARefusedEndpointWarnsOnTheList()
        Using session = AppSession.Start()
            ConnectTo(session, "sysIns2")
            ' The first attempt is refused with No, and the box must carry GetText308's text.
            Assert.Contains(StringTable.GetText308(), session.Answer(DialogResult.No))
            ConnectTo(session, "sysIns2")
            AppSession.WaitFor(Function() session.MessageBoxForm(), 30)
            ' The system is disabled while the prompt is open: the list is rebound and the prompted
            ' row leaves the grid.
            Dim prompted = session.OnUi(Function() session.MainWindow.GetCoreSystemsForm().UserCoreSystemsGrid.SelectedRows(0))
            ' Disables the system from the cloud side while the prompt is still open.
            Cloud.Write("PATCH", "systems/uInstaller/sysIns2", "{""disabled"":true}", Cloud.IdToken("installer@cloud.test", "installer-pw"))
            ' A row removed by rebinding no longer belongs to any grid.
            session.WaitUntil(Function() prompted.DataGridView Is Nothing)
            session.Answer(DialogResult.Yes)
            ' After Yes, the refused endpoint shows a box with GetText482's text within 60
            ' seconds, and the program stays on the list.
            Assert.Contains(StringTable.GetText482(), session.Answer(DialogResult.OK, 60))
            Assert.True(session.OnUi(Function() session.MainWindow.GetCoreSystemsForm().Visible AndAlso Not session.MainWindow.GetCoreConnectionForm().Visible))
        End Using
    End Sub

    <Fact>
    Public Sub TheWebPagesAreTheLibrarysCoreUrls()
        Using session = AppSession.Start()
            ConnectTo(session, "sysIns1")
            Dim connection = Connected(session)
            Dim library = ConnectTests.Library(session)
            ' A loopback URL on port 9401 with u=uInstaller and a single p value that contains no
            ' further ampersand.
            Assert.Matches("^http://127\.0\.0\.1:9401/\?u=uInstaller&p=[^&]+$", library.CoreUrl)
            ' The control URL is the same URL with /control/ inserted before the query.
            Assert.Equal(library.CoreUrl.Replace("/?u=", "/control/?u="), library.EvacControlUrl)
            ' Under Mono the URL cannot be handed to a browser; the program logs that and goes on.
            session.OnUi(Sub()
                             connection.EvacSettingsWebButton.PerformClick()
                             connection.EvacControlWebButton.PerformClick()
                         End Sub)
            ' Neither click opened a box.
            Assert.Null(session.MessageBoxForm())
            Assert.True(session.OnUi(Function() connection.Visible))
        End Using
    End Sub

    <Fact>
    Public Sub DisconnectReleasesTheEndpointAndReturnsToTheList()
        Using session = AppSession.Start()
            ConnectTo(session, "sysIns1")
            Dim connection = Connected(session)
            ' The text after the last "=" is the p value, the endpoint session.
            Dim endpointSession = Library(session).CoreUrl.Split("="c).Last()
            session.OnUi(Sub() connection.DisconnectButton.PerformClick())
            Dim systems = session.MainWindow.GetCoreSystemsForm()
            session.WaitUntil(Function() systems.Visible AndAlso Not connection.Visible AndAlso systems.UserCoreSystemsGrid.Rows.Count = 2, 60)
            ' Disconnecting already released the endpoint, so releasing it again must fail.
            Assert.False(CloudFunctions.ReleaseEndPoint("sysIns1", endpointSession, Cloud.IdToken("installer@cloud.test", "installer-pw")))
        End Using
    End Sub

    ' With the data file's Core tokens no renewal falls between the release and the watchdog's
    ' next look (a refused renewal reads as a lost connection).
    <Fact>
    Public Sub ASessionEndedByTheCloudPromptsAndShowsTheLoginScreen()
        Using session = AppSession.Start()
            ConnectTo(session, "sysIns1")
            Connected(session)
            Dim endpointSession = Library(session).CoreUrl.Split("="c).Last()
            ' Releasing from outside succeeds while the program is still connected.
            Assert.True(CloudFunctions.ReleaseEndPoint("sysIns1", endpointSession, Cloud.IdToken("installer@cloud.test", "installer-pw")))
            ' The program notices the release and shows a box with GetText452's text.
            Assert.Contains(StringTable.GetText452(), session.Answer(DialogResult.OK, 30))
            session.WaitUntil(Function() session.MainWindow.GetUserLoginForm().Visible AndAlso Not session.MainWindow.GetCoreConnectionForm().Visible, 60)
        End Using
    End Sub

End Class

''' <summary>
''' Runs against ShortLivedStandIn, whose Stop and Start let a test cut and restore the Core
''' connection.
''' </summary>
Public Class ConnectionWatchdogTests
    Implements IClassFixture(Of ShortLivedStandIn)

    Private ReadOnly _standIn As ShortLivedStandIn

    Public Sub New(standIn As ShortLivedStandIn)
        _standIn = standIn
    End Sub

    <Fact>
    Public Sub TheSessionOutlivesSeveralTokenLifetimes()
        Using session = AppSession.Start()
            ConnectTests.ConnectTo(session, "sysIns1")
            Dim connection = ConnectTests.Connected(session)
            ' The connection must hold through this wait with no prompt, while the library keeps
            ' renewing its authorization.
            Threading.Thread.Sleep(13000)
            Assert.True(ConnectTests.Library(session).Connected AndAlso ConnectTests.Library(session).AuthorizedUser)
            Assert.Null(session.MessageBoxForm())
            Assert.Equal(StringTable.GetText58(), session.OnUi(Function() connection.CoreConnectionStatusShow.Text))
        End Using
    End Sub

    <Fact>
    Public Sub ALostCoreConnectionPromptsAndReturnsToTheList()
        Using session = AppSession.Start()
            ConnectTests.ConnectTo(session, "sysIns1")
            ConnectTests.Connected(session)
            ' Stopping the server makes the watchdog see a lost connection and raise a prompt.
            _standIn.Stop()
            Dim prompt = AppSession.WaitFor(Function() session.MessageBoxForm(), 60)
            ' Restarting before answering lets the systems list reload with both rows after the
            ' prompt.
            _standIn.Start()
            Assert.Contains(StringTable.GetText453(), session.Answer(DialogResult.OK))
            Dim systems = session.MainWindow.GetCoreSystemsForm()
            session.WaitUntil(Function() systems.Visible AndAlso systems.UserCoreSystemsGrid.Rows.Count = 2, 60)
        End Using
    End Sub

End Class
