' Tests the device grid of the connection form for system sysIns1: its live updates, filtering,
' sorting, keyboard moves, cloud ports, clipboard copy and the SSH tunnel. The StandIn class
' fixture supplies the cloud, and tests that pass bytes create a DeviceServers instance so the
' listed device addresses answer. ConnectedDevices opens the form and waits for the expected
' number of rows. Column and RowOf read the grid by data property name on the UI thread.
' ClickAction presses a row's action cell, and CloudPort waits until that row shows the expected
' action text and port, then returns the port.
Imports MELDAREL.velneVia.L4ToGrpc
Imports Localization

Public Class DeviceTests
    Implements IClassFixture(Of StandIn)

    Private Shared Function ConnectedDevices(session As AppSession, count As Integer) As frmUserCoreConnectionClass
        ConnectTests.ConnectTo(session, "sysIns1")
        Dim connection = ConnectTests.Connected(session)
        ' Waits for the grid to reach an exact row count, which is 4 in every test here, so later
        ' lookups see the whole list.
        session.WaitUntil(Function() connection.DiscoverDeviceGrid.Rows.Count = count, 30)
        Return connection
    End Function

    Private Shared Function Column(session As AppSession, connection As frmUserCoreConnectionClass, propertyName As String) As String()
        Return session.OnUi(Function() connection.DiscoverDeviceGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(SignInTests.Cell(connection.DiscoverDeviceGrid, r.Index, propertyName))).ToArray())
    End Function

    Private Shared Function RowOf(session As AppSession, connection As frmUserCoreConnectionClass, ip As String) As Integer
        ' Returns -1 when no row has that IP.
        Return Array.IndexOf(Column(session, connection, "IP"), ip)
    End Function

    ''' <summary>
    ''' Clicks the open/close cell of the device's row, as the user does.
    ''' </summary>
    Private Shared Sub ClickAction(session As AppSession, connection As frmUserCoreConnectionClass, ip As String)
        ' A click holds its row for 300 ms with the wait cursor; the next one waits for that.
        session.WaitUntil(Function() connection.DiscoverDeviceGrid.Cursor IsNot Cursors.WaitCursor)
        ' The row is looked up at click time, because sorting and live updates can move the device
        ' to another index.
        Dim row = RowOf(session, connection, ip)
        session.Raise(connection.DiscoverDeviceGrid, "OnCellClick", New DataGridViewCellEventArgs(session.OnUi(Function() connection.DiscoverOpenUdpCloudPortColumn.Index), row))
    End Sub

    ''' <summary>
    ''' Polls until the device's row shows the given action text. The port cell must parse as an
    ''' integer when action equals StringTable.GetText20() and must not parse otherwise. TryParse
    ''' leaves port at 0 when it fails, so the closing case returns 0.
    ''' </summary>
    Private Shared Function CloudPort(session As AppSession, connection As frmUserCoreConnectionClass, ip As String, action As String) As Integer
        Dim port As Integer
        session.WaitUntil(Function()
                              Dim row = RowOf(session, connection, ip)
                              ' RowOf is run again on each poll, since the row may not exist yet
                              ' or may have moved.
                              Return row >= 0 AndAlso CStr(SignInTests.Cell(connection.DiscoverDeviceGrid, row, "L4CloudPortAction")) = action AndAlso
                                     Integer.TryParse(CStr(SignInTests.Cell(connection.DiscoverDeviceGrid, row, "L4CloudPort")), port) = (action = StringTable.GetText20())
                          End Function, 30)
        Return port
    End Function

    <Fact>
    Public Sub TheDevicesOfTheCoreAreListedLive()
        Using session = AppSession.Start()
            Dim connection = ConnectedDevices(session, 4)
            Dim token = Cloud.IdToken("installer@cloud.test", "installer-pw")
            Cloud.Write("PUT", "devices/sysIns1/4", "{""ip"":""127.0.0.95"",""mac"":""02:00:00:00:09:05"",""model"":""FX-LOOP"",""description"":""Loop card"",""port"":10005,""protocol"":""TCP""}", token)
            session.WaitUntil(Function() connection.DiscoverDeviceGrid.Rows.Count = 5)
            Cloud.Write("PATCH", "devices/sysIns1/4", "{""description"":""Loop card, floor 2""}", token)
            session.WaitUntil(Function() Column(session, connection, "Description").Contains("Loop card, floor 2"))
            Cloud.Write("DELETE", "devices/sysIns1/4", Nothing, token)
            session.WaitUntil(Function() connection.DiscoverDeviceGrid.Rows.Count = 4)

            ' Filter, sort and move through the list.
            session.OnUi(Sub() connection.FilterTextBox.Text = "gw-web")
            ' Only 2 of the 4 devices match the filter text.
            session.WaitUntil(Function() connection.DiscoverDeviceGrid.Rows.Count = 2)
            session.OnUi(Sub() connection.ClearFilterButton.PerformClick())
            session.WaitUntil(Function() connection.DiscoverDeviceGrid.Rows.Count = 4)
            Dim ipColumn = session.OnUi(Function() connection.DiscoverIpAddressColumn.Index)
            ' The first header click sorts the IP column ascending and the second sorts it
            ' descending, and each expected order is awaited in turn.
            For Each expected In {New String() {"127.0.0.91", "127.0.0.92", "127.0.0.93", "127.0.0.94"}, New String() {"127.0.0.94", "127.0.0.93", "127.0.0.92", "127.0.0.91"}}
                session.Raise(connection.DiscoverDeviceGrid, "OnColumnHeaderMouseClick", New DataGridViewCellMouseEventArgs(ipColumn, -1, 0, 0, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)))
                session.WaitUntil(Function() Column(session, connection, "IP").SequenceEqual(expected))
            Next
            session.OnUi(Sub()
                             connection.DiscoverDeviceGrid.ClearSelection()
                             connection.DiscoverDeviceGrid.Rows(3).Selected = True
                         End Sub)
            ' With the last row (index 3) selected, Down in the filter box wraps the selection to
            ' row 0.
            session.Raise(connection.FilterTextBox, "OnKeyDown", New KeyEventArgs(Keys.Down))
            Assert.Equal(0, session.OnUi(Function() connection.DiscoverDeviceGrid.SelectedRows(0).Index))
        End Using
    End Sub

    <Fact>
    Public Sub CloudPortsCarryBytesToTheDeviceAndCloseAgain()
        ' The device servers are started before the session, so the addresses are listening before
        ' any cloud port is opened.
        Using devices As New DeviceServers(), session = AppSession.Start()
            Dim connection = ConnectedDevices(session, 4)
            ClickAction(session, connection, "127.0.0.91")
            Dim tcpPort = CloudPort(session, connection, "127.0.0.91", StringTable.GetText20())
            Assert.Equal("pong:hello", DeviceServers.ExchangeTcp(tcpPort, "hello"))
            ClickAction(session, connection, "127.0.0.92")
            Dim udpPort = CloudPort(session, connection, "127.0.0.92", StringTable.GetText20())
            Assert.Equal("pong:hello", DeviceServers.ExchangeUdp(udpPort, "hello"))

            ' A second click on the same row switches it to the GetText21 action, with no number
            ' in the port cell, and the old port must then refuse connections within 10.
            ClickAction(session, connection, "127.0.0.91")
            CloudPort(session, connection, "127.0.0.91", StringTable.GetText21())
            AppSession.WaitFor(Function() If(DeviceServers.Refused(tcpPort), "", Nothing), 10)
        End Using
    End Sub

    <Fact>
    Public Sub ACloudPortOrItsEndpointGoesToTheClipboard()
        Using devices As New DeviceServers(), session = AppSession.Start()
            Dim connection = ConnectedDevices(session, 4)
            ClickAction(session, connection, "127.0.0.93")
            Dim port = CloudPort(session, connection, "127.0.0.93", StringTable.GetText20())
            ' For each menu item, the port cell is right-clicked to open its menu and the item is
            ' clicked. Only the clipboard text left by the last item, the endpoint copy, is
            ' checked.
            For Each item In {connection.CopyConnectionPortItem, connection.CopyConnectionEndpointItem}
                session.OnUi(Sub()
                                 Dim cell = connection.DiscoverDeviceGrid.GetCellDisplayRectangle(connection.DiscoverL4CloudPortColumn.Index, RowOf(session, connection, "127.0.0.93"), False)
                                 ' OnMouseClick is protected, so it is called through reflection;
                                 ' the +2 offsets put the click inside the cell rather than on its
                                 ' border.
                                 connection.DiscoverDeviceGrid.GetType().GetMethod("OnMouseClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(connection.DiscoverDeviceGrid, {New MouseEventArgs(MouseButtons.Right, 1, cell.X + 2, cell.Y + 2, 0)})
                                 item.PerformClick()
                             End Sub)
            Next
            Assert.Equal(StringTable.GetText236() & port, session.OnUi(Function() Clipboard.GetText()))
        End Using
    End Sub

    <Fact>
    Public Sub TheSshTunnelToTheCoreStartsAndStops()
        Using devices As New DeviceServers(), session = AppSession.Start()
            Dim connection = ConnectedDevices(session, 4)
            session.OnUi(Sub() connection.StartSshButton.PerformClick())
            ' The tunnel counts as up only when both the status text and the fixed cloud port
            ' 22022 are shown.
            session.WaitUntil(Function() connection.SshConnStatusValue.Text = StringTable.GetText31() AndAlso connection.SshCloudPortValue.Text = "22022")
            Assert.Equal("SSH-2.0-Corepong:ls", DeviceServers.ExchangeTcp(22022, "ls", "SSH-2.0-Core"))
            session.OnUi(Sub() connection.StopSshButton.PerformClick())
            session.WaitUntil(Function() connection.SshConnStatusValue.Text = StringTable.GetText34() AndAlso connection.SshCloudPortValue.Text = "")
            ' After Stop, the status text changes, the port text is cleared, and the port must
            ' refuse connections within 10.
            AppSession.WaitFor(Function() If(DeviceServers.Refused(22022), "", Nothing), 10)
            ' It stays stopped.
            Threading.Thread.Sleep(5000)
            ' Checked again after 5000 ms of sleep, so an automatic restart would make this fail.
            Assert.True(DeviceServers.Refused(22022))
            Assert.Equal(StringTable.GetText34(), session.OnUi(Function() connection.SshConnStatusValue.Text))
        End Using
    End Sub

    <Fact>
    Public Sub ATunnelWhoseStreamDropsIsBroughtBack()
        Using devices As New DeviceServers(), session = AppSession.Start()
            Dim connection = ConnectedDevices(session, 4)
            ClickAction(session, connection, "127.0.0.91")
            Dim port = CloudPort(session, connection, "127.0.0.91", StringTable.GetText20())
            ' The device goes away: the Core ends the tunnel's stream.
            devices.StopTcp(10001)
            Try
                ' This exchange may fail or time out while the device is gone, so any exception is
                ' ignored; it only pushes traffic through the broken tunnel.
                DeviceServers.ExchangeTcp(port, "lost")
            Catch
            End Try
            devices.StartTcp("127.0.0.91", 10001, Nothing)
            ' Retries the exchange, treating an exception as not yet, until the tunnel carries
            ' "pong:back" to the restarted device, for up to 60.
            Dim answer = AppSession.WaitFor(Function()
                                                Try
                                                    Return DeviceServers.ExchangeTcp(port, "back")
                                                Catch
                                                    Return Nothing
                                                End Try
                                            End Function, 60)
            Assert.Equal("pong:back", answer)
        End Using
    End Sub

End Class
