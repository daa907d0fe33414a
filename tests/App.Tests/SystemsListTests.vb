' Tests the systems grid that an installer sees after signing in: changes written to the cloud
' database show without a refresh, filtering, sorting, keyboard moves, a manual refresh that keeps
' the list live, and a manufacturer's partner and account columns. ShowSystems signs in and waits
' for the two systems, and Column reads one data property of every row on the UI thread. Cloud
' writes use an ID token fetched through Cloud.IdToken for the same account.
Imports MELDAREL.velneVia.L4ToGrpc

Public Class SystemsListTests
    Implements IClassFixture(Of StandIn)

    Private Shared Function ShowSystems(session As AppSession) As frmUserCoreSystemsClass
        SignInTests.SignIn(session, "installer@cloud.test", "installer-pw")
        Dim systems = session.MainWindow.GetCoreSystemsForm()
        ' Both systems of the installer must be listed before a test starts changing the list.
        session.WaitUntil(Function() systems.Visible AndAlso systems.UserCoreSystemsGrid.Rows.Count = 2)
        Return systems
    End Function

    Private Shared Function Column(session As AppSession, systems As frmUserCoreSystemsClass, propertyName As String) As String()
        Return session.OnUi(Function() systems.UserCoreSystemsGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(SignInTests.Cell(systems.UserCoreSystemsGrid, r.Index, propertyName))).ToArray())
    End Function

    <Fact>
    Public Sub ChangesInTheDatabaseShowWithoutARefresh()
        Using session = AppSession.Start()
            Dim systems = ShowSystems(session)
            Dim token = Cloud.IdToken("installer@cloud.test", "installer-pw")

            ' A new system goes in, is renamed, then deleted, and the grid goes from 2 to 3 rows
            ' and back to 2, with the new name in between.
            Cloud.Write("PUT", "systems/uInstaller/sysNew", "{""serialNumber"":""CC-NEW"",""name"":""New Site"",""parentUid"":""uInstaller"",""coreSoftwareVersion"":""1.2.0.0""}", token)
            session.WaitUntil(Function() systems.UserCoreSystemsGrid.Rows.Count = 3)
            Cloud.Write("PATCH", "systems/uInstaller/sysNew", "{""name"":""Renamed Site""}", token)
            session.WaitUntil(Function() Column(session, systems, "name").Contains("Renamed Site"))
            Cloud.Write("DELETE", "systems/uInstaller/sysNew", Nothing, token)
            session.WaitUntil(Function() systems.UserCoreSystemsGrid.Rows.Count = 2)

            ' The never-connected system reports in, as a Core's heartbeat would.
            Cloud.Write("PUT", "systemsState/sysIns2/lastConnectionDate", $"""{Cloud.Now()}""", token)
            ' The row of sysIns2 is looked up again on every poll, since live updates can reorder
            ' the list.
            session.WaitUntil(Function()
                                  Dim uids = Column(session, systems, "uid")
                                  Return CBool(SignInTests.Cell(systems.UserCoreSystemsGrid, Array.IndexOf(uids, "sysIns2"), "connected"))
                              End Function)
        End Using
    End Sub

    <Fact>
    Public Sub FilterSortAndMoveThroughTheList()
        Using session = AppSession.Start()
            Dim systems = ShowSystems(session)
            ' The lower-case filter text matches "Library Annex", so the filter does not depend on
            ' case.
            session.OnUi(Sub() systems.FilterTextBox.Text = "annex")
            session.WaitUntil(Function() systems.UserCoreSystemsGrid.Rows.Count = 1)
            Assert.Equal({"Library Annex"}, Column(session, systems, "name"))
            session.OnUi(Sub() systems.ClearFilterButton.PerformClick())
            session.WaitUntil(Function() systems.UserCoreSystemsGrid.Rows.Count = 2)

            Dim nameColumn = session.OnUi(Function() systems.CoreNameColumn.Index)
            ' One header click sorts names ascending and a second click sorts them descending.
            session.Raise(systems.UserCoreSystemsGrid, "OnColumnHeaderMouseClick", New DataGridViewCellMouseEventArgs(nameColumn, -1, 0, 0, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)))
            session.WaitUntil(Function() Column(session, systems, "name").SequenceEqual({"Library Annex", "School Campus East"}))
            session.Raise(systems.UserCoreSystemsGrid, "OnColumnHeaderMouseClick", New DataGridViewCellMouseEventArgs(nameColumn, -1, 0, 0, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)))
            session.WaitUntil(Function() Column(session, systems, "name").SequenceEqual({"School Campus East", "Library Annex"}))

            ' Down in the filter box moves the selection and wraps at the end. The steps run as one
            ' piece of UI work, so a live refresh cannot restore the earlier selection after the key.
            Assert.Equal(0, session.OnUi(Function()
                                             systems.UserCoreSystemsGrid.ClearSelection()
                                             systems.UserCoreSystemsGrid.Rows(1).Selected = True
                                             session.Raise(systems.FilterTextBox, "OnKeyDown", New KeyEventArgs(Keys.Down))
                                             Return systems.UserCoreSystemsGrid.SelectedRows(0).Index
                                         End Function))
        End Using
    End Sub

    <Fact>
    Public Sub RefreshReloadsTheListAndStaysLive()
        Using session = AppSession.Start()
            Dim systems = ShowSystems(session)
            session.OnUi(Sub() systems.RefreshSystemsButton.PerformClick())
            ' The refresh must finish with the wait dialog hidden and both rows back.
            session.WaitUntil(Function() systems.Visible AndAlso systems.UserCoreSystemsGrid.Rows.Count = 2 AndAlso Not session.MainWindow.GetWaitDialogForm().Visible)
            ' No message box may be left open by the refresh.
            Assert.Null(session.MessageBoxForm())
            ' A change written after the refresh still shows, so the reload has kept the live
            ' feed.
            Cloud.Write("PATCH", "systems/uInstaller/sysIns2", "{""projectName"":""Reading Rooms""}", Cloud.IdToken("installer@cloud.test", "installer-pw"))
            session.WaitUntil(Function() Column(session, systems, "projectName").Contains("Reading Rooms"))
        End Using
    End Sub

    <Fact>
    Public Sub AManufacturerSeesThePartnerAndAccountOfEachSystem()
        ' Beside the system of the top account, one of a sub-account and one of a partner.
        Dim token = Cloud.IdToken("manufacturer@cloud.test", "manufacturer-pw")
        ' Both systems are written before the session starts, so they are part of the first load
        ' instead of arriving through a live update.
        Cloud.Write("PUT", "systems/uManufacturer/sysSub", "{""serialNumber"":""CC-SUB"",""name"":""Sub Site"",""parentUid"":""subMadrid"",""parentName"":""Madrid Installations"",""coreSoftwareVersion"":""1.2.0.0""}", token)
        Cloud.Write("PUT", "systems/uManufacturer/sysPtn", "{""serialNumber"":""CC-PTN"",""name"":""Partner Site"",""parentUid"":""ptnNordic"",""parentName"":""Nordic Safety"",""coreSoftwareVersion"":""1.2.0.0""}", token)
        Using session = AppSession.Start()
            SignInTests.SignIn(session, "manufacturer@cloud.test", "manufacturer-pw")
            Dim systems = session.MainWindow.GetCoreSystemsForm()
            ' Each entry is name|partnerDisplay|accountDisplay, compared after sorting, so row
            ' order does not matter and an empty part means the cell is empty.
            Dim expected = {"Factory Test Rack|Cloud Top Account|", "Partner Site|Nordic Safety|", "Sub Site|Iberia Fire Systems|Madrid Installations"}
            ' The account column must also be visible, which the installer's view does not
            ' require.
            session.WaitUntil(Function() systems.Visible AndAlso systems.CoreAccountColumn.Visible AndAlso
                                  systems.UserCoreSystemsGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) $"{SignInTests.Cell(systems.UserCoreSystemsGrid, r.Index, "name")}|{SignInTests.Cell(systems.UserCoreSystemsGrid, r.Index, "partnerDisplay")}|{SignInTests.Cell(systems.UserCoreSystemsGrid, r.Index, "accountDisplay")}").OrderBy(Function(x) x).SequenceEqual(expected))
        End Using
    End Sub

End Class
