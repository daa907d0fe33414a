' Watches a gRPC client's connection and shows its state on the connection form's core and SSH
' status labels, and wraps sign-in, subscriptions and heartbeat lookup on a Firebase realtime
' database client. RunMonitorAsync loops every 200 ms until its token is cancelled, updating
' labels through Invoke. When authorization or the connection is lost, it prompts the user and
' moves to the Login or Disconnected stage through GoToStageAsync. The _isBusy flag links passes:
' a connected pass sets it, and a later disconnected pass while the stage is Connected clears it,
' so that prompt appears once per lost connection. The Firebase helpers need
' SignInWithCredentialsAsync to have created and logged in _firebaseClient first; otherwise they
' return False or Nothing.
Imports System.ComponentModel
Imports Firebase.Database.Streaming
Imports MELDAREL.velneVia.L4ToGrpc.Classes
Imports Localization

Namespace MELDAREL.velneVia.L4ToGrpc

Partial Public Class MainForm
    Inherits Form

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As ComponentResourceManager = New ComponentResourceManager(GetType(MainForm))
        SuspendLayout()
        ' 
        ' MainForm
        ' 
        AutoScaleDimensions = New SizeF(6.0F, 13.0F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Silver
        ClientSize = New Size(1084, 611)
        Font = New Font(StringTable.GetText53(), 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Icon = CType(resources.GetObject(StringTable.GetText54()), Icon)
        MinimumSize = New Size(1100, 650)
        Name = StringTable.GetText55()
        Padding = New Padding(5)
        StartPosition = FormStartPosition.CenterScreen
        Text = StringTable.GetText56()
        ResumeLayout(False)

    End Sub

    Private Sub DisposeClient()
        _grpcClient.Dispose()
    End Sub

    ''' <summary>
    ''' Calls Clear on the four collections of systems, discovered devices and streams, so the same
    ''' instances are reused rather than replaced.
    ''' </summary>
    Private Sub ClearCaches()
        userCoreSystems.Clear()
        _discoveredDevices.Clear()
        _activeL4Streams.Clear()
        _deviceStreamsStaged.Clear()
    End Sub

    ''' <summary>
    ''' Unlike FocusSystemsFilter, this checks for a missing or hidden systems form before focusing,
    ''' instead of catching exceptions.
    ''' </summary>
    Private Sub FocusPrimaryControl()
        If GetCoreSystemsForm IsNot Nothing AndAlso GetCoreSystemsForm.Visible Then
            GetCoreSystemsForm.FilterTextBox.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The neutral, connected and disconnected variants of the core status label share a DimGray
    ''' background and differ only in text and foreground color; RunMonitorAsync picks one on each
    ''' pass.
    ''' </summary>
    Private Sub ShowStatusNeutral()
        GetCoreConnectionForm.CoreConnectionStatusShow.Text = StringTable.GetText57()
        GetCoreConnectionForm.CoreConnectionStatusShow.BackColor = Color.DimGray
        GetCoreConnectionForm.CoreConnectionStatusShow.ForeColor = Color.Black
    End Sub

    Private Sub ShowSshStatusNeutral()
        GetCoreConnectionForm.SshConnStatusValue.Text = StringTable.GetText57()
        GetCoreConnectionForm.SshConnStatusValue.BackColor = Color.DimGray
        GetCoreConnectionForm.SshConnStatusValue.ForeColor = Color.Black
    End Sub

    Private Sub ClearSshCloudPort()
        GetCoreConnectionForm.SshCloudPortValue.Text = String.Empty
    End Sub

    Private Sub ShowStatusConnected()
        GetCoreConnectionForm.CoreConnectionStatusShow.Text = StringTable.GetText58()
        GetCoreConnectionForm.CoreConnectionStatusShow.BackColor = Color.DimGray
        GetCoreConnectionForm.CoreConnectionStatusShow.ForeColor = Color.LightGreen
    End Sub

    Private Sub ShowStatusDisconnected()
        GetCoreConnectionForm.CoreConnectionStatusShow.Text = StringTable.GetText59()
        GetCoreConnectionForm.CoreConnectionStatusShow.BackColor = Color.DimGray
        GetCoreConnectionForm.CoreConnectionStatusShow.ForeColor = Color.Red
    End Sub

    ''' <summary>
    ''' The SSH variants take their background from the _connectedColor and _disconnectedColor
    ''' fields and use white text, unlike the core status label.
    ''' </summary>
    Private Sub ShowSshConnected()
        GetCoreConnectionForm.SshConnStatusValue.Text = StringTable.GetText31()
        GetCoreConnectionForm.SshConnStatusValue.BackColor = _connectedColor
        GetCoreConnectionForm.SshConnStatusValue.ForeColor = Color.White
    End Sub

    Private Sub ShowSshDisconnected()
        GetCoreConnectionForm.SshConnStatusValue.Text = StringTable.GetText34()
        GetCoreConnectionForm.SshConnStatusValue.BackColor = _disconnectedColor
        GetCoreConnectionForm.SshConnStatusValue.ForeColor = Color.White
    End Sub

    ''' <summary>
    ''' RunMonitorAsync runs this through Invoke about every 25 passes of its loop.
    ''' </summary>
    Private Sub RefreshSystemsConnectionStates()
        GetCoreSystemsForm.SyncConnectionState(True, String.Empty)
    End Sub

    ''' <summary>
    ''' Any exception from focusing is swallowed, so a missing or disposed systems form does not
    ''' reach the caller.
    ''' </summary>
    Private Sub FocusSystemsFilter()
        Try
            GetCoreSystemsForm.FilterTextBox.Focus()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs when FrmUserCoreConnection raises UserCoreDisconnect, and SubscribeUserSystemsAsync
    ''' also calls it directly; as an Async Sub, its callers do not wait for it to finish.
    ''' </summary>
    Private Async Sub ReconnectAsync() Handles FrmUserCoreConnection.UserCoreDisconnect
        Serilog.Log.Information(StringTable.GetText450())

        ' The empty Try keeps a failure to clear the port from stopping the overlay and the stage
        ' change below.
        Try
            GetCoreConnectionForm.SshCloudPortValue.Text = String.Empty
        Catch
        End Try

        ShowOverlay(StringTable.GetText451())
        ' The short delay and DoEvents let the overlay paint before GoToStageAsync starts.
        Await Task.Delay(50)
        Application.DoEvents()
        Await GoToStageAsync(ConnectionStage.Disconnected)
    End Sub

    ''' <summary>
    ''' Only cancellation ends the loop; an exception in one pass is caught and the next pass still
    ''' runs. Each pass takes 200 ms plus its own work and any open dialog, so the 5000 counter
    ''' counts passes rather than real time.
    ''' </summary>
    Private Async Function RunMonitorAsync(cancellationToken As Threading.CancellationToken) As Task
        Dim waitedMilliseconds As Integer = 0

        While Not cancellationToken.IsCancellationRequested
            Try
                ' With no client, the core and SSH labels are reset to neutral and the port is
                ' cleared on every pass.
                If _grpcClient Is Nothing Then
                    GetCoreConnectionForm.Invoke(New MethodInvoker(AddressOf ShowStatusNeutral))
                    GetCoreConnectionForm.Invoke(New MethodInvoker(AddressOf ShowSshStatusNeutral))
                    GetCoreConnectionForm.Invoke(New MethodInvoker(AddressOf ClearSshCloudPort))
                Else
                    If _grpcClient.Connected Then

                        ' Connected but not authorized sends the user back to sign-in through
                        ' GoToStageAsync with the Login stage.
                        If Not _grpcClient.AuthorizedUser Then
                            GetCoreConnectionForm.Hide()

                            If CustomMessageBox.ShowCustomMessageBox(StringTable.GetText452(), Text, CustomMessageBox.CustomMessageBoxButtons.OK, CustomMessageBox.CustomMessageBoxIcon.Error, Me, CustomMessageBox.CustomMessageBoxDefaultButton.Button1) = CustomMessageBox.CustomMessageBoxResult.OK Then
                                ShowOverlay(StringTable.GetText451())
                                Await Task.Delay(50)
                                Application.DoEvents()
                                Await GoToStageAsync(ConnectionStage.Login)
                            End If
                        End If

                        GetCoreConnectionForm.Invoke(New MethodInvoker(AddressOf ShowStatusConnected))
                        ' Setting _isBusy records that a connected state was seen, which arms the
                        ' one-time disconnect prompt in the branch below.
                        _isBusy = True
                    Else

                        GetCoreConnectionForm.Invoke(New MethodInvoker(AddressOf ShowStatusDisconnected))

                        ' Example: pass 1 is connected and sets _isBusy to True. Pass 2 is
                        ' disconnected with the stage Connected, so it clears _isBusy and shows
                        ' the prompt. Pass 3, still disconnected, only repaints the label red.
                        If _isBusy AndAlso _currentState = ConnectionStage.Connected Then
                            _isBusy = False

                            If CustomMessageBox.ShowCustomMessageBox(StringTable.GetText453(), Text, CustomMessageBox.CustomMessageBoxButtons.OK, CustomMessageBox.CustomMessageBoxIcon.Error, Me, CustomMessageBox.CustomMessageBoxDefaultButton.Button1) = CustomMessageBox.CustomMessageBoxResult.OK Then
                                ShowOverlay(StringTable.GetText451())
                                Await Task.Delay(50)
                                Application.DoEvents()
                                Await GoToStageAsync(ConnectionStage.Disconnected)
                            End If
                        End If
                    End If

                    Dim tcpStreamActive As Boolean

                    ' A False return from GetTcpDataStreamStatus is treated as an inactive stream,
                    ' whatever the output argument holds.
                    If Not _grpcClient.GetTcpDataStreamStatus(SshHost, SshPort, tcpStreamActive) Then
                        tcpStreamActive = False
                    End If

                    ' While the client still reports Connected and the stream is inactive, neither
                    ' branch runs and the SSH indicator keeps its last value.
                    If tcpStreamActive Then
                        GetCoreConnectionForm.Invoke(New MethodInvoker(AddressOf ShowSshConnected))
                    ElseIf Not _grpcClient.Connected Then
                        GetCoreConnectionForm.Invoke(New MethodInvoker(AddressOf ShowSshDisconnected))
                        GetCoreConnectionForm.Invoke(New MethodInvoker(AddressOf ClearSshCloudPort))
                    End If
                End If
            Catch ex As Exception
            Finally
                ' Adding in Finally means a pass that threw still counts toward the periodic
                ' refresh.
                waitedMilliseconds += 200
            End Try

            Try
                ' Every 25 passes (25 × 200 = 5000) the systems grid's connection states are
                ' refreshed and the counter starts again.
                If waitedMilliseconds >= 5000 Then
                    GetCoreSystemsForm.Invoke(New MethodInvoker(AddressOf RefreshSystemsConnectionStates))
                    waitedMilliseconds = 0
                End If
            Catch ex As Exception
            End Try

            ' The delay sits outside both Try blocks, so it runs after every pass.
            Await Task.Delay(200)
        End While
    End Function

    ''' <summary>
    ''' Any earlier client is disposed and replaced, so each sign-in starts from a new
    ''' FireBaseRealTimeDataBase; the result is LoginAsyncUser's Boolean.
    ''' </summary>
    Private Async Function SignInWithCredentialsAsync(userName As String, password As String) As Task(Of Boolean)
        _firebaseClient?.Dispose()
        _firebaseClient = New FireBaseClient.FireBaseRealTimeDataBase()
        Return Await _firebaseClient.LoginAsyncUser(userName, password)
    End Function

    ''' <summary>
    ''' Returns False without subscribing unless a client exists and reports Logged.
    ''' </summary>
    Private Async Function SubscribeUserSystemsAsync(onSystemChanged As Action(Of String, FireBaseClient.System, FirebaseEventType)) As Task(Of Boolean)
        If _firebaseClient Is Nothing Then
            Return False
        End If
        If Not _firebaseClient.Logged Then
            Return False
        End If

        ' If an exception's message contains either of two fixed strings, the status text is
        ' updated, ReconnectAsync starts without being awaited, and False is returned. Any other
        ' exception only puts its message into the status text.
        Try
            Return Await _firebaseClient.SubscribeToUserSystems(onSystemChanged)
        Catch ex As Firebase.Database.FirebaseException When ex.Message.Contains(StringTable.GetText454()) OrElse ex.Message.Contains(StringTable.GetText455())
            RefreshStatusText(StringTable.GetText456())
            ReconnectAsync()
            Return False
        Catch ex As Net.Http.HttpRequestException When ex.Message.Contains(StringTable.GetText454()) OrElse ex.Message.Contains(StringTable.GetText455())
            RefreshStatusText(StringTable.GetText457())
            ReconnectAsync()
            Return False
        Catch ex As Exception
            ' An exception that wraps an HttpRequestException is tested against the same two
            ' strings, so a wrapped error also starts a reconnect; otherwise it falls through to
            ' the generic message.
            If ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is Net.Http.HttpRequestException Then
                Dim httpException As Net.Http.HttpRequestException = CType(ex.InnerException, Net.Http.HttpRequestException)
                If httpException.Message.Contains(StringTable.GetText454()) OrElse httpException.Message.Contains(StringTable.GetText455()) Then
                    RefreshStatusText(StringTable.GetText458())
                    ReconnectAsync()
                    Return False
                End If
            End If

            ' String.Format inserts the exception's message into a status template.
            RefreshStatusText(String.Format(StringTable.GetText459(), ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' It has no catch, so exceptions reach the caller.
    ''' </summary>
    Private Async Function SubscribeAllUserSystemStatesAsync(onSystemStateChanged As Action(Of String, String, Object, FirebaseEventType)) As Task(Of Boolean)
        ' Uses the same login guard as SubscribeUserSystemsAsync: without a logged-in client it
        ' returns False and never subscribes.
        If _firebaseClient Is Nothing Then
            Return False
        End If
        If Not _firebaseClient.Logged Then
            Return False
        End If

        Return Await _firebaseClient.SubscribeToUserSystemsStateAll(onSystemStateChanged)
    End Function

    Private Async Function GetHeartBeatConfigAsync() As Task(Of FireBaseClient.HeartBeatConfig)
        ' Returns Nothing rather than throwing when there is no logged-in client, so callers must
        ' check the result for Nothing.
        If _firebaseClient Is Nothing Then
            Return Nothing
        End If
        If Not _firebaseClient.Logged Then
            Return Nothing
        End If

        Return Await _firebaseClient.GetHeartBeatConfig()
    End Function

End Class
End Namespace
