Imports Localization
Imports ExceptionHandling
Imports System.Runtime.InteropServices

Namespace MELDAREL.velneVia.L4ToGrpc
Public Class frmUserCoreConnectionClass

    ''' <summary>
    ''' Represents the maximum height for the control panel.
    ''' </summary>
    Private scrollPanelMaxHeight As Integer = 764

    ''' <summary>
    ''' Represents the filter text applied to the UI controls.
    ''' </summary>
    Private _filterText As String = String.Empty

    ''' <summary>
    ''' Represents the timer used for delaying filtering operations.
    ''' </summary>
    Private filterDelayTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' Represents the list of discovered devices.
    ''' </summary>
    Private _allDiscoveredDevices As New List(Of CoreDiscoveredDeviceV1)

    ''' <summary>
    ''' Represents the flag indicating whether a timer is paused.
    ''' </summary>
    Private _timerPaused As Boolean = False

    ''' <summary>
    ''' Represents the sort column in a grid view.
    ''' </summary>
    Private _sortColumn As String = String.Empty

    ''' <summary>
    ''' Enumerates the sorting order for a DataGridView column.
    ''' </summary>
    Private _sortOrder As SortOrder = SortOrder.None

    ''' <summary>
    ''' Represents the set of openable remote ports.
    ''' </summary>
    Private _openableRemotePorts As New HashSet(Of String)

    ''' <summary>
    ''' Represents the lock object for the _openableRemotePorts HashSet.
    ''' </summary>
    Private ReadOnly lockOpenableRemotePorts As New Object()

    ''' <summary>
    ''' Occurs when the user initiates a disconnect from the core system.
    ''' </summary>
    Public Event UserCoreDisconnect()

    ''' <summary>
    ''' Occurs when a TCP connection is added to a device.
    ''' </summary>
    Public Event AddTcpConnection(deviceAddr As String, port As Integer, prot As String)

    ''' <summary>
    ''' Occurs when a TCP connection is removed from the device.
    ''' </summary>
    Public Event RemoveTcpConnection(deviceAddr As String, port As Integer, prot As String)

    ''' <summary>
    ''' Occurs when a UDP connection is added.
    ''' </summary>
    ''' <param name="deviceAddr">The device address for the UDP connection.</param>
    ''' <param name="port">The port number for the UDP connection.</param>
    ''' <param name="prot">The protocol of the connection.</param>
    Public Event AddUdpConnection(deviceAddr As String, port As Integer, prot As String)

    ''' <summary>
    ''' Event that occurs when a UDP connection is removed.
    ''' </summary>
    ''' <param name="deviceAddr">The device's address.</param>
    ''' <param name="port">The port number.</param>
    ''' <param name="prot">The protocol of the connection.</param>
    Public Event RemoveUdpConnection(deviceAddr As String, port As Integer, prot As String)

    ''' <summary>
    ''' Occurs when a UDP connection is started.
    ''' </summary>
    ''' <param name="deviceAddr">The device address.</param>
    ''' <param name="port">The port number.</param>
    Public Event StartUdpConnection(deviceAddr As String, port As Integer)

    ''' <summary>
    ''' Occurs when a UDP connection is stopped.
    ''' </summary>
    ''' <param name="deviceAddr">The device address for the UDP connection.</param>
    ''' <param name="port">The port number for the UDP connection.</param>
    Public Event StopUdpConnection(deviceAddr As String, port As Integer)

    ''' <summary>
    ''' Occurs when a discovery is started.
    ''' </summary>
    ''' <param name="remoteIp1">The IP address of the first remote host.</param>
    ''' <param name="remoteIp2">The IP address of the second remote host.</param>
    Public Event StartDiscover(remoteIp1 As String, remoteIp2 As String)

    ''' <summary>
    ''' Stops the discovery process.
    ''' </summary>
    Public Event StopDiscover()

    ''' <summary>
    ''' Occurs when the discovered devices list is cleared.
    ''' </summary>
    Public Event ClearDiscoveredDevicesList()

    ''' <summary>
    ''' Starts the SSH connection to the core server.
    ''' </summary>
    ''' <remarks>
    ''' This event is raised when the SSH connection is started.
    ''' </remarks>
    Public Event StartSshConnection()

    ''' <summary>
    ''' Occurs when the SSH connection is stopped.
    ''' </summary>
    Public Event StopSshConnection()

    ''' <summary>
    ''' Occurs when the 'Identify' action is requested for a device.
    ''' </summary>
    ''' <param name="mac">The MAC address of the device.</param>
    ''' <param name="ip">The IP address of the device.</param>
    Public Event IdentifyDevice(mac As String, ip As String)

    ''' <summary>
    ''' Occurs when the IP address of a device is changed.
    ''' </summary>
    ''' <param name="mac">The MAC address of the device.</param>
    ''' <param name="ip">The old IP address of the device.</param>
    ''' <param name="newIP">The new IP address of the device.</param>
    Public Event ChangeDeviceIP(mac As String, ip As String, newIP As String)

    ''' <summary>
    ''' Occurs when a factory reset of a device is requested.
    ''' </summary>
    Public Event DeviceFactoryReset(mac As String, ip As String)

    ''' <summary>
    ''' Represents an event that is raised when the web settings page for EVAC settings is opened.
    ''' </summary>
    Public Event OpenEvacSettingsWeb()

    ''' <summary>
    ''' Occurs when the Evac Control Web page is opened or clicked on.
    ''' </summary>
    Public Event OpenEvacControlWeb()

    ''' <summary>
    ''' Represents an event that updates the state of L4Streams.
    ''' </summary>
    Public Event UpdateL4StreamsState()

    ''' <summary>
    ''' Initializes the form and sets up the necessary event handlers and customization.
    ''' </summary>
    Private Sub frmUserCoreConnectionClass_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' This attaches a second CellPainting handler. The Handles-based
        ' DiscoverDeviceGrid_CellPainting was attached in InitializeComponent, so it runs first.
        ' That means this painter sees e.Handled already set to True for every data cell.
        AddHandler DiscoverDeviceGrid.CellPainting, AddressOf CheckBoxCellPainter.PaintCheckBoxCell
        AddHandler FilterTextBox.TextChanged, AddressOf FilterTextBox_TextChanged
        AddHandler ClearFilterButton.Click, AddressOf ClearFilterButton_Click
        AddHandler FilterTextBox.KeyDown, AddressOf FilterTextBox_KeyDown
        AddHandler FilterTextBox.KeyPress, AddressOf FilterTextBox_KeyPress
        AddHandler DiscoverDeviceGrid.ColumnHeaderMouseClick, AddressOf DiscoverDeviceGrid_ColumnHeaderMouseClick
        AddHandler DiscoverDeviceGrid.KeyDown, AddressOf DiscoverDeviceGrid_KeyDown
        ' Timer
        filterDelayTimer = New System.Windows.Forms.Timer With {
            .Interval = 300
        }
        ' Debounce for filtering: typing that lengthens the filter restarts this
        ' 300 ms timer, so a burst of keystrokes causes one filter pass.
        AddHandler filterDelayTimer.Tick, AddressOf FilterDelayTimer_Tick
        ' when opening, focus search field
        Me.BeginInvoke(New Action(Sub()
                                      ' Runs on a later message. A Focus call made directly during
                                      ' Load has no effect because the form is not yet visible.
                                      FilterTextBox.Focus()
                                  End Sub))

    End Sub

    Private Sub DisconnectButton_Click(sender As Object, e As EventArgs) Handles DisconnectButton.Click
        RaiseEvent UserCoreDisconnect()
    End Sub

    Private Sub ClearDiscoveredButton_Click(sender As Object, e As EventArgs) Handles ClearDiscoveredButton.Click
        RaiseEvent ClearDiscoveredDevicesList()
    End Sub

    Private Sub StartSshButton_Click(sender As Object, e As EventArgs) Handles StartSshButton.Click
        RaiseEvent StartSshConnection()
    End Sub

    Private Sub StopSshButton_Click(sender As Object, e As EventArgs) Handles StopSshButton.Click
        RaiseEvent StopSshConnection()
    End Sub

    Private Sub UdpAddButton_Click(sender As Object, e As EventArgs) Handles UdpAddButton.Click
        If DiscoverDeviceGrid.SelectedRows.Count = 1 Then
            ' Acts only when exactly one row is selected. The port is always 60000 here, unlike
            ' the grid button path, which uses the row's own port.
            RaiseEvent AddUdpConnection(DiscoverDeviceGrid.SelectedRows(0).Cells(DiscoverIpAddressColumn.Index).Value, L4ToGrpcClient.cDEFAULT_PORT_MELDAREL_DEVICES, DiscoverDeviceGrid.SelectedRows(0).Cells(DiscoverOpenRemoteProtocolColumn.Index).Value)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors UdpAddButton_Click with the same fixed port and the protocol from the row.
    ''' </summary>
    Private Sub UdpRemoveButton_Click(sender As Object, e As EventArgs) Handles UdpRemoveButton.Click
        If DiscoverDeviceGrid.SelectedRows.Count = 1 Then
            RaiseEvent RemoveUdpConnection(DiscoverDeviceGrid.SelectedRows(0).Cells(DiscoverIpAddressColumn.Index).Value, L4ToGrpcClient.cDEFAULT_PORT_MELDAREL_DEVICES, DiscoverDeviceGrid.SelectedRows(0).Cells(DiscoverOpenRemoteProtocolColumn.Index).Value)
        End If
    End Sub


    Private Sub EvacSettingsWebButton_Click(sender As Object, e As EventArgs) Handles EvacSettingsWebButton.Click
        RaiseEvent OpenEvacSettingsWeb()
    End Sub

    Private Sub EvacControlWebButton_Click(sender As Object, e As EventArgs) Handles EvacControlWebButton.Click
        RaiseEvent OpenEvacControlWeb()
    End Sub

    ''' <summary>
    ''' Searches the DiscoverDeviceGrid for the device with the given IP address and updates its L4 cloud port value.
    ''' </summary>
    ''' <param name="matchValue">The IP address of the device to update.</param>
    ''' <param name="newValue">The value to be set in the L4 cloud port column.</param>
    Friend Sub UpdateDeviceField(matchValue As String, newValue As String)

        ' Can be called from any thread. Invoke runs the update on the UI thread and blocks the
        ' caller until it finishes.
        If Me.InvokeRequired Then
            Me.Invoke(New Callback(Sub() UpdateDeviceField(matchValue, newValue)))
            Return
        End If

        ' Iterate through the DataGridView rows and update the value if the IP address matches
        For Each dgvr As DataGridViewRow In DiscoverDeviceGrid.Rows
            ' Only the first row with this IP is updated. Other rows for the same address, for
            ' example a second port of the same device, keep their value.
            If dgvr.Index >= 0 AndAlso dgvr.Cells(DiscoverIpAddressColumn.Index).Value = matchValue Then
                dgvr.Cells(DiscoverL4CloudPortColumn.Index).Value = newValue
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles the click events of the DiscoverDeviceGrid DataGridView. This method is triggered when the user clicks on a cell in the DataGridView.
    ''' </summary>
    ''' <param name="sender">The DataGridView that triggered the event.</param>
    ''' <param name="e">The <see cref="DataGridViewCellEventArgs"/> instance containing the event data.</param>
    Private Sub DiscoverDeviceGrid_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DiscoverDeviceGrid.CellClick, DiscoverDeviceGrid.CellContentClick

        ' Wired to both CellClick and CellContentClick, so one click on the button text runs this
        ' twice. The first run adds the key to _openableRemotePorts and keeps it for 300 ms. The
        ' second run finds the key and returns, so each click opens or closes only once. The
        ' Enter-key handlers also call this method directly, and the same rules apply to them.
        Dim keyString As String

        ' Check that a valid cell (not a header) was clicked.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex = DiscoverOpenUdpCloudPortColumn.Index Then

            ' Starts empty so the Catch can always call Remove. Removing a key that was never
            ' added does nothing.
            keyString = String.Empty

            ' Put cursor to Busy and handle the remote port management
            Try

                Dim savedCursor As Cursor

                If DiscoverDeviceGrid(e.ColumnIndex, e.RowIndex).Value Is Nothing Then
                    Return
                End If

                If DiscoverDeviceGrid(DiscoverOpenRemoteProtocolColumn.Index, e.RowIndex).Value Is Nothing Then
                    Return
                End If
                ' Lowercased so it matches the _LOWER protocol constants used below.
                Dim remotePortProtocol As String = DiscoverDeviceGrid(DiscoverOpenRemoteProtocolColumn.Index, e.RowIndex).Value.ToString.ToLower()

                If DiscoverDeviceGrid(DiscoverOpenRemotePortColumn.Index, e.RowIndex).Value Is Nothing Then
                    Return
                End If
                Dim remotePortObject As Object = DiscoverDeviceGrid(DiscoverOpenRemotePortColumn.Index, e.RowIndex).Value
                Dim remotePort As Integer = 0

                If Not Integer.TryParse(remotePortObject.ToString(), remotePort) Then
                    Return
                End If

                ' A zero port means the row has no port to forward. CellPainting also leaves such
                ' cells plain.
                If remotePort = 0 Then
                    Return
                End If

                If DiscoverDeviceGrid(DiscoverIpAddressColumn.Index, e.RowIndex).Value Is Nothing Then
                    Return
                End If

                Dim deviceAddress As String = DiscoverDeviceGrid(DiscoverIpAddressColumn.Index, e.RowIndex).Value.ToString()

                If String.IsNullOrEmpty(deviceAddress) Then
                    Return
                End If
                ' One key per address, port and protocol, so different ports on the same device
                ' can be switched independently.
                keyString = String.Format(StringTable.GetText233(), deviceAddress, remotePort, remotePortProtocol)

                ' Use a lock to ensure that only one operation for the same key is executed at a time.
                SyncLock lockOpenableRemotePorts
                    ' If the key is still in the set, an earlier action on the same address, port
                    ' and protocol is still inside its 300 ms hold, so this click is dropped.
                    If _openableRemotePorts.Contains(keyString) Then
                        Return
                    End If
                    _openableRemotePorts.Add(keyString)
                End SyncLock


                ' The text on the button decides between the open branch and the close branch
                ' below. A cell text matching neither branch raises nothing, but the key is still
                ' held for 300 ms.
                Dim buttonText As String = DiscoverDeviceGrid(e.ColumnIndex, e.RowIndex).Value.ToString()
                Dim l4CloudPortString As String = String.Empty

                If DiscoverDeviceGrid(DiscoverL4CloudPortColumn.Index, e.RowIndex).Value IsNot Nothing Then
                    l4CloudPortString = DiscoverDeviceGrid(DiscoverL4CloudPortColumn.Index, e.RowIndex).Value.ToString()
                End If

                ' Store the current cursor
                savedCursor = DiscoverDeviceGrid.Cursor
                ' Cursor Busy
                DiscoverDeviceGrid.Cursor = Cursors.WaitCursor

                ' Opening is skipped when the cloud port cell already holds a value other than
                ' StringTable.GetText19(). The key is released at once so a later click is not
                ' blocked.
                If buttonText = StringTable.GetText21() Then
                    If Not String.IsNullOrEmpty(l4CloudPortString) AndAlso l4CloudPortString <> StringTable.GetText19() Then
                        DiscoverDeviceGrid.Cursor = savedCursor
                        SyncLock lockOpenableRemotePorts
                            _openableRemotePorts.Remove(keyString)
                        End SyncLock
                        Return
                    End If

                    ' TCP, HTTP and HTTPS all go through the TCP event. Only the UDP protocol
                    ' raises the UDP event.
                    If remotePortProtocol = L4ToGrpcClient.cPROT_L4_TCP_LOWER _
                    Or remotePortProtocol = L4ToGrpcClient.cPROT_L4_HTTP_LOWER _
                    Or remotePortProtocol = L4ToGrpcClient.cPROT_L4_HTTPS_LOWER Then

                        RaiseEvent AddTcpConnection(deviceAddress, remotePort, remotePortProtocol)
                    ElseIf remotePortProtocol = L4ToGrpcClient.cPROT_L4_UDP_LOWER Then

                        RaiseEvent AddUdpConnection(deviceAddress, remotePort, remotePortProtocol)
                    End If

                ElseIf buttonText = StringTable.GetText20() Then

                    ' Nothing to close while the cloud port cell is empty. The key is released
                    ' immediately.
                    If String.IsNullOrEmpty(l4CloudPortString) Then
                        DiscoverDeviceGrid.Cursor = savedCursor
                        SyncLock lockOpenableRemotePorts
                            _openableRemotePorts.Remove(keyString)
                        End SyncLock
                        Return
                    End If

                    If remotePortProtocol = L4ToGrpcClient.cPROT_L4_TCP_LOWER _
                    Or remotePortProtocol = L4ToGrpcClient.cPROT_L4_HTTP_LOWER _
                    Or remotePortProtocol = L4ToGrpcClient.cPROT_L4_HTTPS_LOWER Then

                        RaiseEvent RemoveTcpConnection(deviceAddress, remotePort, remotePortProtocol)
                    ElseIf remotePortProtocol = L4ToGrpcClient.cPROT_L4_UDP_LOWER Then

                        RaiseEvent RemoveUdpConnection(deviceAddress, remotePort, remotePortProtocol)
                    End If
                End If

                ' Restore the cursor and release the key after a short delay
                Task.Run(Sub()
                             ' The key and the wait cursor are released 300 ms after the event is
                             ' raised. This debounces repeated clicks. The sleep runs on a pool
                             ' thread so the UI keeps pumping, and the release is marshalled back
                             ' with Invoke.
                             System.Threading.Thread.Sleep(300)
                             Me.Invoke(New Callback(Sub()
                                                        DiscoverDeviceGrid.Cursor = savedCursor
                                                        SyncLock lockOpenableRemotePorts
                                                            _openableRemotePorts.Remove(keyString)
                                                        End SyncLock
                                                    End Sub))
                         End Sub)
            Catch ex As Exception
                ' On any failure the cursor goes to Default, not to the saved cursor, and the key
                ' is released so the row can be clicked again.
                DiscoverDeviceGrid.Cursor = Cursors.Default
                ' Remove from SyncLock set
                SyncLock lockOpenableRemotePorts
                    _openableRemotePorts.Remove(keyString)
                End SyncLock
            End Try

        End If

    End Sub

    ''' <summary>
    ''' The control CopyContextMenu was last shown for.
    ''' </summary>
    Private _copyMenuSource As Control

    ''' <summary>
    ''' Handles the MouseClick event of the DiscoverDeviceGrid DataGridView.
    ''' </summary>
    ''' <param name="sender">The object that raised the event.</param>
    ''' <param name="e">The MouseEventArgs that contains the event data.</param>
    Private Sub DiscoverDeviceGrid_MouseClick(sender As Object, e As MouseEventArgs) Handles DiscoverDeviceGrid.MouseClick
        ' A right-click on a non-empty L4 cloud port cell fills both menu tags before showing the
        ' menu. Menu_Click later reads these tags, not the grid.
        If e.Button = MouseButtons.Right Then ' Right button
            Dim hti As DataGridView.HitTestInfo = DiscoverDeviceGrid.HitTest(e.Location.X, e.Location.Y)

            ' Check that the click is on a valid row and a valid clickable cell
            If hti.RowIndex >= 0 AndAlso hti.ColumnIndex = DiscoverL4CloudPortColumn.Index AndAlso _
       DiscoverDeviceGrid(hti.ColumnIndex, hti.RowIndex).Value IsNot Nothing AndAlso _
       DiscoverDeviceGrid(hti.ColumnIndex, hti.RowIndex).Value <> String.Empty Then
                ' The port item's Tag keeps the raw cloud port text. The endpoint item's Tag gets
                ' a protocol-specific prefix from StringTable in front of it.
                Dim cloudPortText As String = CType(DiscoverDeviceGrid(hti.ColumnIndex, hti.RowIndex).Value, String)
                CopyConnectionPortItem.Tag = cloudPortText
                ' Reads the member named by StringTable.GetText234() from the protocol cell value
                ' by late binding. It is compared with the _UPPER constants, unlike the lowercase
                ' comparison in the cell click handler.
                Dim protocol As Object = CallByName(DiscoverDeviceGrid(DiscoverOpenRemoteProtocolColumn.Index, hti.RowIndex).Value, StringTable.GetText234(), CallType.Get)

                If protocol = L4ToGrpcClient.cPROT_L4_TCP_UPPER OrElse protocol = L4ToGrpcClient.cPROT_L4_UDP_UPPER Then
                    CopyConnectionEndpointItem.Tag = StringTable.GetText235() & cloudPortText
                ElseIf protocol = L4ToGrpcClient.cPROT_L4_HTTP_UPPER Then
                    CopyConnectionEndpointItem.Tag = StringTable.GetText236() & cloudPortText
                ElseIf protocol = L4ToGrpcClient.cPROT_L4_HTTPS_UPPER Then
                    CopyConnectionEndpointItem.Tag = StringTable.GetText237() & cloudPortText
                Else
                    ' An unknown protocol leaves the Tag empty. Menu_Click then falls back to the
                    ' StringTable.GetText235() prefix plus the port.
                    CopyConnectionEndpointItem.Tag = String.Empty
                End If

                ' Show the context menu at the clicked point
                _copyMenuSource = DiscoverDeviceGrid
                CopyContextMenu.Show(DiscoverDeviceGrid, e.Location)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the opening event of the ContextMenuStrip.
    ''' </summary>
    ''' <param name="sender">The object that raised the event.</param>
    ''' <param name="e">The event data.</param>
    Private Sub CopyContextMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles CopyContextMenu.Opening

    End Sub

    ''' <summary>
    ''' Handles the click event of the label SshCloudPortValue.
    ''' </summary>
    ''' <param name="sender">The object that raised the event.</param>
    ''' <param name="e">The MouseEventArgs object that contains the event data.</param>
    Private Sub SshCloudPortValue_MouseClick(sender As Object, e As MouseEventArgs) Handles SshCloudPortValue.MouseClick
        ' The shared menu opens here only while a port is shown. Menu_Click reads this label's
        ' text directly instead of the tags.
        If e.Button = MouseButtons.Right AndAlso SshCloudPortValue.Text <> String.Empty Then
            _copyMenuSource = SshCloudPortValue
            CopyContextMenu.Show(SshCloudPortValue, e.Location)
        End If
    End Sub

    ''' <summary>
    ''' Handles the event when a menu item is clicked in the context menu.
    ''' </summary>
    ''' <param name="sender">The sender of the event.</param>
    ''' <param name="e">The event data.</param>
    Private Sub Menu_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CopyConnectionPortItem.Click, CopyConnectionEndpointItem.Click
        ' SourceControl tells which control opened the shared menu, the SSH label or the grid.
        ' Mono's Show(control, point) leaves it unset, so the control the menu was shown for
        ' stands in for it there.
        Dim source As Control = If(CopyContextMenu.SourceControl, _copyMenuSource)
        Try
            If sender.Equals(CopyConnectionPortItem) Then

                If source.Equals(SshCloudPortValue) Then
                    Clipboard.SetText(SshCloudPortValue.Text)
                ElseIf source.Equals(DiscoverDeviceGrid) Then
                    Clipboard.SetText(CopyConnectionPortItem.Tag)
                End If

            ElseIf sender.Equals(CopyConnectionEndpointItem) Then
                If source.Equals(SshCloudPortValue) Then
                    Clipboard.SetText(StringTable.GetText235() & SshCloudPortValue.Text)
                ElseIf source.Equals(DiscoverDeviceGrid) Then
                    If CopyConnectionEndpointItem.Tag Is Nothing OrElse CopyConnectionEndpointItem.Tag = String.Empty Then
                        Clipboard.SetText(StringTable.GetText235() + CopyConnectionPortItem.Tag)
                    Else
                        Clipboard.SetText(CopyConnectionEndpointItem.Tag)
                    End If
                End If
            End If
        Catch ex As ExternalException

            ' Clipboard.SetText raises ExternalException when the clipboard cannot be opened, for
            ' example while another process holds it. Only that case shows this message. Other
            ' exceptions are not caught here.
            CustomMessageBox.ShowCustomMessageBox(StringTable.GetText238(), Me.Text, CustomMessageBox.CustomMessageBoxButtons.OK, CustomMessageBox.CustomMessageBoxIcon.Error, Me, CustomMessageBox.CustomMessageBoxDefaultButton.Button1)

        End Try
    End Sub

    ''' <summary>
    ''' Handles the CellPainting event of the DiscoverDeviceGrid DataGridView.
    ''' </summary>
    ''' <param name="sender">The object raising the event.</param>
    ''' <param name="e">The DataGridViewCellPaintingEventArgs instance containing the event data.</param>
    Private Sub DiscoverDeviceGrid_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles DiscoverDeviceGrid.CellPainting

        ' Check if the row index is valid (greater than -1) before formatting cells.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            ' Instead of directly accessing the cell, paint it selectively
            e.Paint(e.CellBounds, DataGridViewPaintParts.All And (Not DataGridViewPaintParts.Focus))
            ' Every data cell is painted without the focus rectangle and marked handled. The
            ' column-specific branches below paint over this default.
            e.Handled = True
        End If

        ' Here the code will handle the painting of buttons, if the row index is valid (greater than -1).
        If e.RowIndex >= 0 Then

            If e.ColumnIndex = DiscoverOpenUdpCloudPortColumn.Index Then

                ' Check whether the cell contains valid content before drawing the button.
                If String.IsNullOrEmpty(e.FormattedValue) Then

                    ' Instead of directly accessing the cell, paint it selectively
                    e.Paint(e.CellBounds, DataGridViewPaintParts.All And (Not DataGridViewPaintParts.Focus))
                    e.Handled = True

                    Return
                End If

                ' Determine the background color of the cell.
                Dim backColor As Color = If((e.State And DataGridViewElementStates.Selected) = DataGridViewElementStates.Selected, e.CellStyle.SelectionBackColor, e.CellStyle.BackColor)

                ' Draw the background using the determined color.
                Using bkgrBrush = New SolidBrush(backColor)
                    e.Graphics.FillRectangle(bkgrBrush, e.CellBounds)
                End Using

                ' Paint the cell's border.
                e.Paint(e.CellBounds, DataGridViewPaintParts.Border)

                ' Calculate the button bounds, centered vertically with a maximum height
                Dim buttonWidth As Integer = e.CellBounds.Width - 8
                ' The button is inset 4 px on each side and its height is capped at 23. Example:
                ' an 80x40 cell gives a 72x23 button at X+4, Y+8. An 80x25 cell gives a height of
                ' 17 at Y+4.
                Dim buttonHeight As Integer = Math.Min(23, e.CellBounds.Height - 8)
                Dim buttonX As Integer = e.CellBounds.X + 4
                Dim buttonY As Integer = e.CellBounds.Y + (e.CellBounds.Height - buttonHeight) \ 2

                Dim buttonBounds As New Rectangle(buttonX, buttonY, buttonWidth, buttonHeight)

                ' Set the normal button state for rendering.
                Dim state As VisualStyles.PushButtonState = VisualStyles.PushButtonState.Normal

                ' Draw the button using ButtonRenderer.
                ButtonRenderer.DrawButton(e.Graphics, buttonBounds, e.FormattedValue.ToString(), e.CellStyle.Font, False, state)
                ' The state is always Normal, so the drawn button never shows a pressed or hot
                ' look. Because the cell is handled, the grid's own button is never drawn.
                e.Handled = True
            ElseIf e.ColumnIndex = DiscoverOpenRemotePortColumn.Index Then
                If e.FormattedValue = 0 Then ' Number only for positive Integer - SYSTEM.INT32 = 0 
                    ' Instead of directly accessing the cell, paint it selectively
                    e.Paint(e.CellBounds, DataGridViewPaintParts.All And (Not DataGridViewPaintParts.Focus))
                    e.Handled = True
                    Return
                End If
            ElseIf e.ColumnIndex = DiscoverOpenRemoteProtocolColumn.Index Then
                ' The protocol cell is hidden together with the port: it checks the port cell of
                ' the same row.
                If DiscoverDeviceGrid(DiscoverOpenRemotePortColumn.Index, e.RowIndex).FormattedValue = 0 Then ' Number only for positive Integer - SYSTEM.INT32 = 0
                    ' Instead of directly accessing the cell, paint it selectively
                    e.Paint(e.CellBounds, DataGridViewPaintParts.All And (Not DataGridViewPaintParts.Focus))
                    e.Handled = True
                    Return
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the Tick event of the streams state timer.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">An EventArgs that contains the event data.</param>
    Private Sub StreamsStateTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles StreamsStateTimer.Tick
        ' The timer is stopped before raising the event and restarted after it. Ticks therefore
        ' cannot pile up behind a slow handler, and the 1000 ms interval counts from the end of
        ' each update.
        StreamsStateTimer.Stop()

        RaiseEvent UpdateL4StreamsState()
        StreamsStateTimer.Start()
    End Sub

    ''' <summary>
    ''' Handles the change of visibility of the form.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">An EventArgs that contains the event data.</param>
    Private Sub frmUserCoreConnectionClass_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        ' Each time the form is shown, the scroll position is reset before the panel height is
        ' measured. Child Top values in an auto-scroll panel move with the scroll offset, so
        ' measuring first would give wrong bottoms. The streams timer runs only while the form is
        ' visible.
        If Me.Visible Then
            ' Reset scroll position to top
            ResetScrollPosition()

            ' Update the state of the scroll bars
            UpdateScrollBarState()

            ' Clear filter fields
            ClearFilterFields()

            ' when opening, focus search field
            Me.BeginInvoke(New Action(Sub()
                                          FilterTextBox.Focus()
                                      End Sub))

            ' start timer observer data
            StreamsStateTimer.Start()
        Else
            ' stop timer observer data
            StreamsStateTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Resets the scroll position of the CoreConnectionScrollPanel.
    ''' </summary>
    Private Sub ResetScrollPosition()
        If CoreConnectionScrollPanel IsNot Nothing Then
            CoreConnectionScrollPanel.AutoScrollPosition = New Point(0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Updates the state of the scroll bar visibility on the panel control.
    ''' </summary>
    Private Sub UpdateScrollBarState()
        If CoreConnectionScrollPanel IsNot Nothing Then
            Try
                Dim maxBottom As Integer = 0
                Dim visibleControlCount As Integer = 0

                ' Search for the maximum top+height among the visible controls
                For Each ctrl As Control In CoreConnectionScrollPanel.Controls
                    If ctrl.Visible Then
                        visibleControlCount += 1
                        ' Example: the SSH group box at Top 553 with Height 167 gives 720. Adding
                        ' 20 gives 740, which exceeds a client height of 693, so
                        ' scrollPanelMaxHeight (764) is used.
                        Dim controlBottom As Integer = ctrl.Top + ctrl.Height
                        If controlBottom > maxBottom Then
                            maxBottom = controlBottom
                        End If
                    End If
                Next

                ' Manages the case of zero visible controls
                If visibleControlCount = 0 Then
                    ' With no visible controls there is nothing to measure, and the height stays
                    ' as it is.
                    Return
                End If

                ' Calculate the required height
                Dim requiredHeight As Integer = maxBottom + 20

                ' Get the available height
                Dim availableHeight As Integer = CoreConnectionScrollPanel.ClientSize.Height

                ' If the required height fits in available height
                If requiredHeight <= availableHeight Then

                    ' Set the new height to the panel
                    CoreConnectionScrollPanel.Height = requiredHeight
                Else
                    ' Otherwise use the maximum height of the panel
                    CoreConnectionScrollPanel.Height = scrollPanelMaxHeight

                End If

            Catch ex As Exception
                ' There was an error calculating the required height. Uses the maximum height.
                CoreConnectionScrollPanel.Height = scrollPanelMaxHeight

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Updates the visibility of the scrollbar in the panel.
    ''' </summary>
    ''' <remarks>
    ''' This method processes the existing message queue to free the UI and update the state of the scrollbar in the panel.
    ''' </remarks>
    Public Sub UpdateScrollBarVisibility()
        ' Process the existing message queue to free the UI
        Application.DoEvents()

        ' Update the state of the scrollbar in the panel
        UpdateScrollBarState()
    End Sub

    Public Sub AdjustControlsWidthByProfile(ByVal isManufacturer As Boolean)
        Try
            If isManufacturer Then
                ' If is USER_ADMIN_MANUFACTURER, set width fixed to 125
                ' SET WIDTH CONTROLS
                SetWidthControls(125)

            Else
                ' Example: a client width of 169 gives 155. When the vertical scroll bar is shown,
                ' the client width is smaller by the width of the bar.
                Dim controlsWidth As Integer = CoreConnectionScrollPanel.ClientSize.Width - 14

                ' SET WIDTH CONTROLS
                SetWidthControls(controlsWidth)
            End If

        Catch ex As Exception
            ' The controls do not exist
        End Try
    End Sub

    ''' <summary>
    ''' The value labels and web buttons get the given width, while the Disconnect button and the
    ''' SSH group box get one pixel more. The controls inside the group box are narrower so they fit
    ''' within its border. Example: 125 gives 116 for the labels and Stop button, and 119 for the
    ''' Start button.
    ''' </summary>
    Private Sub SetWidthControls(Width As Integer)
        ' Set dimension fixed if is ADMIN to 125, otherwise the value is calculated from the width of the panel
        SystemNameValue.Width = Width
        SystemAccountValue.Width = Width
        SerialNumberValue.Width = Width
        SystemModelValue.Width = Width
        ProjectValue.Width = Width
        LocationValue.Width = Width
        CountryValue.Width = Width
        UserValue.Width = Width
        UserAccountValue.Width = Width
        ProfileValue.Width = Width
        CoreConnectionStatusShow.Width = Width
        DisconnectButton.Width = Width + 1
        EvacSettingsWebButton.Width = Width
        EvacControlWebButton.Width = Width
        ' A hidden SSH group keeps its old widths until this is called again while it is visible.
        If SshGroupBox.Visible Then
            SshGroupBox.Width = Width + 1
            SshCloudPortValue.Width = Width - 9
            StartSshButton.Width = Width - 6
            SshConnStatusValue.Width = Width - 9
            StopSshButton.Width = Width - 9
        End If


    End Sub

    ''' <summary>
    ''' _filterText changes only when a filter is applied, so the comparison is with the last
    ''' applied text, not the previous keystroke. Deleting text filters at once. Lengthening waits
    ''' 300 ms after the last keystroke. Example: "ab" is applied, "abc" is typed, then "c" is
    ''' deleted before the tick. Length 2 is not less than 2, so the timer restarts and the filter
    ''' is not reapplied at once.
    ''' </summary>
    Private Sub FilterTextBox_TextChanged(sender As Object, e As EventArgs)
        Try
            ' Get normalized text
            Dim filter As String = FilterTextBox.Text.Trim().ToLower()
            ' When the filter is deleted or shortened
            If filter.Length < _filterText.Length OrElse
                String.IsNullOrEmpty(filter) Then
                filterDelayTimer?.Stop()
                _filterText = filter
                ApplyFilter()
            Else
                ' When the filter is longer
                If filterDelayTimer IsNot Nothing Then
                    filterDelayTimer.Stop()
                    filterDelayTimer.Start()
                End If
            End If

        Catch ex As Exception
            ' Filter handling error

        End Try
    End Sub

    ''' <summary>
    ''' Stopped first, which makes the timer fire once per pause in typing.
    ''' </summary>
    Private Sub FilterDelayTimer_Tick(sender As Object, e As EventArgs)
        Try
            filterDelayTimer?.Stop()
            ' Reads the box again at tick time so the text typed last is the text applied.
            _filterText = FilterTextBox.Text.Trim().ToLower()
            ApplyFilter()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds from MainForm's _discoveredDevices each time, then filters, re-sorts, rebinds and restores
    ''' the selected row by device key. A missing or empty dictionary returns before the grid is
    ''' touched, so the grid keeps the rows it already shows.
    ''' </summary>
    Private Sub ApplyFilter()
        Try

            ' Check that the discovered devices list exists and has data
            If My.Forms.m_MainForm Is Nothing OrElse My.Forms.MainForm._discoveredDevices Is Nothing OrElse
                My.Forms.MainForm._discoveredDevices.Count <= 0 Then
                Return
            End If

            ' Save the complete list for future filters
            _allDiscoveredDevices = My.Forms.MainForm._discoveredDevices.Values.ToList()

            ' Pause the timer while the source list is loaded
            _timerPaused = True

            ' Store data about the selected device for its identification after filtering
            Dim selectedDeviceInfo As String = String.Empty

            If DiscoverDeviceGrid.SelectedRows.Count > 0 Then
                Dim selectedRow As DataGridViewRow = DiscoverDeviceGrid.SelectedRows(0)

                ' Get the CoreDiscoveredDeviceV1 object bound to the selected row
                If selectedRow.DataBoundItem IsNot Nothing Then
                    Dim selectedDevice As CoreDiscoveredDeviceV1 = DirectCast(selectedRow.DataBoundItem, CoreDiscoveredDeviceV1)

                    ' Create a unique identifier for the selected device
                    selectedDeviceInfo = GetUniqueDeviceKey(selectedDevice)
                End If
            End If

            ' Apply filter to the original list
            Dim filteredList As List(Of CoreDiscoveredDeviceV1)

            ' _filterText is already trimmed and lowercased. Each text field is lowercased for a
            ' case-insensitive substring match, and fields that are Nothing never match.
            If String.IsNullOrEmpty(_filterText) Then
                ' A copy, so sorting the result never reorders _allDiscoveredDevices.
                filteredList = _allDiscoveredDevices.ToList() ' Show everything if the filter is empty
            Else
                ' Apply filter based on model, description, IP and the other text fields
                filteredList = _allDiscoveredDevices.Where(Function(d) (d.Model IsNot Nothing AndAlso d.Model.ToLower().Contains(_filterText)) OrElse
                                            (d.Description IsNot Nothing AndAlso d.Description.ToLower().Contains(_filterText)) OrElse
                                            (d.IP IsNot Nothing AndAlso d.IP.ToLower().Contains(_filterText)) OrElse
                                            (d.MAC IsNot Nothing AndAlso d.MAC.ToLower().Contains(_filterText)) OrElse
                                            (d.FW IsNot Nothing AndAlso d.FW.ToLower().Contains(_filterText)) OrElse
                                            (d.SN IsNot Nothing AndAlso d.SN.ToLower().Contains(_filterText)) OrElse
                                            (d.DevicePort IsNot Nothing AndAlso d.DevicePort.ToString.Contains(_filterText)) OrElse
                                            (d.DeviceProtocol IsNot Nothing AndAlso d.DeviceProtocol.ToLower().Contains(_filterText)) OrElse
                                            (d.L4CloudPort IsNot Nothing AndAlso d.L4CloudPort.ToLower().Contains(_filterText))).ToList()
            End If

            ' The current column sort is applied again after filtering. OrderBy is stable, so rows
            ' with equal keys keep the dictionary order.
            If Not String.IsNullOrEmpty(_sortColumn) Then
                If _sortOrder = SortOrder.Ascending Then
                    filteredList = filteredList.OrderBy(Function(d) GetSortValue(d, _sortColumn)).ToList()
                ElseIf _sortOrder = SortOrder.Descending Then
                    filteredList = filteredList.OrderByDescending(Function(d) GetSortValue(d, _sortColumn)).ToList()
                End If
            End If

            ' Suspends layout to avoid flickering while updating
            DiscoverDeviceGrid.SuspendLayout()

            Try
                ' Update the data source and reset the bindings
                If My.Forms.m_MainForm IsNot Nothing AndAlso My.Forms.MainForm._discoveredBinding IsNot Nothing Then
                    My.Forms.MainForm._discoveredBinding.DataSource = filteredList
                    My.Forms.MainForm._discoveredBinding.ResetBindings(False)
                End If

                ' Update sort glyphs after updating the data
                UpdateColumnHeaderSortGlyph()

                ' If there is information about the previously selected device, try to place it in the filtered list
                If Not String.IsNullOrEmpty(selectedDeviceInfo) Then
                    Dim deviceFound As Boolean = False

                    ' Look in the new list of rows for the device that was previously selected
                    For i As Integer = 0 To DiscoverDeviceGrid.Rows.Count - 1
                        Dim row As DataGridViewRow = DiscoverDeviceGrid.Rows(i)

                        ' Get the CoreDiscoveredDeviceV1 object bound to the row
                        If row.DataBoundItem IsNot Nothing Then
                            Dim currentDevice As CoreDiscoveredDeviceV1 = DirectCast(row.DataBoundItem, CoreDiscoveredDeviceV1)

                            ' Rebuild the unique identifier for comparison
                            Dim currentDeviceInfo As String = GetUniqueDeviceKey(currentDevice)

                            If currentDeviceInfo = selectedDeviceInfo Then
                                ' Select the previously selected device
                                DiscoverDeviceGrid.ClearSelection()
                                row.Selected = True
                                DiscoverDeviceGrid.FirstDisplayedScrollingRowIndex = i
                                deviceFound = True
                                Exit For
                            End If
                        End If
                    Next

                    ' If the previous device is no longer in the list, select the first one
                    If Not deviceFound AndAlso DiscoverDeviceGrid.Rows.Count > 0 Then
                        ' If the previously selected device was filtered out, the first row is
                        ' selected so Enter and the arrow keys always have a target.
                        DiscoverDeviceGrid.ClearSelection()
                        DiscoverDeviceGrid.Rows(0).Selected = True
                        DiscoverDeviceGrid.FirstDisplayedScrollingRowIndex = 0
                    End If
                ElseIf DiscoverDeviceGrid.Rows.Count > 0 Then
                    ' If there is no previous selected device information, select the first one
                    DiscoverDeviceGrid.ClearSelection()
                    DiscoverDeviceGrid.Rows(0).Selected = True
                    DiscoverDeviceGrid.FirstDisplayedScrollingRowIndex = 0
                End If
            Finally
                ' Resume layout after updating
                DiscoverDeviceGrid.ResumeLayout()
            End Try

            ' Resume timer after loading
            _timerPaused = False

        Catch ex As Exception
            ' Resume timer in case of error
            _timerPaused = False
        End Try
    End Sub

    ''' <summary>
    ''' Uses the MAC, or the IP when the MAC is empty, then appends port and protocol with the
    ''' StringTable.GetText42() separator. One device exposing two ports gives two different keys,
    ''' so reselection finds the exact row and not just the device.
    ''' </summary>
    Private Function GetUniqueDeviceKey(device As CoreDiscoveredDeviceV1) As String
        Dim key As String

        ' Preferably using the MAC, if available
        If String.IsNullOrEmpty(device.MAC) Then
            key = device.IP
        Else
            key = device.MAC
        End If

        key &= StringTable.GetText42() & device.DevicePort & StringTable.GetText42() & device.DeviceProtocol

        Return key
    End Function

    Private Sub ClearFilterButton_Click(sender As Object, e As EventArgs)
        Try
            ' Clear filter field
            FilterTextBox.Text = String.Empty

            ' Disables filter timer to prevent dual filtration
            filterDelayTimer?.Stop()
            _filterText = String.Empty

            ' activated again when deleting the filter, to prevent dual filtration
            _timerPaused = False
            ' Runs even when the box was already empty, because in that case setting Text raises
            ' no TextChanged.
            ApplyFilter()

            ' focus search field
            Me.BeginInvoke(New Action(Sub()
                                          FilterTextBox.Focus()
                                      End Sub))

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Enter first applies a pending filter, then acts on the selected row as a click on its button
    ''' would. Up and Down move the grid selection while focus stays in the box.
    ''' </summary>
    Private Sub FilterTextBox_KeyDown(sender As Object, e As KeyEventArgs)
        ' Check if the key pressed is Enter
        If e.KeyCode = Keys.Enter Then
            ' Stop the filter timer if it is active and apply the filter immediately
            If filterDelayTimer IsNot Nothing AndAlso filterDelayTimer.Enabled Then
                ' The timer is enabled only while a lengthened filter is still waiting, so this
                ' runs only when the shown rows are out of date.
                filterDelayTimer.Stop()
                _filterText = FilterTextBox.Text.Trim().ToLower()
                ApplyFilter()
            End If

            ' Check if we have rows in the table and active selection
            If DiscoverDeviceGrid.SelectedRows.Count > 0 Then
                Dim rowIndex As Integer = DiscoverDeviceGrid.SelectedRows(0).Index

                ' Check that the connection button column exists and the row is valid
                If rowIndex >= 0 AndAlso DiscoverOpenUdpCloudPortColumn.Index >= 0 Then
                    ' Check that the row is a valid one (not a header)
                    Dim cellValue As Object = DiscoverDeviceGrid(DiscoverOpenUdpCloudPortColumn.Index, rowIndex).Value

                    ' Execute the cell click action if there is valid data
                    If cellValue IsNot Nothing AndAlso Not String.IsNullOrEmpty(cellValue.ToString()) Then
                        ' This goes through the same handler as a mouse click, so the key, the 300
                        ' ms hold and the open/close rules all apply.
                        DiscoverDeviceGrid_CellClick(DiscoverDeviceGrid, New DataGridViewCellEventArgs(DiscoverOpenUdpCloudPortColumn.Index, rowIndex))
                    End If
                End If
            End If
            ' Prevent the Enter key from propagating
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

        ' Handle navigation using arrow keys while keeping focus
        If e.KeyCode = Keys.Up Then
            e.Handled = True
            NavigateRows(-1)
            Return
        End If

        If e.KeyCode = Keys.Down Then
            e.Handled = True
            NavigateRows(1)
            Return
        End If
    End Sub

    Private Sub FilterTextBox_KeyPress(sender As Object, e As KeyPressEventArgs)

        ' Check if the character being typed is a carriage return
        If e.KeyChar = ChrW(Keys.Return) Then
            e.Handled = True
            ' Stopping further processing to avoid the beep
            Return
        End If
    End Sub

    ''' <summary>
    ''' Wraps in both directions. Example with 5 rows: at row 0, Up goes to row 4, and at row 4,
    ''' Down goes to row 0. With no selection, Down picks row 0 and Up picks row 4.
    ''' </summary>
    Private Sub NavigateRows(direction As Integer)
        Try
            If DiscoverDeviceGrid.Rows.Count = 0 Then
                Return
            End If

            Dim currentIndex As Integer = -1

            If DiscoverDeviceGrid.SelectedRows.Count > 0 Then
                currentIndex = DiscoverDeviceGrid.SelectedRows(0).Index
            End If

            Dim newIndex As Integer = currentIndex + direction

            ' Do rounds in both directions
            If newIndex < 0 Then
                newIndex = DiscoverDeviceGrid.Rows.Count - 1
            ElseIf newIndex >= DiscoverDeviceGrid.Rows.Count Then
                newIndex = 0
            End If

            ' Clear current selection
            DiscoverDeviceGrid.ClearSelection()

            ' Select new row
            DiscoverDeviceGrid.Rows(newIndex).Selected = True

            ' Make sure the selected row is visible
            DiscoverDeviceGrid.FirstDisplayedScrollingRowIndex = newIndex

        Catch ex As Exception

        End Try
    End Sub

    Private Sub DiscoverDeviceGrid_KeyDown(sender As Object, e As KeyEventArgs)
        ' Check if there is a selected record and that the protocol can be OPEN
        If e.KeyCode = Keys.Enter Then
            ' Verify if there is a selected row
            If DiscoverDeviceGrid.SelectedRows.Count > 0 Then
                ' Simulate a click on the cell that contains the action button (OPEN)
                Dim rowIndex As Integer = DiscoverDeviceGrid.SelectedRows(0).Index

                ' Check that the connection button column exists and the row is valid.
                If rowIndex >= 0 AndAlso DiscoverOpenUdpCloudPortColumn.Index >= 0 Then
                    ' Check that the row is a valid one (not a header).
                    Dim cellValue As Object = DiscoverDeviceGrid(DiscoverOpenUdpCloudPortColumn.Index, rowIndex).Value

                    ' Run the click action only if there is valid data.
                    If cellValue IsNot Nothing AndAlso Not String.IsNullOrEmpty(cellValue.ToString()) Then
                        ' Enter in the grid triggers the row action. Handled and SuppressKeyPress
                        ' keep the key from any further processing.
                        DiscoverDeviceGrid_CellClick(DiscoverDeviceGrid, New DataGridViewCellEventArgs(DiscoverOpenUdpCloudPortColumn.Index, rowIndex))
                    End If
                End If
            End If
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Updates the data source with a new filter.
    ''' </summary>
    ''' <param name="newData">The new data to be filtered and applied.</param>
    Public Sub UpdateDataSourceWithFilter(newData As IEnumerable(Of CoreDiscoveredDeviceV1))

        ' Apply the current filter to the new data
        Try

            ' If there is an active filter, simply reapply it
            ApplyFilter()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sorts and binds the whole device list without the text filter. ApplyFilter is the path that
    ''' keeps the filter.
    ''' </summary>
    Public Sub RestoreSortingAfterUpdate()

        Try

            If My.Forms.m_MainForm Is Nothing OrElse My.Forms.MainForm._discoveredBinding Is Nothing OrElse
               My.Forms.MainForm._discoveredBinding.DataSource Is Nothing Then
                Return
            End If

            ' Update the original list with new data
            If My.Forms.MainForm._discoveredDevices IsNot Nothing AndAlso
                My.Forms.MainForm._discoveredDevices.Count > 0 Then

                ' An empty dictionary leaves the previous _allDiscoveredDevices in place.
                _allDiscoveredDevices = My.Forms.MainForm._discoveredDevices.Values.ToList()
            End If

            ' Get the current data from the grid
            Dim deviceList As IEnumerable(Of CoreDiscoveredDeviceV1) = DirectCast(My.Forms.MainForm._discoveredBinding.DataSource, IEnumerable(Of CoreDiscoveredDeviceV1))

            ' If there is no sort, no need to go any further
            If String.IsNullOrEmpty(_sortColumn) Then
                ' Without a sort column nothing is rebound.
                Return
            End If

            ' Store information about the selected device to reselect it later
            Dim selectedDeviceInfo As String = String.Empty

            If DiscoverDeviceGrid.SelectedRows.Count > 0 Then
                Dim selectedRow As DataGridViewRow = DiscoverDeviceGrid.SelectedRows(0)

                If selectedRow.DataBoundItem IsNot Nothing Then
                    Dim selectedDevice As CoreDiscoveredDeviceV1 = DirectCast(selectedRow.DataBoundItem, CoreDiscoveredDeviceV1)
                    selectedDeviceInfo = GetUniqueDeviceKey(selectedDevice)
                End If
            End If

            ' Apply the previous sorting to the complete list
            Dim sortedList As List(Of CoreDiscoveredDeviceV1)

            If _sortOrder = SortOrder.Ascending Then
                sortedList = _allDiscoveredDevices.OrderBy(Function(d) GetSortValue(d, _sortColumn)).ToList()
            ElseIf _sortOrder = SortOrder.Descending Then
                sortedList = _allDiscoveredDevices.OrderByDescending(Function(d) GetSortValue(d, _sortColumn)).ToList()
            Else
                ' SortOrder.None also leaves the binding as it is.
                Return
            End If

            ' Update grid
            DiscoverDeviceGrid.SuspendLayout()
            Try

                ' Assign the sorted list to the DataGridView
                My.Forms.MainForm._discoveredBinding.DataSource = sortedList
                My.Forms.MainForm._discoveredBinding.ResetBindings(False)
                UpdateColumnHeaderSortGlyph()

                ' Reselect the device if it existed
                If Not String.IsNullOrEmpty(selectedDeviceInfo) Then
                    For i As Integer = 0 To DiscoverDeviceGrid.Rows.Count - 1
                        Dim row As DataGridViewRow = DiscoverDeviceGrid.Rows(i)

                        If row.DataBoundItem IsNot Nothing Then
                            Dim currentDevice As CoreDiscoveredDeviceV1 = DirectCast(row.DataBoundItem, CoreDiscoveredDeviceV1)
                            Dim currentDeviceInfo As String = GetUniqueDeviceKey(currentDevice)

                            If currentDeviceInfo = selectedDeviceInfo Then
                                DiscoverDeviceGrid.ClearSelection()
                                row.Selected = True
                                DiscoverDeviceGrid.FirstDisplayedScrollingRowIndex = i
                                Exit For
                            End If
                        End If
                    Next
                End If
            Finally
                DiscoverDeviceGrid.ResumeLayout()
            End Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Does not filter by itself. Setting Text to empty raises TextChanged when the box held text,
    ''' and that handler applies the filter at once.
    ''' </summary>
    Private Sub ClearFilterFields()


        Try

            ' Clear search box
            FilterTextBox.Text = String.Empty

            filterDelayTimer?.Stop()
            _filterText = String.Empty

            ' Reset the timer flag
            _timerPaused = False

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The grid is bound to a plain List, which the DataGridView cannot sort itself, so sorting is
    ''' done here on the list. DataGridViewTextBoxColumn defaults to Automatic sort mode and the
    ''' button column defaults to NotSortable. The check-box column is set to Automatic in the
    ''' designer. Hidden columns never sort. The first click on a column sorts ascending, later
    ''' clicks alternate, and the order never returns to None.
    ''' </summary>
    Private Sub DiscoverDeviceGrid_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs)

        Try
            ' Ignore clicks outside a valid column
            If e.ColumnIndex < 0 Then
                Return
            End If

            ' Takes the information from the DataGridView column
            Dim column As DataGridViewColumn = DiscoverDeviceGrid.Columns(e.ColumnIndex)
            Dim columnName As String = column.Name

            ' Check if the column is sortable
            If Not column.Visible OrElse column.SortMode <> DataGridViewColumnSortMode.Automatic Then Return

            ' Apply Sorting
            If _sortColumn = columnName Then
                ' Toggle between ascending and descending order
                If _sortOrder = SortOrder.Ascending Then
                    _sortOrder = SortOrder.Descending
                Else
                    _sortOrder = SortOrder.Ascending
                End If
            Else
                ' If it's a new column, set ascending order by default
                _sortColumn = columnName
                _sortOrder = SortOrder.Ascending
            End If

            ' Apply sorting to the current list
            UpdateSorting()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Matches on the column Name, so renaming a designer column changes which branch is taken.
    ''' Columns with no case here, such as DiscoverL4CloudPortColumn, return String.Empty for every
    ''' row. All rows then compare equal and keep their current order.
    ''' </summary>
    Private Function GetPropertyValue(device As CoreDiscoveredDeviceV1, columnName As String) As Object
        Select Case columnName
            Case DiscoverModelColumn.Name
                Return If(device.Model, String.Empty)
            Case DiscoverDescriptionColumn.Name
                Return If(device.Description, String.Empty)
            Case DiscoverIpAddressColumn.Name
                Return If(device.IP, String.Empty)
            Case DiscoverMacAddressColumn.Name
                Return If(device.MAC, String.Empty)
            Case DiscoverFwVersionColumn.Name
                Return If(device.FW, String.Empty)
            Case DiscoverSerialNumberColumn.Name
                Return If(device.SN, String.Empty)
            Case DiscoverLastSeenColumn.Name
                Return If(device.LastSeen, String.Empty)
            Case DiscoverOpenRemotePortColumn.Name
                ' Convert the port to an integer to make sorting easier
                Dim portNumber As Integer
                ' A port that does not parse sorts as 0, together with rows that have no port.
                If Integer.TryParse(device.DevicePort, portNumber) Then
                    Return portNumber
                Else
                    Return 0
                End If
            Case DiscoverOpenRemoteProtocolColumn.Name
                Return If(device.DeviceProtocol, String.Empty)
            Case DiscoverExcludedColumn.Name
                Return device.Excluded
            Case DiscoverStreamIsUpColumn.Name
                Return If(device.StreamState, String.Empty)
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Every key for one column has the same type (Integer, or lowercase String, or 0/1 for
    ''' Boolean), which the default object comparer used by OrderBy needs. Ascending puts unchecked
    ''' rows (0) before checked ones (1). A Nothing value stays Nothing and sorts first.
    ''' </summary>
    Private Function GetSortValue(device As CoreDiscoveredDeviceV1, columnName As String) As Object
        Dim value As Object = GetPropertyValue(device, columnName)

        ' Normalize the value so that it can be compared when sorting
        If TypeOf value Is Boolean Then
            Return If(CBool(value), 1, 0)
        ElseIf TypeOf value Is Integer Then
            Return value
        Else
            Return value?.ToString()?.ToLower()
        End If
    End Function

    ''' <summary>
    ''' Unlike RestoreSortingAfterUpdate, this sorts the list currently bound, so an active filter
    ''' stays applied.
    ''' </summary>
    Private Sub UpdateSorting()
        Try

            If My.Forms.m_MainForm Is Nothing OrElse My.Forms.MainForm._discoveredBinding.DataSource Is Nothing Then Return


            ' Gets the information about the selected device to reselect it later
            Dim selectedDeviceInfo As String = String.Empty

            If DiscoverDeviceGrid.SelectedRows.Count > 0 Then
                ' Get the data of the bound object as a CoreDiscoveredDeviceV1 object
                Dim selectedRow As DataGridViewRow = DiscoverDeviceGrid.SelectedRows(0)

                If selectedRow.DataBoundItem IsNot Nothing Then
                    Dim selectedDevice As CoreDiscoveredDeviceV1 = DirectCast(selectedRow.DataBoundItem, CoreDiscoveredDeviceV1)

                    ' Create unique identifier for the selected device
                    selectedDeviceInfo = GetUniqueDeviceKey(selectedDevice)
                End If
            End If

            ' Gets the current data as objects
            Dim deviceList As IEnumerable(Of CoreDiscoveredDeviceV1) = DirectCast(My.Forms.MainForm._discoveredBinding.DataSource, IEnumerable(Of CoreDiscoveredDeviceV1))

            ' Sort based on the selected column
            Dim sortedList As List(Of CoreDiscoveredDeviceV1)

            If _sortOrder = SortOrder.Ascending Then
                ' Sort ascending
                sortedList = deviceList.OrderBy(Function(d) GetSortValue(d, _sortColumn)).ToList()
            ElseIf _sortOrder = SortOrder.Descending Then
                ' Sort descending
                sortedList = deviceList.OrderByDescending(Function(d) GetSortValue(d, _sortColumn)).ToList()
            Else
                Return
            End If

            ' Suspends layout to avoid flickering
            DiscoverDeviceGrid.SuspendLayout()

            Try
                ' Update data
                If My.Forms.m_MainForm IsNot Nothing Then

                    My.Forms.MainForm._discoveredBinding.DataSource = sortedList
                    My.Forms.MainForm._discoveredBinding.ResetBindings(False)
                End If

                ' Update sort glyphs
                UpdateColumnHeaderSortGlyph()

                ' Reselect the previously selected device if exists
                If Not String.IsNullOrEmpty(selectedDeviceInfo) Then
                    For i As Integer = 0 To DiscoverDeviceGrid.Rows.Count - 1
                        Dim row As DataGridViewRow = DiscoverDeviceGrid.Rows(i)

                        If row.DataBoundItem IsNot Nothing Then
                            Dim currentDevice As CoreDiscoveredDeviceV1 = DirectCast(row.DataBoundItem, CoreDiscoveredDeviceV1)
                            Dim currentDeviceInfo As String = GetUniqueDeviceKey(currentDevice)

                            If currentDeviceInfo = selectedDeviceInfo Then
                                DiscoverDeviceGrid.ClearSelection()
                                row.Selected = True
                                DiscoverDeviceGrid.FirstDisplayedScrollingRowIndex = i
                                Exit For
                            End If
                        End If
                    Next
                End If
            Finally
                ' Resume layout
                DiscoverDeviceGrid.ResumeLayout()
            End Try

        Catch ex As Exception

        End Try
    End Sub

    Private Sub UpdateColumnHeaderSortGlyph()

        Try
            ' Clean glyphs on all columns
            For Each column As DataGridViewColumn In DiscoverDeviceGrid.Columns
                column.HeaderCell.SortGlyphDirection = SortOrder.None
            Next

            ' Set the glyph on the current column
            If Not String.IsNullOrEmpty(_sortColumn) Then
                Dim sortedColumn As DataGridViewColumn = DiscoverDeviceGrid.Columns(_sortColumn)

                If sortedColumn IsNot Nothing Then
                    sortedColumn.HeaderCell.SortGlyphDirection = _sortOrder
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

End Class

End Namespace
