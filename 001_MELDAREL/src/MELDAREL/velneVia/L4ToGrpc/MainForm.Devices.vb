' Tracks devices found by network discovery for the main form and, through the gRPC client,
' whether each has an active L4 stream, plus the connection freshness of user core systems
' reported by Firebase. Discovered devices live in the concurrent _discoveredDevices dictionary
' under the key built by BuildDeviceKey. Callbacks from discovery or Firebase threads re-enter
' themselves on the UI thread through Invoke before they touch that dictionary or userCoreSystems.
' Changes end with RequestRefresh or ScheduleRefresh to redraw. The heartbeat period and offset
' set the timeout that IsRecentTimestamp uses. The rest of the file holds overlay handling and
' helpers that mask text for display.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Reflection
Imports Firebase.Database.Streaming
Imports Serilog
Imports Localization

Namespace MELDAREL.velneVia.L4ToGrpc
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns an empty string for Nothing or empty input, otherwise the trimmed text with at most
    ''' one leading apostrophe removed and trimmed again, so "  'abc " becomes "abc". A trailing
    ''' apostrophe is kept.
    ''' </summary>
    Private Shared Function UnquoteValue(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty

        Dim unquoted As String = value.Trim()

        ' If the value starts with an apostrophe, remove it
        If unquoted.Length > 0 AndAlso unquoted(0) = "'"c Then
            unquoted = unquoted.Substring(1).Trim()
        End If

        Return unquoted
    End Function

    Private Sub OnHeartBeatConfigChanged(key As String, val As Object, type As Firebase.Database.Streaming.FirebaseEventType)

        ' Keys other than the two heartbeat settings change neither value, but the timeout below
        ' is still recomputed from the current values.
        If key = SU_ITEM__HEART_BEAT_PERIOD Then
            Try
                ' CUShort accepts a number or numeric text and rounds fractions. A negative value,
                ' a value above 65535 or non-numeric text throws and falls back to both defaults.
                HeartBeatPeriod = CUShort(val)
            Catch ex As Exception
                HeartBeatPeriod = 15
                HeartBeatOffset = 1
            End Try
        ElseIf key = SU_ITEM__HEART_BEAT_OFFSET Then
            Try
                HeartBeatOffset = CUShort(val)
            Catch ex As Exception
                HeartBeatPeriod = 15
                HeartBeatOffset = 1
            End Try
        End If

        ' HeartBeatTimeout is always HeartBeatPeriod + HeartBeatOffset, so a failed conversion of either setting
        ' resets both to 15 and 1 and gives 16. The sum is a UShort, so a total above 65535 raises
        ' an overflow here, outside both Try blocks. The value is also the freshness window in
        ' minutes in IsRecentTimestamp.
        HeartBeatTimeout = CUShort(HeartBeatPeriod + HeartBeatOffset)
    End Sub

    Private Function IsRecentTimestamp(ByVal vTimestamp As String) As Boolean
        Try
            ' Every failure gives False, whether the text is empty, does not match the format from
            ' StringTable.GetText39 or throws, so an unreadable timestamp counts as offline.
            If String.IsNullOrEmpty(vTimestamp) Then
                Return False
            End If

            Dim lParsed As DateTime
            Dim lNow As DateTime = DateTime.UtcNow

            If DateTime.TryParseExact(vTimestamp, StringTable.GetText39(), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, lParsed) Then
                ' A parsed value that is not marked Utc goes through ToUniversalTime, which treats
                ' it as local time, so both sides of the comparison below are UTC.
                If lParsed.Kind <> DateTimeKind.Utc Then
                    lParsed = lParsed.ToUniversalTime()
                End If

                ' A connection HeartBeatTimeout or more minutes old counts as offline. With the fallback
                ' values that is 16 minutes. A timestamp in the future gives a negative difference
                ' and counts as recent.
                If DateDiff(DateInterval.Minute, lParsed, lNow) >= HeartBeatTimeout Then
                    Return False
                End If

                Return True
            End If

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub OnConnectionDateChanged(ByVal vPath As String, ByVal vKey As String, ByVal vValue As Object, ByVal vType As FirebaseEventType)
        ' Invoke blocks the calling thread until the UI thread has run the same handler, so
        ' userCoreSystems is read and written only on the UI thread.
        If Me.InvokeRequired Then
            Me.Invoke(Sub() OnConnectionDateChanged(vPath, vKey, vValue, vType))
            Return
        End If

        ' Only inserts and updates of the field named by StringTable.GetText40 on a path already
        ' in userCoreSystems are handled. Deletes and unknown paths are ignored.
        If vType = FirebaseEventType.InsertOrUpdate AndAlso vKey = StringTable.GetText40() AndAlso userCoreSystems.ContainsKey(vPath) Then
            userCoreSystems(vPath).lastConnectionDate = CStr(vValue)
            ' DirectCast needs vValue to be a boxed DateTime. It is formatted with the same
            ' pattern IsRecentTimestamp parses, so the age check works on the same text layout.
            userCoreSystems(vPath).connected = IsRecentTimestamp(DirectCast(vValue, DateTime).ToString(StringTable.GetText39()))
            ScheduleRefresh()

            ' The core systems form is only synced while the connection stage is Connected. In
            ' other stages only the stored entry and the refresh change.
            If _currentState = ConnectionStage.Connected Then
                GetCoreSystemsForm().SyncConnectionState(False, vPath)
            End If
        End If
    End Sub

    Private Sub OnConnectionStatusChanged(ByVal vPath As String, ByVal vKey As String, ByVal vValue As Object, ByVal vType As FirebaseEventType)
        If Me.InvokeRequired Then
            Me.Invoke(Sub() OnConnectionStatusChanged(vPath, vKey, vValue, vType))
            Return
        End If

        If vType = FirebaseEventType.InsertOrUpdate AndAlso userCoreSystems.ContainsKey(vPath) Then
            ' Here vValue is a whole record, and CallByName reads the property named by
            ' StringTable.GetText40 through late binding. It is read twice, once for the stored
            ' date and once for the freshness check.
            userCoreSystems(vPath).lastConnectionDate = CStr(CallByName(vValue, StringTable.GetText40(), CallType.Get))
            userCoreSystems(vPath).connected = IsRecentTimestamp(CStr(CallByName(vValue, StringTable.GetText40(), CallType.Get)))
            ScheduleRefresh()

            If _currentState = ConnectionStage.Connected Then
                GetCoreSystemsForm().SyncConnectionState(False, vPath)
            End If
        End If
    End Sub

    Private Sub StartDiscovery(vIP As String, vMac As String) Handles FrmUserCoreConnection.StartDiscover

        ' Discovery requests are ignored while no gRPC client exists.
        If Not _grpcClient Is Nothing Then
            _grpcClient.StartDiscoverDeviceConnect()
        End If

    End Sub

    Private Sub StopDiscovery() Handles FrmUserCoreConnection.StopDiscover

        If Not _grpcClient Is Nothing Then
            _grpcClient.StopDiscoverDeviceConnect()
        End If

    End Sub

    ''' <summary>
    ''' The entries are dropped without stopping their streams or clearing connection-reuse records,
    ''' unlike the removal path in SyncDiscoveredDevices.
    ''' </summary>
    Private Sub ClearDevices() Handles FrmUserCoreConnection.ClearDiscoveredDevicesList
        Log.Information(USER_MESSAGE__STOP_DEVICE_DETECTION)
        _discoveredDevices.Clear()
        RequestRefresh()
    End Sub

    Private Sub FactoryResetDevice(ByVal vIP As String, ByVal vMac As String)

        If Not _grpcClient Is Nothing Then
            ' The client takes the MAC first and the IP second, the reverse of this method's
            ' parameters.
            _grpcClient.DiscoverDeviceFactoryReset(vMac, vIP)
        End If

    End Sub

    Private Sub OnDeviceDiscovered(sender As Object, e As Core.DiscoveredPlusDevice)
        ' If Invoke fails, for example because the form is being closed, the exception is
        ' swallowed and the device report is lost.
        If Me.InvokeRequired Then
            Try
                Me.Invoke(Sub() OnDeviceDiscovered(sender, e))
            Catch ex As System.AccessViolationException
            Catch ex As Exception
            End Try
        Else
            AddDiscoveredDevice(e)
            RequestRefresh()
        End If
    End Sub

    Private Sub AddDiscoveredDevice(ByVal vDevice As Core.DiscoveredPlusDevice)
        Dim vIPMAC As String
        Dim lTempDevice As CoreDiscoveredDeviceV1
        Dim vPortaction As Boolean = False

        ' A model is excluded when it contains any ExcludedModelNames entry, ignoring case. An empty
        ' ExcludedModelNames list excludes nothing, and vModelName must not be Nothing.
        If IsExcludedDevice(vDevice.Model) Then

        Else
            ' Each report builds a fresh entry, so L4 port fields set earlier on a stored entry
            ' are recomputed from the client's current stream state.
            lTempDevice = New CoreDiscoveredDeviceV1(vDevice)
            lTempDevice.Description = vDevice.Description

            ' Without a gRPC client the L4CloudPort fields keep whatever the
            ' CoreDiscoveredDeviceV1 constructor set.
            If Not _grpcClient Is Nothing Then
                Dim vPort As Integer

                ' VB And evaluates every operand, so all three client calls run even when the
                ' protocol is not UDP. The entry shows the remove action only when the stream
                ' exists, vPortaction ends True and a local port is found.
                If vDevice.Protocol = Core.tProtocol.Udp And _grpcClient.GetUdpDataStreamActive(lTempDevice.IP, vDevice.Port, vPortaction) And vPortaction _
                    And _grpcClient.GetUdpDataStreamLocalPort(lTempDevice.IP, vDevice.Port, vPort) Then

                    lTempDevice.L4CloudPort = vPort.ToString
                    lTempDevice.L4CloudPortAction = DEVICE_LIST__UDP_L4_PORT_ACTION_REMOVE_L4

                ElseIf vDevice.Protocol = Core.tProtocol.Tcp Or vDevice.Protocol = Core.tProtocol.Http Or vDevice.Protocol = Core.tProtocol.Https Then

                    ' This lookup uses vDevice.Ip for the local port, while the active check uses
                    ' lTempDevice.IP.
                    If _grpcClient.GetTcpDataStreamActive(lTempDevice.IP, vDevice.Port, vPortaction) And vPortaction _
                        And _grpcClient.GetTcpDataStreamLocalPort(vDevice.Ip, vDevice.Port, vPort) Then

                        lTempDevice.L4CloudPort = vPort.ToString
                        lTempDevice.L4CloudPortAction = DEVICE_LIST__UDP_L4_PORT_ACTION_REMOVE_L4
                    Else
                        ' A TCP, HTTP or HTTPS device without an active stream offers the add
                        ' action unless its device port is 0, in which case no action is shown.
                        lTempDevice.L4CloudPort = String.Empty
                        If lTempDevice.DevicePort = 0 Then
                            lTempDevice.L4CloudPortAction = Nothing
                        Else
                            lTempDevice.L4CloudPortAction = DEVICE_LIST__UDP_L4_PORT_ACTION_ADD_L4
                        End If
                    End If
                Else
                    ' A UDP device whose stream check failed comes here too, because a failed
                    ' first condition falls through the TCP test to this branch.
                    lTempDevice.L4CloudPort = String.Empty
                    If lTempDevice.DevicePort = 0 Then
                        lTempDevice.L4CloudPortAction = Nothing
                    Else
                        lTempDevice.L4CloudPortAction = DEVICE_LIST__UDP_L4_PORT_ACTION_ADD_L4
                    End If

                End If

            End If

            ' Entries are keyed by MAC (or IP when MAC is empty), port and protocol, the key
            ' SyncDiscoveredDevices compares with. A later report for the same key replaces the
            ' earlier one.
            vIPMAC = BuildDeviceKey(lTempDevice)

            ' The update function ignores the old value and returns the new entry, so the result
            ' is the same whether the key existed or not.
            _discoveredDevices.AddOrUpdate(vIPMAC, lTempDevice, Function(ByVal key As String, ByVal oldValue As CoreDiscoveredDeviceV1) lTempDevice)
            RequestRefresh()
        End If
    End Sub

    Private Sub SyncDiscoveredDevices(sender As Object, vDevices As IEnumerable(Of Core.DiscoveredPlusDevice))
        If Me.InvokeRequired Then
            Try
                Me.Invoke(Sub() SyncDiscoveredDevices(sender, vDevices))
            Catch ex As System.AccessViolationException
            Catch ex As Exception

            End Try
        Else
            ' Replaces the dictionary contents with the reported list. Stored entries missing from
            ' the report are removed unless the client still says their stream is running, and
            ' then every reported device is added again.
            Dim vConfiguredDevice As Boolean
            ' Track devices to remove OUTSIDE the iteration
            Dim vDevicesToRemove As New List(Of String)()

            ' Find devices that are in the dictionary but NOT in the reported device list
            For Each lTempKeyPair In _discoveredDevices
                vConfiguredDevice = False

                ' Each stored key is compared with a key built from every reported device.
                ' vDevices is enumerated here for each stored entry and again at the end, so it
                ' must support repeated enumeration.
                For Each lDiscoveredDevice In vDevices
                    Dim lTempDevice As New CoreDiscoveredDeviceV1(lDiscoveredDevice)
                    If lTempKeyPair.Key = BuildDeviceKey(lTempDevice) Then
                        vConfiguredDevice = True
                        Exit For
                    End If
                Next

                If vConfiguredDevice = False Then
                    Dim vPortaction As Boolean = False

                    ' Protocols are compared in lower case. A missing entry with any other
                    ' protocol never sets vPortaction, so it is always removed.
                    If lTempKeyPair.Value.DeviceProtocol.ToLower = L4ToGrpcClient.cPROT_L4_UDP_LOWER Then
                        If Not _grpcClient Is Nothing Then

                            Dim vStatus As Boolean = False
                            If _grpcClient.GetUdpDataStreamStatus(lTempKeyPair.Value.IP, lTempKeyPair.Value.DevicePort, vStatus) Then
                                If vStatus Then vPortaction = True
                            End If

                        End If
                    ElseIf lTempKeyPair.Value.DeviceProtocol.ToLower = L4ToGrpcClient.cPROT_L4_TCP_LOWER Or lTempKeyPair.Value.DeviceProtocol.ToLower = L4ToGrpcClient.cPROT_L4_HTTP_LOWER Or lTempKeyPair.Value.DeviceProtocol.ToLower = L4ToGrpcClient.cPROT_L4_HTTPS_LOWER Then
                        If Not _grpcClient Is Nothing Then

                            Dim vStatus As Boolean = False
                            If _grpcClient.GetTcpDataStreamStatus(lTempKeyPair.Value.IP, lTempKeyPair.Value.DevicePort, vStatus) Then
                                If vStatus Then vPortaction = True
                            End If

                        End If
                    End If

                    ' Only remove if port action was not active
                    If vPortaction = False Then
                        ' An entry that still shows the remove action is not streaming by the
                        ' status checks above. Its stream is stopped before the entry is dropped.
                        If lTempKeyPair.Value.L4CloudPortAction = DEVICE_LIST__UDP_L4_PORT_ACTION_REMOVE_L4 Then
                            StopDeviceStream(lTempKeyPair.Value)
                        End If

                        vDevicesToRemove.Add(lTempKeyPair.Key)
                    End If
                End If
            Next
            ' Remove devices OUTSIDE the iteration
            For Each lKey In vDevicesToRemove
                ' Both reuse records are cleared for every removed key, whatever its protocol.
                ' Each call has its own Try, so a failure in the UDP call does not skip the TCP
                ' call or the removal.
                Try
                    _grpcClient.RemoveLocalUdpPortConnectionReuse(lKey) ' Remove Connection Reuse record to allow reconnect with same port in future

                Catch ex As Exception

                End Try

                Try
                    _grpcClient.RemoveLocalTcpPortConnectionReuse(lKey) ' Remove Connection Reuse record to allow reconnect with same port in future

                Catch ex As Exception

                End Try

                ' Keys are collected first and removed here, after the loop over the dictionary
                ' has finished.
                _discoveredDevices.TryRemove(lKey, Nothing)
            Next

            ' Re-adding goes through AddDiscoveredDevice, so excluded models are filtered out and
            ' each entry's L4 port fields are refreshed.
            For Each lDiscoveredDevice In vDevices
                AddDiscoveredDevice(lDiscoveredDevice)
            Next

            RequestRefresh()
        End If

    End Sub

    ''' <summary>
    ''' Both strings are lower-cased before Contains and the loop stops at the first match. An entry
    ''' of "abc" excludes a model "ABC-100", and an empty entry matches every model.
    ''' </summary>
    Private Function IsExcludedDevice(ByVal vModelName As String)
        Dim vMatch As Boolean = False

        For Each lDeviceString In ExcludedModelNames
            If vModelName.ToLower.Contains(lDeviceString.ToLower) Then
                ' Match found - exit the loop early
                vMatch = True
                Exit For
            End If
        Next
        Return vMatch

    End Function
    Private Function BuildDeviceKey(o As CoreDiscoveredDeviceV1) As String
        Dim sKey As String

        If o.MAC = String.Empty Then
            sKey = o.IP
        Else
            sKey = o.MAC
        End If
        sKey = sKey & DEVICE_LIST__UDP_L4_PORT & o.DevicePort & DEVICE_LIST__UDP_L4_PORT & o.DeviceProtocol
        Return sKey
    End Function

    Private Sub StopDeviceStream(o As CoreDiscoveredDeviceV1)
        ' Every protocol other than UDP goes to the TCP stop queue, including HTTP and HTTPS.
        If o.DeviceProtocol.ToLower = L4ToGrpcClient.cPROT_L4_UDP_LOWER Then
            QueueUdpStreamStop(o.IP, o.DevicePort, o.DeviceProtocol)
        Else
            QueueTcpStreamStop(o.IP, o.DevicePort, o.DeviceProtocol)
        End If
    End Sub

    Private Sub UpdateLocalPort(ByVal vIP As String, ByVal vPort As Integer, ByVal vProtocol As String)
        Dim vTempLocalPort As String
        Dim vTempLocalPortInt As Integer

        Try
            If Not _grpcClient Is Nothing Then

                ' 1. Get L4 Local Port
                If vProtocol.ToLower = L4ToGrpcClient.cPROT_L4_UDP_LOWER Then
                    ' The local port is looked up once for the protocol before the loop. It stays
                    ' empty when the lookup fails or the protocol is not known.
                    If _grpcClient.GetUdpDataStreamLocalPort(vIP, vPort, vTempLocalPortInt) Then
                        vTempLocalPort = vTempLocalPortInt.ToString
                    Else
                        vTempLocalPort = String.Empty
                    End If
                ElseIf vProtocol.ToLower = L4ToGrpcClient.cPROT_L4_TCP_LOWER Or vProtocol.ToLower = L4ToGrpcClient.cPROT_L4_HTTP_LOWER Or vProtocol.ToLower = L4ToGrpcClient.cPROT_L4_HTTPS_LOWER Then
                    If _grpcClient.GetTcpDataStreamLocalPort(vIP, vPort, vTempLocalPortInt) Then
                        vTempLocalPort = vTempLocalPortInt.ToString
                    Else
                        vTempLocalPort = String.Empty
                    End If
                Else
                    vTempLocalPort = String.Empty
                End If

                ' 2. Update discovered device items
                For Each lDevice In _discoveredDevices.Values
                    ' Toggles each matching entry. Add becomes Remove and shows the local port.
                    ' Any other action, including none, becomes Add with the port cleared.
                    ' Exceptions anywhere in the method are swallowed.
                    If lDevice.IP = vIP AndAlso lDevice.DevicePort = vPort.ToString() AndAlso lDevice.DeviceProtocol.ToLower() = vProtocol.ToLower() Then
                        If lDevice.L4CloudPortAction = DEVICE_LIST__UDP_L4_PORT_ACTION_ADD_L4 Then
                            lDevice.L4CloudPortAction = DEVICE_LIST__UDP_L4_PORT_ACTION_REMOVE_L4
                            lDevice.L4CloudPort = vTempLocalPort
                        Else
                            lDevice.L4CloudPortAction = DEVICE_LIST__UDP_L4_PORT_ACTION_ADD_L4
                            lDevice.L4CloudPort = String.Empty
                        End If
                    End If

                Next

                RequestRefresh()
            End If


        Catch ex As Exception
        End Try
    End Sub

    Private Sub UpdateDeviceStreamPort(ByVal vIP As String, ByVal vPort As Integer, ByVal vProtocol As String, vL4CloudPort As String, vL4CloudPortAction As String)
        Try
            ' Overwrites the port and action of every entry matching IP, port text and protocol,
            ' ignoring case. The non-short-circuit And evaluates all three comparisons for each
            ' entry.
            For Each lDevice In _discoveredDevices.Values
                If lDevice.IP = vIP And lDevice.DevicePort = vPort.ToString() And lDevice.DeviceProtocol.ToLower() = vProtocol.ToLower() Then
                    lDevice.L4CloudPort = vL4CloudPort
                    lDevice.L4CloudPortAction = vL4CloudPortAction
                End If
            Next

            RequestRefresh()

        Catch ex As Exception
        End Try
    End Sub

    Private Sub SetDeviceStreamPort(ByVal vIP As String, ByVal vPort As Integer, ByVal vProtocol As String, vL4CloudPort As String, vL4CloudPortAction As String)
        Try
            ' Same matching and overwrite as UpdateDeviceStreamPort, but AndAlso skips the later
            ' comparisons once one fails.
            For Each lDevice In _discoveredDevices.Values
                If lDevice.IP = vIP AndAlso lDevice.DevicePort = vPort.ToString() AndAlso lDevice.DeviceProtocol.ToLower() = vProtocol.ToLower() Then
                    lDevice.L4CloudPort = vL4CloudPort
                    lDevice.L4CloudPortAction = vL4CloudPortAction
                End If
            Next

            RequestRefresh()

        Catch ex As Exception
        End Try
    End Sub

    Private Sub RefreshStreamStates() Handles FrmUserCoreConnection.UpdateL4StreamsState
        Dim lActive As Boolean

        ' Without a gRPC client nothing happens, not even the marshal to the UI thread.
        If Not _grpcClient Is Nothing Then
            If Me.InvokeRequired Then
                Try
                    Me.Invoke(Sub() RefreshStreamStates())
                Catch ex As Exception
                End Try
            Else
                Try
                    lActive = False
                    ' An entry without an L4 cloud port gets an empty state. So does an entry
                    ' whose status query returns False.
                    For Each lDevice In _discoveredDevices.Values
                        If lDevice.L4CloudPort = String.Empty Then
                            lDevice.StreamState = String.Empty
                        ElseIf lDevice.DeviceProtocol.ToLower = L4ToGrpcClient.cPROT_L4_UDP_LOWER Then
                            If _grpcClient.GetUdpDataStreamStatus(lDevice.IP, lDevice.DevicePort, lActive) Then
                                If lActive Then
                                    lDevice.StreamState = DEVICE_LIST__UDP_STREAM_STATE_DATA_STREAMING
                                    ' Reset retry counter when successful
                                    Dim lKey As String = String.Format(CONNECTION_RETRY_KEY_FORMAT, lDevice.IP, lDevice.DevicePort)
                                    Dim lTempInt As Integer
                                    Dim lTempDateTime As DateTime

                                    _connectionRetryCounts.TryRemove(lKey, lTempInt)
                                    _lastRetryTimes.TryRemove(lKey, lTempDateTime)
                                Else

                                    lDevice.StreamState = DEVICE_LIST__UDP_STREAM_STATE_CONFIG_CHANGE_DETECTED
                                    ' Track connection attempts
                                    Dim lKey As String = String.Format(CONNECTION_RETRY_KEY_FORMAT, lDevice.IP, lDevice.DevicePort)
                                    ' A new key starts with 0 attempts and a last attempt of
                                    ' DateTime.MinValue, so the first retry always passes the
                                    ' delay check. Once attempts reach MaxAttempts, each later
                                    ' pass only logs a warning and the stream is not restarted
                                    ' again.
                                    Dim attempts As Integer = _connectionRetryCounts.GetOrAdd(lKey, 0)
                                    Dim lastAttemptTime As DateTime = _lastRetryTimes.GetOrAdd(lKey, DateTime.MinValue)

                                    ' Check retry limit
                                    If attempts >= MaxAttempts Then
                                        Log.Warning(DEVICE_LIST__UDP_LOG_RETRY_LIMIT, lDevice.IP, lDevice.DevicePort, MaxAttempts)
                                        Continue For
                                    End If

                                    ' Enforce a minimum delay between retry attempts
                                    Dim timeSinceLastAttempt = DateTime.Now - lastAttemptTime
                                    ' With MaxAttempts of 3, a stream that stays down is restarted
                                    ' at most three times, at least five seconds apart, measured
                                    ' in local time.
                                    If timeSinceLastAttempt.TotalSeconds < 5 Then
                                        ' Too soon since last attempt - skip this retry
                                        Continue For
                                    End If

                                    ' Proceed with retry attempt
                                    _connectionRetryCounts(lKey) = attempts + 1
                                    _lastRetryTimes(lKey) = DateTime.Now

                                    Log.Information(DEVICE_LIST__UDP_LOG_RETRY_ATTEMPT, attempts + 1, MaxAttempts, lDevice.IP, lDevice.DevicePort, timeSinceLastAttempt.TotalSeconds)

                                    ' The counters are raised before the restart call, so a start
                                    ' that throws still uses up an attempt.
                                    _grpcClient.StartUdpDataStream(lDevice.IP, lDevice.DevicePort)
                                End If
                            Else
                                lDevice.StreamState = String.Empty
                            End If

                        ElseIf lDevice.DeviceProtocol.ToLower = L4ToGrpcClient.cPROT_L4_TCP_LOWER Or lDevice.DeviceProtocol.ToLower = L4ToGrpcClient.cPROT_L4_HTTP_LOWER Or lDevice.DeviceProtocol.ToLower = L4ToGrpcClient.cPROT_L4_HTTPS_LOWER Then
                            If _grpcClient.GetTcpDataStreamStatus(lDevice.IP, lDevice.DevicePort, lActive) Then
                                If lActive Then
                                    lDevice.StreamState = DEVICE_LIST__UDP_STREAM_STATE_DATA_STREAMING
                                Else
                                    ' TCP, HTTP and HTTPS streams that are not active are stopped
                                    ' and started again on every pass, with no attempt limit or
                                    ' delay.
                                    lDevice.StreamState = DEVICE_LIST__UDP_STREAM_STATE_CONFIG_CHANGE_DETECTED
                                    _grpcClient.StopTcpDataStream(lDevice.IP, lDevice.DevicePort)
                                    _grpcClient.StartTcpDataStream(lDevice.IP, lDevice.DevicePort)
                                End If
                            Else
                                lDevice.StreamState = String.Empty
                            End If
                        End If
                    Next
                    RequestRefresh()

                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub ShowOverlay(ByVal vMessage As String)

        ' Does nothing when the wait dialog form is missing, so the three child forms stay
        ' enabled.
        If GetWaitDialogForm() IsNot Nothing Then 'Stop illegal calls / race conditions

            Me.SuspendLayout()

            GetWaitDialogForm().SuspendLayout()

            Me.GetCoreConnectionForm().Enabled = False
            GetCoreSystemsForm().Enabled = False
            GetUserLoginForm().Enabled = False

            GetWaitDialogForm().Text = Me.Text
            GetWaitDialogForm().lblWaitingText.Text = vMessage

            ' Centres the dialog in the client area with integer division: an 800-pixel client and
            ' a 300-pixel dialog give x = 250.
            GetWaitDialogForm().Location = New Point((ClientSize.Width - GetWaitDialogForm().Width) \ 2, (ClientSize.Height - GetWaitDialogForm().Height) \ 2)
            GetWaitDialogForm().Anchor = AnchorStyles.None

            GetWaitDialogForm().ResumeLayout(False)
            Me.ResumeLayout(False)

            GetWaitDialogForm().Visible = True
            GetWaitDialogForm().BringToFront()
            ' Update paints the dialog at once, so the message is visible before the caller
            ' continues on the UI thread.
            GetWaitDialogForm().Update()

        End If
    End Sub

    Private Sub HideOverlay()

        ' Unlike ShowOverlay there is no check for a missing wait dialog, and the three child
        ' forms are always enabled again.
        GetWaitDialogForm().Visible = False

        Me.GetCoreConnectionForm().Enabled = True
        GetCoreSystemsForm().Enabled = True
        GetUserLoginForm().Enabled = True

    End Sub

    Friend Sub RefreshStatusText(ByVal vText As String)
        'Nothing here 
    End Sub

    Public Shared Sub ControlEnableDoubleBuffered(ByVal obj As Object)
        If obj Is Nothing Then
            Return
        End If

        Try
            ' DoubleBuffered on Control is protected, so it is found with NonPublic binding and
            ' set by reflection. Objects without the property are left as they are, and errors are
            ' swallowed.
            Dim prop = obj.GetType().GetProperty(
           "DoubleBuffered",
       BindingFlags.Instance Or BindingFlags.NonPublic)
            If prop Is Nothing Then
                Return
            End If
            prop.SetValue(obj, True, Nothing)
        Catch e As Exception
        End Try


    End Sub

    Public Function FsGetAppNameAndVersion() As String
        ' Application.ProductVersion comes from the entry assembly's version attributes.
        Return "Version " + Application.ProductVersion
    End Function

    Private Function MaskEmail(ByVal vEmail As String) As String
        If String.IsNullOrEmpty(vEmail) Then
            Return String.Empty
        End If

        Try
            ' Input with no @, or with @ as its first character, becomes a single asterisk.
            Dim vAtIndex As Integer = vEmail.IndexOf("@"c)

            ' If no @ found, return asterisk only
            If vAtIndex <= 0 Then
                Return "*"
            End If

            ' Get first letter and everything from first @ onwards
            Dim firstLetter As String = vEmail.Substring(0, 1)
            ' The result is the first character, an asterisk, then everything from the first @ on,
            ' so the domain is kept and the rest of the local part is hidden.
            Dim afterAtSymbol As String = vEmail.Substring(vAtIndex)

            ' Return: first letter + asterisk + everything after first @
            Return firstLetter & "*" & afterAtSymbol
        Catch ex As Exception
            Return "*" ' Return just asterisk on any masking error
        End Try
    End Function

    Private Function StripUriQuery(ByVal vUrl As String) As String
        If String.IsNullOrEmpty(vUrl) Then
            Return String.Empty
        End If

        Try
            ' A relative or malformed URL makes the Uri constructor throw, and the Catch returns a
            ' single asterisk.
            Dim lUri As New Uri(vUrl)

            ' If no query, return as-is
            If String.IsNullOrEmpty(lUri.Query) Then
                Return vUrl
            End If

            ' Build masked URL: scheme + host + path + masked query
            Return lUri.Scheme & "://" & lUri.Host & lUri.AbsolutePath & "?XXXXX"
        Catch ex As Exception
            Return "*"
        End Try
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' _components is disposed only when disposing is True. The base Dispose runs in
            ' Finally, so it still runs if disposing the components throws.
            If disposing AndAlso _components IsNot Nothing Then
                _components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class

End Namespace
