' Manages the form's session with the core service through the gRPC client. It connects when the
' user-systems form raises a connect request, tears the session down, and retries sign-in shortly
' after startup. A connect attempt shows an overlay and calls ConnectToCoreService with the login
' form's credentials. On success it records the connection details and advances to the Connected
' stage; on failure it maps the result to a warning message. Nested context classes hold a host,
' port, stream id and protocol for adding or removing UDP and TCP data streams. Their Run methods
' call the gRPC client synchronously and then push status updates back onto the form through
' Invoke.
Imports System.Threading
Imports FireBaseClient
Imports MELDAREL.velneVia.L4ToGrpc.Classes
Imports Localization
Imports Serilog

Namespace MELDAREL.velneVia.L4ToGrpc
    Partial Public Class MainForm
        Inherits System.Windows.Forms.Form

        ''' <summary>
        ''' Returns True only when a client existed and every teardown step finished without
        ''' throwing. It returns False both when there is no client and when the disconnect or
        ''' disposal throws. In that case _grpcClient keeps its reference and the discovered devices
        ''' are not cleared.
        ''' </summary>
        Private Async Function CloseCoreConnectionAsync() As Task(Of Boolean)
            If _grpcClient IsNot Nothing Then
                Try
                    ' Clean All Events
                    DisposeFirebaseClient()
                    ' Each RemoveHandler has its own Try so that failing to detach one handler
                    ' neither skips the other nor aborts the disconnect.
                    Try
                        RemoveHandler _grpcClient.DeviceConnectDiscovered, AddressOf OnDeviceDiscovered
                    Catch ex As Exception
                    End Try
                    Try
                        RemoveHandler _grpcClient.DeviceConnectDiscoveredAll, AddressOf SyncDiscoveredDevices
                    Catch ex As Exception
                    End Try

                    ' Disconnect
                    Await _grpcClient.DisconnectFromCoreService()

                    ' Setting the field to Nothing makes a second call return False. Clearing the
                    ' device list and requesting a refresh drops the devices found during the
                    ' closed session from the display.
                    _grpcClient.Dispose()
                    _grpcClient = Nothing
                    _discoveredDevices.Clear()
                    RequestRefresh()
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End If
            Return False
        End Function

        ''' <summary>
        ''' Runs when the user-systems form raises UserCoreConnect. If SerialNumber is Nothing or
        ''' empty, nothing happens: no overlay, no status text, no message.
        ''' </summary>
        Private Async Sub ConnectAsync(ConnectionInfo As ConnectionInfo) Handles FrmUserCoreSystems.UserCoreConnect
            Serilog.Log.Information(StringTable.GetText479(), ConnectionInfo.SerialNumber, ConnectionInfo.CoreName)
            Dim Results As TConnectionResult
            If ConnectionInfo.SerialNumber IsNot Nothing AndAlso ConnectionInfo.SerialNumber <> String.Empty Then
                ShowOverlay(StringTable.GetText480())
                ' The short delay and DoEvents give the overlay a chance to paint before the form
                ' waits on the connect call.
                Await Task.Delay(50)
                Application.DoEvents()

                ' When no user is authenticated, an empty uid is passed to the connect call.
                Dim userUid As String = String.Empty
                If _userAuth IsNot Nothing Then
                    userUid = _userAuth.userUid
                End If
                ' Email and password are read straight from the login form's text boxes, and the
                ' application level is always AppLevel4.
                Results = Await _grpcClient.ConnectToCoreService(GetUserLoginForm.tbxUserEmail.Text, GetUserLoginForm.tbxUserPass.Text, userUid, ConnectionInfo.SerialNumber, ConnectionInfo.SystemId, ConnectionInfo.Version, Core.tAppLevel.AppLevel4)
                If Results = TConnectionResult.ConnectionOk Then
                    ' Connected Core Server
                    _connectionInfo = ConnectionInfo
                    ' User and profile are taken from the labels on the core systems form. The
                    ' model comes from the client only after the connection is confirmed.
                    _connectionInfo.User = GetCoreSystemsForm.UserValueLabel.Text
                    _connectionInfo.Profile = GetCoreSystemsForm.ProfileValueLabel.Text
                    _connectionInfo.Model = _grpcClient.CoreModel
                    ' The overlay stays up until the device stage finishes. If GoToStageAsync
                    ' throws, HideOverlay is not reached.
                    Await GoToStageAsync(ConnectionStage.Connected)
                    HideOverlay()
                Else
                    ' Core Server Connection Error
                    RefreshStatusText(Results.ToString)
                    Dim userMessage As String
                    ' Several results share one message: the two velneVia connection/error cases,
                    ' the two gRpc connection/error cases, and UnknownError with any unlisted
                    ' value.
                    Select Case Results
                        Case TConnectionResult.ConnectionError
                            userMessage = StringTable.GetText481()
                        Case TConnectionResult.velneViaAccessError
                            userMessage = StringTable.GetText482()
                        Case TConnectionResult.velneViaAuthError
                            userMessage = StringTable.GetText483()
                        Case TConnectionResult.velneViaConnectionError
                            userMessage = StringTable.GetText484()
                        Case TConnectionResult.velneViaError
                            userMessage = StringTable.GetText484()
                        Case TConnectionResult.velneViaParamsError
                            userMessage = StringTable.GetText485()
                        Case TConnectionResult.gRpcAuthError
                            userMessage = StringTable.GetText486()
                        Case TConnectionResult.gRpcPermissionError
                            userMessage = StringTable.GetText487()
                        Case TConnectionResult.gRpcConnectionError
                            userMessage = StringTable.GetText488()
                        Case TConnectionResult.gRpcError
                            userMessage = StringTable.GetText488()
                        Case TConnectionResult.gRpcParamsError
                            userMessage = StringTable.GetText489()
                        Case TConnectionResult.ProfileNotCompatibleWithDeviceVersion
                            userMessage = StringTable.GetText490()
                        Case TConnectionResult.UnknownError
                            userMessage = StringTable.GetText491()
                        Case Else
                            userMessage = StringTable.GetText491()
                    End Select
                    ' The message box is owned by this form. The overlay is hidden only after the
                    ' box returns.
                    CustomMessageBox.ShowCustomMessageBox(userMessage, Me.Text, CustomMessageBox.CustomMessageBoxButtons.OK, CustomMessageBox.CustomMessageBoxIcon.Warning, Me, CustomMessageBox.CustomMessageBoxDefaultButton.Button1)

                    HideOverlay()
                    ' BeginInvoke queues the focus change to run after this handler yields back to
                    ' the message loop, rather than running it inline.
                    Me.BeginInvoke(New Action(AddressOf FocusPrimaryControl))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Waits five seconds, then signs in only when the login form exists and both the email and
        ''' password boxes are non-empty. Each outcome writes its own status text. Any exception
        ''' inside is caught and reported with its message, so the returned task does not fault.
        ''' </summary>
        Private Async Function AutoLoginAsync() As Task
            Try
                Await Task.Delay(5000)
                If GetUserLoginForm() IsNot Nothing AndAlso Not String.IsNullOrEmpty(GetUserLoginForm.tbxUserEmail.Text) AndAlso Not String.IsNullOrEmpty(GetUserLoginForm.tbxUserPass.Text) Then
                    RefreshStatusText(StringTable.GetText492())
                    ' An existing Firebase subscription to the user's systems is dropped before
                    ' signing in again, so the new subscription does not run alongside the old
                    ' one.
                    If _firebaseClient IsNot Nothing AndAlso _firebaseClient.Logged Then
                        _firebaseClient.UnsubscribeToUserSystems()
                    End If
                    If Await SignInWithCredentialsAsync(GetUserLoginForm.tbxUserEmail.Text, GetUserLoginForm.tbxUserPass.Text) Then
                        If Await SubscribeUserSystemsAsync(AddressOf OnSystemChangedAsync) Then
                            RefreshStatusText(StringTable.GetText493())
                        Else
                            RefreshStatusText(StringTable.GetText494())
                        End If
                    Else
                        RefreshStatusText(StringTable.GetText495())
                    End If
                Else
                    RefreshStatusText(StringTable.GetText496())
                End If
            Catch ex As Exception
                RefreshStatusText(String.Format(StringTable.GetText497(), ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Disconnects without disposing the client, detaching its handlers or clearing the
        ''' discovered devices, unlike CloseCoreConnectionAsync. It returns True whenever the
        ''' awaited disconnect completes.
        ''' </summary>
        Private Async Function DisconnectFromCoreAsync() As Task(Of Boolean)
            Await _grpcClient.DisconnectFromCoreService()
            Return True
        End Function

        <Serializable>
        Friend NotInheritable Class DelegateCache
            ''' <summary>
            ''' A single shared instance exposes the helper below.
            ''' </summary>
            Public Shared ReadOnly Instance As New DelegateCache()

            ''' <summary>
            ''' Compares in lower case: the profile text against the names of four UserProfile
            ''' members. For example, "Installer" lowers to "installer", matches, and gives False.
            ''' Any profile outside those four, such as "Operator", gives True.
            ''' </summary>
            Friend Function IsRegularUser(user As UserAuth) As Boolean
                Return user.userProfile.ToLower() <> UserProfile.Installer.ToString().ToLower() AndAlso
                    user.userProfile.ToLower() <> UserProfile.Administrator.ToString().ToLower() AndAlso
                    user.userProfile.ToLower() <> UserProfile.Superadmin.ToString().ToLower() AndAlso
                    user.userProfile.ToLower() <> UserProfile.Manufacturer.ToString().ToLower()
            End Function
        End Class

        ''' <summary>
        ''' The caller fills the fields before calling Run. Run blocks with Thread.Sleep and
        ''' performs UI work through Owner.Invoke, so running it on the UI thread would freeze the
        ''' form while it waits.
        ''' </summary>
        Friend NotInheritable Class UdpAddContext
            Public Host As String
            Public Port As Integer
            Public StreamId As Integer
            Public Protocol As String
            Public Owner As MainForm

            Friend Sub Run()
                Try
                    Dim StreamActive As Boolean = False
                    ' The loop repeats while the call returns True, polling every 100 ms up to 30
                    ' times. That is about 3 seconds at most before the add is attempted anyway.
                    Dim res As Boolean = Owner._grpcClient.GetUdpDataStreamActive(Host, Port, StreamActive)
                    Dim maxWaitTime As Integer = 0
                    While res AndAlso maxWaitTime < 30
                        Thread.Sleep(100)
                        maxWaitTime += 1
                        res = Owner._grpcClient.GetUdpDataStreamActive(Host, Port, StreamActive)
                    End While
                    ' Worked cases for the extra pause. If the first check returns False,
                    ' maxWaitTime stays 0 and there is no pause. If a recheck turns False after,
                    ' say, 4 polls, a further 150 ms pause follows. If all 30 polls stay True, the
                    ' loop ends at 30, there is no pause, and the add still runs.
                    If maxWaitTime > 0 AndAlso maxWaitTime < 30 Then
                        ' Wait for UDP Stop Server. Min Time After Server Accepts New Connection.
                        Thread.Sleep(150)
                    End If
                    If Owner._grpcClient.AddUdpDataStream(Host, Port, StreamId) Then
                        ' The endpoint key uses the same format as UdpRemoveContext, so either
                        ' path clears the same retry-count and last-retry entries.
                        Dim itemKey As String = String.Format(StringTable.GetText44(), Host, Port)
                        Owner._connectionRetryCounts.TryRemove(itemKey, Nothing)
                        Owner._lastRetryTimes.TryRemove(itemKey, Nothing)
                        ' Invoke is synchronous, so Run does not return until the UI update has
                        ' finished on the form's thread.
                        Owner.Invoke(New MethodInvoker(AddressOf ReportStarted))
                    Else
                        Owner.Invoke(New MethodInvoker(AddressOf ReportFailed))
                    End If
                Catch ex As Exception
                    ' On an exception, the port row is reset the same way as in ReportFailed, but
                    ' the status text carries the exception message.
                    Owner.Invoke(New MethodInvoker(Sub()
                                                       Owner.RefreshStatusText(String.Format(StringTable.GetText500(), ex.Message))
                                                       Owner.SetDeviceStreamPort(Host, Port, Protocol, String.Empty, StringTable.GetText21())
                                                   End Sub))
                End Try
            End Sub

            ''' <summary>
            ''' Runs on the UI thread. It resyncs the UDP stream list before writing the new stream
            ''' id and the started status into the device port row.
            ''' </summary>
            Friend Sub ReportStarted()
                Owner.RefreshStatusText(String.Format(StringTable.GetText498(), Host, Port, StreamId))
                Owner.SyncUdpStreams()
                Owner.SetDeviceStreamPort(Host, Port, Protocol, StreamId.ToString(), StringTable.GetText20())
            End Sub

            Friend Sub ReportFailed()
                Owner.RefreshStatusText(String.Format(StringTable.GetText499(), Host, Port))
                Owner.SetDeviceStreamPort(Host, Port, Protocol, String.Empty, StringTable.GetText21())
            End Sub
        End Class

        ''' <summary>
        ''' Removal is keyed by host and port alone, so this context carries no stream id.
        ''' </summary>
        Friend NotInheritable Class UdpRemoveContext
            Public Host As String
            Public Port As Integer
            Public Protocol As String
            Public Owner As MainForm

            ''' <summary>
            ''' Removes the UDP stream for Host and Port. On success it clears the retry entries for
            ''' that endpoint.
            ''' </summary>
            Friend Sub Run()
                ' Unlike the add path, there is no polling or pause before the stream is removed.
                Try
                    If Owner._grpcClient.RemoveUdpDataStream(Host, Port, True) Then
                        Dim itemKey As String = String.Format(StringTable.GetText44(), Host, Port)
                        Owner._connectionRetryCounts.TryRemove(itemKey, Nothing)
                        Owner._lastRetryTimes.TryRemove(itemKey, Nothing)
                        Owner.Invoke(New MethodInvoker(AddressOf ReportStopped))
                    Else
                        Owner.Invoke(New MethodInvoker(AddressOf ReportFailed))
                    End If
                Catch ex As Exception
                    Owner.Invoke(New MethodInvoker(Sub()
                                                       Owner.RefreshStatusText(String.Format(StringTable.GetText504(), ex.Message))
                                                       Owner.SetDeviceStreamPort(Host, Port, Protocol, String.Empty, StringTable.GetText21())
                                                   End Sub))
                End Try
            End Sub

            ''' <summary>
            ''' Only the stream list is resynced here; the device port row is left for
            ''' SyncUdpStreams to reflect.
            ''' </summary>
            Friend Sub ReportStopped()
                Owner.RefreshStatusText(String.Format(StringTable.GetText501(), Host, Port))
                Owner.SyncUdpStreams()
            End Sub

            Friend Sub ReportFailed()
                ' A failed removal leaves the row showing no stream id and the GetText21 status,
                ' the same as a failed add.
                Owner.RefreshStatusText(String.Format(StringTable.GetText502(), Host, Port))
                Owner.SetDeviceStreamPort(Host, Port, Protocol, String.Empty, StringTable.GetText21())
            End Sub
        End Class

        ''' <summary>
        ''' ResolveStreamInfo ignores both its key and the existing value and always returns Info.
        ''' Any stored entry is therefore replaced outright.
        ''' </summary>
        Friend NotInheritable Class DeviceStreamInfoHolder
            Public Info As DeviceL4StreamInfo

            Friend Function ResolveStreamInfo(key As String, existing As DeviceL4StreamInfo) As DeviceL4StreamInfo
                Return Info
            End Function
        End Class

        ''' <summary>
        ''' Uses the same wait-then-add sequence as UdpAddContext. It differs in two ways: a
        ''' successful add does not clear the endpoint's retry entries, and the SSH endpoint's
        ''' fields on the core connection form are kept in step.
        ''' </summary>
        Friend NotInheritable Class TcpAddContext
            Public Host As String
            Public Port As Integer
            Public StreamId As Integer
            Public Protocol As String
            Public Owner As MainForm

            Friend Sub Run()
                Try
                    Dim StreamActive As Boolean = False
                    ' Same polling rule as the UDP path: up to 30 checks 100 ms apart while the
                    ' call returns True.
                    Dim res As Boolean = Owner._grpcClient.GetTcpDataStreamActive(Host, Port, StreamActive)
                    Dim maxWaitTime As Integer = 0
                    While res AndAlso maxWaitTime < 30
                        Thread.Sleep(100)
                        maxWaitTime += 1
                        res = Owner._grpcClient.GetTcpDataStreamActive(Host, Port, StreamActive)
                    End While
                    ' The 150 ms pause happens only when at least one recheck ran and the wait
                    ' ended before the 30-poll cap.
                    If maxWaitTime > 0 AndAlso maxWaitTime < 30 Then
                        ' Wait for TCP Stop Server. Min Time After Server Accepts New Connection.
                        Thread.Sleep(150)
                    End If
                    If Owner._grpcClient.AddTcpDataStream(Host, Port, StreamId) Then
                        Owner.Invoke(New MethodInvoker(AddressOf ReportStarted))
                    Else
                        Owner.Invoke(New MethodInvoker(AddressOf ReportFailed))
                    End If
                Catch ex As Exception
                    Owner.Invoke(New MethodInvoker(Sub()
                                                       Owner.RefreshStatusText(String.Format(StringTable.GetText506(), ex.Message))
                                                       Owner.SetDeviceStreamPort(Host, Port, Protocol, String.Empty, StringTable.GetText21())
                                                       ' The main connection form's local port and stream
                                                       ' status are touched only when Host equals
                                                       ' Owner.SshHost and Port equals
                                                       ' Owner.SshPort.
                                                       If Host = Owner.SshHost AndAlso Port = Owner.SshPort Then
                                                           Owner.GetCoreConnectionForm.SshCloudPortValue.Text = String.Empty
                                                           Owner.GetCoreConnectionForm.SshConnStatusValue.Text = StringTable.GetText34()
                                                           Owner.GetCoreConnectionForm.SshConnStatusValue.BackColor = Owner._disconnectedColor
                                                           Owner.GetCoreConnectionForm.SshConnStatusValue.ForeColor = Color.White
                                                       End If
                                                   End Sub))
                End Try
            End Sub

            Friend Sub ReportStarted()
                ' Runs on the UI thread via Invoke. It resyncs the TCP stream list before updating
                ' the device port row with the new stream id.
                Owner.RefreshStatusText(String.Format(StringTable.GetText503(), Host, Port, StreamId))
                Owner.SyncTcpStreams()
                Owner.SetDeviceStreamPort(Host, Port, Protocol, StreamId.ToString(), StringTable.GetText20())
                ' When the stream is the SSH endpoint, the cloud port label shows the assigned
                ' stream id.
                If Host = Owner.SshHost AndAlso Port = Owner.SshPort Then
                    Owner.GetCoreConnectionForm.SshCloudPortValue.Text = StreamId.ToString()
                End If
            End Sub

            Friend Sub ReportFailed()
                Owner.RefreshStatusText(String.Format(StringTable.GetText505(), Host, Port))
                Owner.SetDeviceStreamPort(Host, Port, Protocol, String.Empty, StringTable.GetText21())
                ' For the SSH endpoint, a failure clears the cloud port and shows the GetText34
                ' status in the disconnected colour with white text, matching the exception path
                ' in Run.
                If Host = Owner.SshHost AndAlso Port = Owner.SshPort Then
                    Owner.GetCoreConnectionForm.SshCloudPortValue.Text = String.Empty
                    Owner.GetCoreConnectionForm.SshConnStatusValue.Text = StringTable.GetText34()
                    Owner.GetCoreConnectionForm.SshConnStatusValue.BackColor = Owner._disconnectedColor
                    Owner.GetCoreConnectionForm.SshConnStatusValue.ForeColor = Color.White
                End If
            End Sub
        End Class

        Partial Friend NotInheritable Class TcpRemoveContext
            Public Host As String
            Public Port As Integer
            Public Protocol As String
            Public Owner As MainForm
            Public RemoveSucceededCallback As ExceptionHandling.Callback
            Public FailureAction As ExceptionHandling.Callback
        End Class
    End Class
End Namespace
