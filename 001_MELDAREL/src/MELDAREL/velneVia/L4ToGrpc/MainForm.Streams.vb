' Connects the gRPC tunnel client and the Firebase client to the core-connection and core-systems
' grids on the main form. A tunnel request raised by FrmUserCoreConnection first marks the device
' row as pending on the UI thread through UpdateDeviceStreamPort. The start or stop call to the
' client then runs on a pool thread, which reports a status line and the local port back. The Sync
' methods rebuild the two concurrent stream dictionaries from the client's current lists after
' moving to the UI thread, and the grid refreshes rebind data while keeping check marks, sort
' order and the selected row. The subscribe and unsubscribe wrappers return False unless a
' Firebase client exists and reports Logged.
Imports System.Collections.Concurrent

Imports MELDAREL.velneVia.L4ToGrpc.Classes
Imports Serilog
Imports Firebase.Database.Streaming
Imports FireBaseClient
Imports Localization

Namespace MELDAREL.velneVia.L4ToGrpc
    Partial Public Class MainForm
        Inherits Form

#Region "Variable(s) Declaration(s)"

        ''' <summary>
        ''' Host of the Core's own SSH tunnel. Together with SshPort it picks the tunnel that
        ''' QueueTcpStreamStart treats differently and that OnConnectClick, OnDisconnectClick and
        ''' OnStartSshConnection start and stop.
        ''' </summary>
        Friend SshHost As String

        ' Método para restaurar el estado de selección de checkboxes
        Private Sub SetUserCheckBoxes(updatedUids As List(Of String))
            ' Writes each row's remembered check value from _checkedStates, keyed by uid, back
            ' into the grid after a rebind. Uids listed in updatedUids are skipped so a row whose
            ' state just changed keeps its new value. An exception stops the loop for the
            ' remaining rows and is not logged.
            Try
                ' Solo procesar si tenemos estados almacenados
                If _checkedStates.Count = 0 OrElse GetCoreSystemsForm()?.UserCoreSystemsGrid?.Rows Is Nothing Then
                    ' Returns early when nothing is stored or the form or grid is missing; the
                    ' null-conditional chain yields Nothing in both cases.
                    Return
                End If

                ' Recorrer las filas después de la actualización para restaurar estados
                For Each row As DataGridViewRow In GetCoreSystemsForm().UserCoreSystemsGrid.Rows
                    If row.DataBoundItem IsNot Nothing Then
                        Dim systemInfo = DirectCast(row.DataBoundItem, UserCoreSystem)

                        ' Example: with updatedUids = {"a"} and _checkedStates = {a: True, b:
                        ' False}, row b gets False and row a keeps whatever the rebind left in it.
                        If Not updatedUids.Contains(systemInfo.uid) AndAlso _checkedStates.ContainsKey(systemInfo.uid) Then
                            ' Buscar la columna de checkbox
                            For columnIndex = 0 To row.Cells.Count - 1
                                If TypeOf row.Cells(columnIndex) Is DataGridViewCheckBoxCell Then
                                    row.Cells(columnIndex).Value = _checkedStates(systemInfo.uid)
                                    ' Only the first checkbox cell in a row is restored; any later
                                    ' checkbox columns are left alone.
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next

            Catch ex As Exception
            End Try

        End Sub

        ' Método para actualizar DataSource preservando la UI
        Private Sub RefreshUserCoreSystems()
            ' Picks one of three paths: a first bind when DataSource is Nothing, a full rebind
            ' when the set of uids changed, or a per-item replacement when only field values
            ' changed. When the core-systems form exists, every path hands the full dictionary
            ' values to its UpdateDataSourceWithFilter. The patched list is bound only when that
            ' form is missing.
            Try
                ' Si es la primera vez, inicializar el DataSource
                If userCoreSystemsBinding.DataSource Is Nothing Then
                    If GetCoreSystemsForm() IsNot Nothing Then
                        GetCoreSystemsForm().UpdateDataSourceWithFilter(userCoreSystems.Values)

                        If String.IsNullOrEmpty(GetCoreSystemsForm().GetCurrentFilterText()) Then

                        End If
                    Else
                        userCoreSystemsBinding.DataSource = userCoreSystems.Values
                    End If
                    Return
                End If

                ' Para actualizaciones posteriores, preservar estados
                Dim currentList As List(Of UserCoreSystem) = DirectCast(userCoreSystemsBinding.DataSource, IEnumerable(Of UserCoreSystem)).ToList()
                Dim hasChanges As Boolean = False
                Dim newValuesList As List(Of UserCoreSystem) = userCoreSystems.Values.ToList()

                ' Verificar si hay cambios detectando tamaño o actualizaciones
                If currentList.Count <> newValuesList.Count Then
                    hasChanges = True
                Else
                    For Each newValue In newValuesList
                        If Not currentList.Any(Function(x) x.uid = newValue.uid) Then
                            hasChanges = True
                            Exit For
                        End If
                    Next
                End If

                ' Si hay cambios significativos, actualizar toda la lista
                If hasChanges Then
                    If GetCoreSystemsForm() IsNot Nothing Then
                        GetCoreSystemsForm().UpdateDataSourceWithFilter(userCoreSystems.Values)
                    Else
                        userCoreSystemsBinding.DataSource = userCoreSystems.Values
                    End If
                    Return
                End If

                ' Si no hay cambios estructurales, actualizar elemento por elemento
                For i = 0 To currentList.Count - 1
                    ' The uid lookup finds the item by identity rather than by index, because the
                    ' dictionary order need not match the order in the bound list.
                    Dim currentItem = currentList(i)
                    ' IMPORTANTE: Buscar el item actualizado en la colección de userCoreSystems
                    Dim updatedItem = newValuesList.FirstOrDefault(Function(x) x.uid = currentItem.uid)

                    ' Only the twelve fields listed below count as a change. A change in any other
                    ' property keeps the old object in place. A match swaps the whole object at
                    ' index i, so the list order stays the same.
                    If updatedItem IsNot Nothing Then
                        ' Solo actualizar si hay cambios reales
                        If currentItem.connected <> updatedItem.connected OrElse
                       currentItem.name <> updatedItem.name OrElse
                       currentItem.parentName <> updatedItem.parentName OrElse
                       currentItem.serialNumber <> updatedItem.serialNumber OrElse
                       currentItem.country <> updatedItem.country OrElse
                       currentItem.location <> updatedItem.location OrElse
                       currentItem.projectName <> updatedItem.projectName OrElse
                       currentItem.comments <> updatedItem.comments OrElse
                       currentItem.model <> updatedItem.model OrElse
                       currentItem.lastConnectionDate <> updatedItem.lastConnectionDate OrElse
                       currentItem.enabled <> updatedItem.enabled OrElse
                       currentItem.expired <> updatedItem.expired Then

                            ' Actualizar el elemento en la lista
                            currentList(i) = updatedItem
                        End If
                    End If
                Next

                ' Reasignar al DataSource para notificar cambios
                If GetCoreSystemsForm() IsNot Nothing Then
                    ' With the form present, the patched currentList is not used; the form
                    ' refilters the full dictionary values instead.
                    GetCoreSystemsForm().UpdateDataSourceWithFilter(userCoreSystems.Values)
                Else
                    ' Without the form, the patched currentList is a new List instance, so the
                    ' BindingSource receives a new reference and resets its bound rows.
                    userCoreSystemsBinding.DataSource = currentList
                End If

            Catch ex As Exception
                ' En caso de error, intenta el método de reemplazo simple
                ' Mostrar TODOS los dispositivos en caso de error
                If GetCoreSystemsForm() IsNot Nothing Then
                    ' Any failure above falls back to showing every device, either through the
                    ' form's filter or by binding the raw dictionary values.
                    GetCoreSystemsForm().UpdateDataSourceWithFilter(userCoreSystems.Values)
                Else
                    userCoreSystemsBinding.DataSource = userCoreSystems.Values
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Coalesces discovery updates on the UI thread. Invoke blocks the caller until the
        ''' re-entered call returns. Without a timer the grid reloads at once. With a timer,
        ''' repeated calls only set _refreshPending again and leave a running timer as it is.
        ''' </summary>
        Private Sub RequestRefresh()

            If Me.InvokeRequired Then
                Me.Invoke(Sub() RequestRefresh())
                Return
            End If

            ' Sin timer, recargar directamente
            If _refreshTimer Is Nothing Then
                Call RefreshDiscoveredDevices()
                Return
            End If

            ' Marcar que hay datos actualizados
            _refreshPending = True

            ' Si el timer no está activo, iniciarlo
            If Not _refreshTimer.Enabled Then
                _refreshTimer.Enabled = True
            End If

        End Sub

        ''' <summary>
        ''' Rebinds the discovered-device grid. When the filter box has text, the connection form's
        ''' filter method does the work. Otherwise this method saves the selected device's key,
        ''' rebinds, restores sorting, and then reselects and scrolls to the same device.
        ''' </summary>
        Private Sub RefreshDiscoveredDevices()

            Try

                ' Verificar si hay filtro activo
                Dim isFiltered = False
                If GetCoreConnectionForm() IsNot Nothing Then
                    ' A failure while reading the filter text counts as no filter, which takes the
                    ' full-rebind path.
                    Try
                        ' Verificar si el filtro tiene texto
                        isFiltered = Not String.IsNullOrEmpty(GetCoreConnectionForm().FilterTextBox.Text)
                    Catch
                        isFiltered = False
                    End Try
                End If

                If isFiltered Then
                    ' Con filtro: usar el método de filtrado que preserva la UI
                    GetCoreConnectionForm().UpdateDataSourceWithFilter(_discoveredDevices.Values)
                Else
                    ' Sin filtro: actualizar completamente
                    If GetCoreConnectionForm().DiscoverDeviceGrid.SelectedRows.Count > 0 Then
                        Dim selectedRow As DataGridViewRow = GetCoreConnectionForm().DiscoverDeviceGrid.SelectedRows(0)

                        If selectedRow.DataBoundItem IsNot Nothing Then

                            Dim selectedDevice = DirectCast(selectedRow.DataBoundItem, CoreDiscoveredDeviceV1)
                            ' The selection is saved as a device key and not as a row index,
                            ' because rebinding and re-sorting can move the device to another row.
                            _lastUid = BuildDeviceKey(selectedDevice)
                            _hasPendingSelection = True
                        End If

                    End If

                    ' Actualizar el binding source
                    _discoveredBinding.DataSource = _discoveredDevices.Values

                    ' Restaurar ordenamiento si es necesario
                    GetCoreConnectionForm().RestoreSortingAfterUpdate()

                    ' Intentar restaurar la selección
                    If _hasPendingSelection AndAlso Not String.IsNullOrEmpty(_lastUid) Then
                        ' Buscar la fila con la misma clave
                        For i = 0 To GetCoreConnectionForm().DiscoverDeviceGrid.Rows.Count - 1
                            Dim row = GetCoreConnectionForm().DiscoverDeviceGrid.Rows(i)
                            If row.DataBoundItem IsNot Nothing Then
                                Dim device = DirectCast(row.DataBoundItem, CoreDiscoveredDeviceV1)

                                ' Example: the selected device sat in row 5 and is in row 2 after
                                ' the rebind. Its key matches at i = 2, so that row is selected
                                ' and scrolled to the top.
                                If BuildDeviceKey(device) = _lastUid Then
                                    ' Seleccionar la fila
                                    GetCoreConnectionForm().DiscoverDeviceGrid.ClearSelection()
                                    row.Selected = True

                                    GetCoreConnectionForm().DiscoverDeviceGrid.FirstDisplayedScrollingRowIndex = i

                                    Exit For
                                End If
                            End If
                        Next
                        ' The pending flag is cleared even when no row matched, so a device that
                        ' disappeared is not searched for on the next refresh.
                        _hasPendingSelection = False
                    End If

                End If

            Catch ex As Threading.Tasks.TaskCanceledException
                ' Cancellation and every other exception both end the refresh silently, and the
                ' grid keeps whatever was bound before the failure.
                Return
            Catch ex As Exception
                Return
            End Try

        End Sub

        Private Sub InitializeGrpcClient()

            ' Creates the client and subscribes to its discovery events: one event for a single
            ' device and one for the full list. The stream methods below report GetText18 and do
            ' nothing while _grpcClient is Nothing.
            _grpcClient = New L4ToGrpcClient()

            AddHandler _grpcClient.DeviceConnectDiscovered, AddressOf OnDeviceDiscovered
            AddHandler _grpcClient.DeviceConnectDiscoveredAll, AddressOf SyncDiscoveredDevices

        End Sub

        ''' <summary>
        ''' Declared Async but contains no Await, so it runs to completion synchronously and only
        ''' logs the new connection state.
        ''' </summary>
        Private Async Sub OnFireBaseCoreUserConnectionStateChanged(info As ConnectionInfo)

            Try
                Serilog.Log.Information("OnFireBaseCoreUserConnectionStateChanged. Connected: {Status}", info.Connected)

            Catch ex As Exception
                Serilog.Log.Error("OnFireBaseCoreUserConnectionStateChanged Exception. Error:{msg}", ex.Message)

            End Try

        End Sub

        Private Sub OpenCoreUrl() Handles FrmUserCoreConnection.OpenEvacSettingsWeb

            Try

                ' The query is stripped only for the log entry; Process.Start still receives the
                ' full CoreUrl, query included.
                Dim coreUrl As String = StripUriQuery(_grpcClient.CoreUrl)

                Serilog.Log.Information(StringTable.GetText14(), coreUrl)
                Process.Start(_grpcClient.CoreUrl)

            Catch ex As Exception
                Serilog.Log.Error(ex, StringTable.GetText15())

            End Try

        End Sub

        Private Sub OpenEvacControlUrl() Handles FrmUserCoreConnection.OpenEvacControlWeb

            Try

                ' As in OpenCoreUrl, only the logged URL loses its query; the browser gets the
                ' full EvacControlUrl.
                Dim evacControlUrl As String = StripUriQuery(_grpcClient.EvacControlUrl)

                Serilog.Log.Information(StringTable.GetText16(), evacControlUrl)
                Process.Start(_grpcClient.EvacControlUrl)

            Catch ex As Exception
                Serilog.Log.Error(ex, StringTable.GetText17())

            End Try

        End Sub

        ''' <summary>
        ''' The literal 0 is passed to a ByRef parameter, so VB passes a temporary copy and any id
        ''' written back is discarded.
        ''' </summary>
        Private Sub StartUdpStream(serverHost As String, serverPort As Integer, protocol As String)

            Call LaunchUdpStream(serverHost, serverPort, protocol, 0)


        End Sub

        Private Sub StopUdpStream(serverHost As String, serverPort As Integer, protocol As String)

            Call QueueUdpStreamStop(serverHost, serverPort, protocol)

        End Sub

        ''' <summary>
        ''' Starts the UDP stream synchronously on the thread that raised the event. Unlike
        ''' LaunchUdpStream, it does not first mark the row as pending.
        ''' </summary>
        Private Sub StartUdpL4Stream(serverHost As String, serverPort As Integer) Handles FrmUserCoreConnection.StartUdpConnection
            Call StartUdpStreamWithPort(serverHost, serverPort, 0)

        End Sub

        Private Sub StopUdpL4Stream(serverHost As String, serverPort As Integer) Handles FrmUserCoreConnection.StopUdpConnection
            Call StopUdpStreamWithPort(serverHost, serverPort)

        End Sub

        ''' <summary>
        ''' Marks the device row as pending with GetText19 and GetText20 before the blocking client
        ''' call is moved to a pool thread, so the grid shows the request right away and the UI
        ''' stays responsive.
        ''' </summary>
        Private Sub LaunchUdpStream(serverHost As String, serverPort As Integer, protocol As String, ByRef id As Integer)

            If _grpcClient Is Nothing Then
                RefreshStatusText(StringTable.GetText18())
                Return
            End If

            Call UpdateDeviceStreamPort(serverHost, serverPort, protocol, StringTable.GetText19(), StringTable.GetText20())

            Dim streamId As Integer = -1
            Task.Run(Sub() StartUdpStreamWithPort(serverHost, serverPort, streamId))
            id = streamId

        End Sub

        ''' <summary>
        ''' For a stop, the first row text is emptied and GetText21 is shown, and then the stop runs
        ''' on a pool thread.
        ''' </summary>
        Private Sub QueueUdpStreamStop(serverHost As String, serverPort As Integer, protocol As String)

            If _grpcClient Is Nothing Then
                RefreshStatusText(StringTable.GetText18())
                Return
            End If

            Call UpdateDeviceStreamPort(serverHost, serverPort, protocol, String.Empty, StringTable.GetText21())

            Task.Run(Sub() StopUdpStreamWithPort(serverHost, serverPort))

        End Sub

        ''' <summary>
        ''' On success, reads the local port the client bound for this host and port, refreshes the
        ''' row as "udp", and puts host, remote port and local port into the status text. A failed
        ''' start reports only host and port.
        ''' </summary>
        Private Sub StartUdpStreamWithPort(serverHost As String, serverPort As Integer, ByRef id As Integer)

            If _grpcClient IsNot Nothing Then

                If _grpcClient.StartUdpDataStream(serverHost, serverPort) Then
                    Dim localPort As Integer

                    _grpcClient.GetUdpDataStreamLocalPort(serverHost, serverPort, localPort)
                    UpdateLocalPort(serverHost, serverPort, Core.tProtocol.Udp.ToString().ToLower())
                    RefreshStatusText(String.Format(StringTable.GetText22(), serverHost, serverPort, localPort))

                Else
                    RefreshStatusText(String.Format(StringTable.GetText23(), serverHost, serverPort))

                End If

            Else
                RefreshStatusText(StringTable.GetText18())

            End If

        End Sub

        ''' <summary>
        ''' After a successful stop, the local port is still read from the client and included in
        ''' the status message.
        ''' </summary>
        Private Sub StopUdpStreamWithPort(serverHost As String, serverPort As Integer)

            If _grpcClient IsNot Nothing Then

                If _grpcClient.StopUdpDataStream(serverHost, serverPort) Then
                    Dim localPort As Integer

                    _grpcClient.GetUdpDataStreamLocalPort(serverHost, serverPort, localPort)
                    UpdateLocalPort(serverHost, serverPort, Core.tProtocol.Udp.ToString().ToLower())
                    RefreshStatusText(String.Format(StringTable.GetText24(), serverHost, serverPort, localPort))

                Else
                    RefreshStatusText(String.Format(StringTable.GetText25(), serverHost, serverPort))

                End If

            Else
                RefreshStatusText(StringTable.GetText18())

            End If

        End Sub

        ''' <summary>
        ''' Makes _activeL4Streams match the client's UDP list. Keys are IP, GetText26 and port
        ''' joined together. Example: the dictionary holds A and B and the client reports B and C. B
        ''' is updated, C is added, and A remains in the snapshot and is removed. With no client the
        ''' dictionary is cleared.
        ''' </summary>
        Private Sub SyncUdpStreams()

            If Me.InvokeRequired Then
                Me.Invoke(Sub() SyncUdpStreams())
                Return
            End If


            If _grpcClient IsNot Nothing Then

                Dim key As String
                ' The key snapshot is taken before the loop; any key still in it afterwards was
                ' not reported by the client.
                Dim currentUdpKey As List(Of String) = _activeL4Streams.Keys.ToList()

                For Each udpInfo As DeviceL4StreamInfo In _grpcClient.RemoteDeviceUdpInfoList
                    key = udpInfo.RemoteDeviceIP & StringTable.GetText26() & udpInfo.RemoteDevicePort
                    If currentUdpKey.Contains(key) Then currentUdpKey.Remove(key)
                    ' The update delegate ignores the existing entry and always stores the latest
                    ' info object.
                    _activeL4Streams.AddOrUpdate(key, udpInfo, Function(k, existing) udpInfo)

                Next

                For Each unusedKey In currentUdpKey
                    _activeL4Streams.TryRemove(unusedKey, Nothing)
                Next

            Else
                _activeL4Streams.Clear()

            End If

        End Sub

        ''' <summary>
        ''' Calls QueueTcpStreamStart, which starts a TCP stream to the given host and port.
        ''' </summary>
        Private Sub StartTcpStream(serverHost As String, serverPort As Integer, protocol As String)

            ' The id is written by QueueTcpStreamStart but not read here.
            Dim id As Integer

            id = 0
            Call QueueTcpStreamStart(serverHost, serverPort, protocol, id)


        End Sub

        Private Sub StopTcpStream(serverHost As String, serverPort As Integer, protocol As String)

            Call QueueTcpStreamStop(serverHost, serverPort, protocol)


        End Sub

        ''' <summary>
        ''' Returns True as soon as the start is scheduled, not when the tunnel is open; the result
        ''' of the open only shows in the status text. It returns False only when there is no
        ''' client.
        ''' </summary>
        Private Function QueueTcpStreamStart(serverHost As String, serverPort As Integer, protocol As String, ByRef id As Integer) As Boolean

            id = -1

            If _grpcClient Is Nothing Then
                RefreshStatusText(StringTable.GetText18())

                Return False

            End If

            ' For the configured SshHost/SshPort target, the first status text is left
            ' empty instead of using the usual text.
            If serverHost = SshHost AndAlso serverPort = SshPort Then
                Call UpdateDeviceStreamPort(serverHost, serverPort, protocol, String.Empty, StringTable.GetText20())

            Else
                Call UpdateDeviceStreamPort(serverHost, serverPort, protocol, StringTable.GetText19(), StringTable.GetText20())

            End If

            ' The pool thread writes its result into streamId.
            Dim streamId As Integer = -1
            Task.Run(Sub() StartTcpStreamWithPort(serverHost, serverPort, streamId, protocol))
            id = streamId


            Return True


        End Function

        Private Function QueueTcpStreamStop(serverHost As String, serverPort As Integer, protocol As String) As Boolean

            If _grpcClient Is Nothing Then
                RefreshStatusText(StringTable.GetText18())

                Return False

            End If

            Call UpdateDeviceStreamPort(serverHost, serverPort, protocol, String.Empty, StringTable.GetText21())


            ' A literal 0 is passed to the ByRef id, so the local port written by
            ' StopTcpStreamWithPort is not kept.
            Task.Run(Sub() StopTcpStreamWithPort(serverHost, serverPort, 0, protocol))

            Return True


        End Function

        ''' <summary>
        ''' On a successful start, id receives the local port from GetTcpDataStreamLocalPort, which
        ''' the status text then shows. id stays -1 when the client is missing or the start fails.
        ''' </summary>
        Private Function StartTcpStreamWithPort(serverHost As String, serverPort As Integer, ByRef id As Integer, protocol As String) As Boolean

            id = -1

            If _grpcClient Is Nothing Then
                RefreshStatusText(StringTable.GetText18())

                Return False

            End If

            If _grpcClient.StartTcpDataStream(serverHost, serverPort) Then
                _grpcClient.GetTcpDataStreamLocalPort(serverHost, serverPort, id)
                UpdateLocalPort(serverHost, serverPort, protocol)
                RefreshStatusText(String.Format(StringTable.GetText27(), serverHost, serverPort, id))

                Return True

            Else
                RefreshStatusText(String.Format(StringTable.GetText28(), serverHost, serverPort))

                Return False

            End If

        End Function

        ''' <summary>
        ''' Same as StartTcpStreamWithPort, but for stopping the stream: on success the local port
        ''' is still queried into id and reported in the status text.
        ''' </summary>
        Private Function StopTcpStreamWithPort(serverHost As String, serverPort As Integer, ByRef id As Integer, protocol As String) As Boolean

            id = -1

            If _grpcClient Is Nothing Then
                RefreshStatusText(StringTable.GetText18())

                Return False

            End If

            If _grpcClient.StopTcpDataStream(serverHost, serverPort) Then
                _grpcClient.GetTcpDataStreamLocalPort(serverHost, serverPort, id)
                UpdateLocalPort(serverHost, serverPort, protocol)
                RefreshStatusText(String.Format(StringTable.GetText29(), serverHost, serverPort, id))

                Return True

            Else
                RefreshStatusText(String.Format(StringTable.GetText30(), serverHost, serverPort))

                Return False

            End If

        End Function

        ''' <summary>
        ''' Applies the same snapshot-and-sweep as SyncUdpStreams, but to _deviceStreamsStaged and
        ''' the client's TCP list. It uses the same key format, so a TCP key and a UDP key for one
        ''' device and port are equal strings.
        ''' </summary>
        Private Sub SyncTcpStreams()

            If Me.InvokeRequired Then
                Me.Invoke(Sub() SyncTcpStreams())
                Return
            End If


            If _grpcClient IsNot Nothing Then

                Dim key As String
                Dim currentTcpKey As List(Of String) = _deviceStreamsStaged.Keys.ToList()

                For Each tcpInfo As DeviceL4StreamInfo In _grpcClient.RemoteDeviceTcpInfoList
                    key = tcpInfo.RemoteDeviceIP & StringTable.GetText26() & tcpInfo.RemoteDevicePort
                    If currentTcpKey.Contains(key) Then currentTcpKey.Remove(key)
                    _deviceStreamsStaged.AddOrUpdate(key, tcpInfo, Function(k, existing) tcpInfo)

                Next tcpInfo

                For Each unusedKey In currentTcpKey
                    _deviceStreamsStaged.TryRemove(unusedKey, Nothing)

                Next unusedKey

            Else
                _deviceStreamsStaged.Clear()

            End If

        End Sub

        ''' <summary>
        ''' The row shows the pending port at once; the tunnel is added on a pool thread and the
        ''' context reports the outcome back to the row.
        ''' </summary>
        Private Sub OnAddTcpConnection(deviceAddr As String, port As Integer, prot As String) Handles FrmUserCoreConnection.AddTcpConnection
            Call UpdateDeviceStreamPort(deviceAddr, port, prot, StringTable.GetText19(), StringTable.GetText20())
            ' Owner gives the context access back to this form from the pool thread.
            Dim context As New TcpAddContext With {.Host = deviceAddr, .Port = port, .Protocol = prot, .Owner = Me}
            Task.Run(AddressOf context.Run)
        End Sub

        Private Sub OnRemoveTcpConnection(deviceAddr As String, port As Integer, prot As String) Handles FrmUserCoreConnection.RemoveTcpConnection
            Call UpdateDeviceStreamPort(deviceAddr, port, prot, String.Empty, StringTable.GetText21())
            Dim context As New TcpRemoveContext With {.Host = deviceAddr, .Port = port, .Protocol = prot, .Owner = Me}
            ' Removal goes through the context's TryRemoveStream, while the add and UDP contexts
            ' run their Run method.
            Task.Run(AddressOf context.TryRemoveStream)
        End Sub

        ''' <summary>
        ''' UDP mirror of OnAddTcpConnection: the row is marked pending, and the add then runs on a
        ''' pool thread through UdpAddContext.
        ''' </summary>
        Private Sub OnAddUdpConnection(deviceAddr As String, port As Integer, prot As String) Handles FrmUserCoreConnection.AddUdpConnection
            Call UpdateDeviceStreamPort(deviceAddr, port, prot, StringTable.GetText19(), StringTable.GetText20())
            Dim context As New UdpAddContext With {.Host = deviceAddr, .Port = port, .Protocol = prot, .Owner = Me}
            Task.Run(AddressOf context.Run)
        End Sub

        ''' <summary>
        ''' UDP mirror of OnRemoveTcpConnection: the first text is emptied, GetText21 is shown, and
        ''' the removal runs on a pool thread.
        ''' </summary>
        Private Sub OnRemoveUdpConnection(deviceAddr As String, port As Integer, prot As String) Handles FrmUserCoreConnection.RemoveUdpConnection
            Call UpdateDeviceStreamPort(deviceAddr, port, prot, String.Empty, StringTable.GetText21())
            Dim context As New UdpRemoveContext With {.Host = deviceAddr, .Port = port, .Protocol = prot, .Owner = Me}
            Task.Run(AddressOf context.Run)
        End Sub

        ''' <summary>
        ''' OnConnectClick restarts a stopped tunnel only, so the SSH tunnel to the Core itself is
        ''' added through the same context as a device tunnel; OnConnectClick runs only for a
        ''' tunnel that exists, as a restart of a running one would move it to another local port.
        ''' The context also reports the local port.
        ''' </summary>
        Private Sub OnStartSshConnection() Handles FrmUserCoreConnection.StartSshConnection
            Dim active As Boolean
            ' The gate is the function's return value, not the active value it fills in. The
            ' context below is started whether or not OnConnectClick ran.
            If _grpcClient IsNot Nothing AndAlso _grpcClient.GetTcpDataStreamActive(SshHost, SshPort, active) Then
                OnConnectClick()
            End If
            Dim context As New TcpAddContext With {.Host = SshHost, .Port = SshPort, .Protocol = L4ToGrpcClient.cPROT_L4_TCP_LOWER, .Owner = Me}
            Task.Run(AddressOf context.Run)
        End Sub

        ''' <summary>
        ''' The event delivers the MAC first, but FactoryResetDevice receives the IP first.
        ''' </summary>
        Private Sub OnDeviceFactoryReset(mac As String, ip As String) Handles FrmUserCoreConnection.DeviceFactoryReset
            FactoryResetDevice(ip, mac)
        End Sub

        Private Sub OnConnectClick()

            ' The label text guards against repeats: once it reads GetText31, a further call does
            ' nothing. _grpcClient is used without a null check, so callers must make sure the
            ' client exists, as OnStartSshConnection does.
            If GetCoreConnectionForm().SshConnStatusValue.Text <> StringTable.GetText31() Then

                If _grpcClient.Connected Then
                    Serilog.Log.Information(StringTable.GetText32(), SshHost, SshPort)
                    GetCoreConnectionForm().SshConnStatusValue.Text = StringTable.GetText31()
                    GetCoreConnectionForm().SshConnStatusValue.BackColor = _connectedColor
                    GetCoreConnectionForm().SshConnStatusValue.ForeColor = Color.White


                    ' Switches the label to connected colors before the tunnel is queued, so the
                    ' label shows connected even if the later start fails.
                    Dim id As Integer = -1
                    Call QueueTcpStreamStart(SshHost, SshPort, L4ToGrpcClient.cPROT_L4_TCP_LOWER, id)

                Else
                    Serilog.Log.Warning(StringTable.GetText33())
                    GetCoreConnectionForm().SshCloudPortValue.Text = String.Empty

                End If

            End If

        End Sub

        Private Sub OnDisconnectClick() Handles FrmUserCoreConnection.StopSshConnection

            ' The label is set to disconnected before the connection state is checked. The cloud
            ' port text is cleared when the stop is queued and also when the client is not
            ' connected.
            If GetCoreConnectionForm().SshConnStatusValue.Text <> StringTable.GetText34() Then
                Serilog.Log.Information(StringTable.GetText35(), SshHost, SshPort)
                GetCoreConnectionForm().SshConnStatusValue.Text = StringTable.GetText34()
                GetCoreConnectionForm().SshConnStatusValue.BackColor = _disconnectedColor
                GetCoreConnectionForm().SshConnStatusValue.ForeColor = Color.White

                If _grpcClient.Connected Then
                    If QueueTcpStreamStop(SshHost, SshPort, L4ToGrpcClient.cPROT_L4_TCP_LOWER) Then
                        GetCoreConnectionForm().SshCloudPortValue.Text = String.Empty

                    End If

                Else
                    GetCoreConnectionForm().SshCloudPortValue.Text = String.Empty

                End If



            End If


        End Sub

        ''' <summary>
        ''' Sets the field to Nothing after disposing it, so the wrappers below return False instead
        ''' of using a disposed client.
        ''' </summary>
        Friend Sub DisposeFirebaseClient()

            If _firebaseClient IsNot Nothing Then
                _firebaseClient.Dispose()
                _firebaseClient = Nothing

            End If


        End Sub

        Friend Function UnsubscribeUserSystems() As Boolean

            ''' <summary>
            ''' Desuscribe a los dispositivos de un usuario para recibir notificaciones de cambios en el estado de conexión de los dispositivos.
            ''' </summary>
            ''' <returns></returns>

            If _firebaseClient Is Nothing Then Return False
            ' A client that exists but is not logged in is treated the same as a missing one.
            If Not _firebaseClient.Logged Then Return False

            Call _firebaseClient.UnsubscribeToUserSystems()
            Return True


        End Function

        Friend Function UnsubscribeAllUserSystemStates() As Boolean

            If _firebaseClient Is Nothing Then Return False
            If Not _firebaseClient.Logged Then Return False

            ' Returns True once the call is made; the client's own outcome is not checked.
            Call _firebaseClient.UnsubscribeToUserSystemsStateAll()
            Return True

        End Function

        Friend Function SubscribeUserSystemState(userSystemUid As String, callBack As Action(Of String, String, Object, FirebaseEventType)) As Boolean

            ''' <summary>
            ''' Suscribe a un dispositivo de un usuario para recibir notificaciones de cambios en el estado de conexión.
            ''' </summary>
            ''' <param name="userSystemUid"></param>
            ''' <param name="callBack"></param>
            ''' <returns></returns>

            If _firebaseClient Is Nothing Then Return False
            If Not _firebaseClient.Logged Then Return False

            ' Unlike the unsubscribe wrappers, this passes the client's own result back to the
            ' caller.
            Return _firebaseClient.SubscribeToUserSystemState(userSystemUid, callBack)

        End Function

        Friend Function UnsubscribeUserSystemState(userSystemUid As String) As Boolean

            ''' <summary>
            ''' Desuscribe a un dispositivo de un usuario para recibir notificaciones de cambios en el estado de conexión.
            ''' </summary>
            ''' <param name="userSystemUid"></param>
            ''' <returns></returns>

            If _firebaseClient Is Nothing Then Return False
            If Not _firebaseClient.Logged Then Return False

            ' Returns True once the call is made, whether or not the uid had a subscription.
            _firebaseClient.UnsubscribeToUserSystemState(userSystemUid)
            Return True

        End Function


        Friend Function SubscribeHeartBeatConfig(callBack As Action(Of String, Object, FirebaseEventType)) As Boolean

            ''' <summary>
            ''' Suscribe a la configuración de "Firebase Heart Beat" para recibir notificaciones de cambios en el estado de conexión de los dispositivos.
            ''' </summary>
            ''' <param name="callBack"></param>
            ''' <returns></returns>

            If _firebaseClient Is Nothing Then Return False
            If Not _firebaseClient.Logged Then Return False

            ' Passes the client's own result back, like SubscribeUserSystemState.
            Return _firebaseClient.SubscriptionToHeartBeatConfig(callBack)

        End Function

        Friend Function UnsubscribeHeartBeatConfig() As Boolean

            ''' <summary>
            ''' Desuscribe a la configuración de "Firebase Heart Beat" para recibir notificaciones de cambios en el estado de conexión de los dispositivos.
            ''' </summary>
            ''' <returns></returns>

            If _firebaseClient Is Nothing Then Return False
            If Not _firebaseClient.Logged Then Return False

            ' Returns True once the call is made.
            Call _firebaseClient.UnsubscribeFromHeartBeatConfig()
            Return True


        End Function


        ''' <summary>
        ''' Returns Nothing, not an empty list, when there is no client or the client has no
        ''' entries. ToList builds a new list, so a caller that changes it does not change the
        ''' client's collection.
        ''' </summary>
        Friend Function GetUserAuthEntries() As List(Of FireBaseClient.UserAuth)

            If _firebaseClient Is Nothing Then Return Nothing
            Dim entries = _firebaseClient.UserAuthEntriesByAuthUser
            If entries Is Nothing Then Return Nothing

            Return entries.ToList

        End Function

#End Region


    End Class

End Namespace
