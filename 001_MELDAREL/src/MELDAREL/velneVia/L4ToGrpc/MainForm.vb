Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports Serilog
Imports FireBaseClient
Imports MELDAREL.velneVia.L4ToGrpc.Classes


Namespace MELDAREL.velneVia.L4ToGrpc

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class MainForm
    Inherits Form

#Region " Declarations "
    Friend Const EnabledFlag As Boolean = True
    Friend Const DisabledFlag As Boolean = False
    Friend Const EmptyText As String = ""
    Friend Const DefaultPort As Integer = 60000
    Friend ReadOnly ExcludedModelNames As String() = {Localization.StringTable.GetText9()}
    Friend SshPort As Integer
    Friend HeartBeatOffset As UInt16
    ''' <summary>
    ''' UInt16 limits these values to 0 to 65535.
    ''' </summary>
    Friend HeartBeatPeriod As UInt16
    Friend HeartBeatTimeout As UInt16
    Friend Const BatchSize As Integer = 200
    Friend Const AppTitle As String = "EVAC Cloud Connect"
    ' Keys of the heartbeat config in the cloud database.
    Friend Const SU_ITEM__HEART_BEAT_PERIOD As String = "period"
    Friend Const SU_ITEM__HEART_BEAT_OFFSET As String = "offset"
    ' The device grid's action texts and key separator, as the connection form compares them.
    Friend Shared ReadOnly DEVICE_LIST__UDP_L4_PORT_ACTION_ADD_L4 As String = Localization.StringTable.GetText21()
    Friend Shared ReadOnly DEVICE_LIST__UDP_L4_PORT_ACTION_REMOVE_L4 As String = Localization.StringTable.GetText20()
    Friend Shared ReadOnly DEVICE_LIST__UDP_L4_PORT As String = Localization.StringTable.GetText42()
    Friend Shared ReadOnly CONNECTION_RETRY_KEY_FORMAT As String = Localization.StringTable.GetText44()
    Friend Const DEVICE_LIST__UDP_STREAM_STATE_DATA_STREAMING As String = "Data streaming"
    Friend Const DEVICE_LIST__UDP_STREAM_STATE_CONFIG_CHANGE_DETECTED As String = "Config change detected"
    Friend Const DEVICE_LIST__UDP_LOG_RETRY_LIMIT As String = "[UDP Stream] Retry limit reached for {DeviceAddr}:{DevicePort} after {MaxAttempts} attempts"
    Friend Const DEVICE_LIST__UDP_LOG_RETRY_ATTEMPT As String = "[UDP Stream] Retry {Attempt}/{MaxAttempts} for {DeviceAddr}:{DevicePort}, {Seconds} s after the last one"
    Friend Const USER_MESSAGE__STOP_DEVICE_DETECTION As String = "[Discovery] Discovered device list cleared"

    'Gestione menu
    Private _formState As ConnectionStage = ConnectionStage.None   ' Variabile di stato corrente
    Private _sessionState As SessionState
    Private WithEvents FrmUserLogin As frmUserLoginClass
    Private WithEvents FrmUserAccountSelect As frmUserAccountSelectClass
    Private WithEvents FrmUserCoreSystems As frmUserCoreSystemsClass
    Private WithEvents FrmUserCoreConnection As frmUserCoreConnectionClass
    Private WithEvents FrmWaitDialog As frmWaitingDialogClass
    Private _firebaseClient As FireBaseClient.FireBaseRealTimeDataBase
    Private _grpcClient As L4ToGrpcClient                          ' Client velneVia 
    ''' <summary>
    ''' Values feed the systems grid; the grid code matches entries by uid, not by reference.
    ''' </summary>
    Public userCoreSystems As New ConcurrentDictionary(Of String, UserCoreSystem)        ' Elenco dei sistemi utente Core disponibili  
    Public userCoreSystemsBinding As BindingSource

    ' *** Variables for preserving selection during updates ***
    Private _selectedSystemUid As String = String.Empty
    Private _hasSelection As Boolean = False

    ' *** eSiteDiscover state ***
    Friend _discoveredDevices As New ConcurrentDictionary(Of String, CoreDiscoveredDeviceV1)
    Friend _discoveredBinding As BindingSource
    ' *** Variables for preserving selection during updates ***
    Private _lastUid As String = String.Empty
    Private _hasPendingSelection As Boolean = False
    Private _lastUpdateTime As DateTime = DateTime.MinValue
    Private _lastConnectTime As DateTime = DateTime.MinValue
    ' *** DataGridView update throttling ***
    Private Const TimerIntervalMs As Integer = 500 ' Minimum interval between updates
    ''' <summary>
    ''' These are Windows Forms timers, so their Tick handlers run on the UI thread and can touch
    ''' the grids directly.
    ''' </summary>
    Private _statusTimer As Timer
    Private _refreshTimer As Timer
    Private _statusRefreshPending As Boolean = False
    Private _refreshPending As Boolean = False
    ' *** Form title update timer (ogni 5 secondi) ***
    Private _versionTimer As Timer
    Private _suppressRefresh As Boolean = False
    Private _pendingUpdates As Integer = 0
    ' *** Checkbox selection preservation per CoreUserSystems ***
    Private _checkedStates As New Dictionary(Of String, Boolean)
    Private _isRefreshing As Boolean = False
    ' *** L4 Stream monitoring ***
    Private _activeL4Streams As New ConcurrentDictionary(Of String, DeviceL4StreamInfo)
    Private _deviceStreamsStaged As New ConcurrentDictionary(Of String, DeviceL4StreamInfo)
    Private _selectedIndex As Integer = -1
    Private _connectionInfo As ConnectionInfo         ' Informazioni di connessione cloud
    Private _currentState As ConnectionStage = ConnectionStage.None
    Private _userAuth As FireBaseClient.UserAuth = Nothing                                    ' Autenticazione utente corrente
    Private _isBusy As Boolean = False
    Private _offlineColor As Color = Color.Gray
    Private _connectedColor As Color = Color.DarkGreen
    Private _disconnectedColor As Color = Color.OrangeRed
    Private _backgroundTask As Task ' Task di connessione corrente
    Private _cancellation As Threading.CancellationTokenSource ' Cancellation token per il task di connessione corrente
    ' *** Contatori di fallimenti e primo fallimento per ogni device TCP ***
    Private _connectionRetryCounts As New ConcurrentDictionary(Of String, Integer)
    Private _lastRetryTimes As New ConcurrentDictionary(Of String, DateTime)

    ' Costanti per il retry automatico delle connessioni TCP
    Private Const MaxAttempts As Integer = 3
    Private Const MaxFailures As Integer = 5

    Private _components As System.ComponentModel.IContainer

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    Friend Function GetUserLoginForm() As frmUserLoginClass
        Return FrmUserLogin
    End Function

    Private Sub SetUserLoginForm(form As frmUserLoginClass)
        FrmUserLogin = form
    End Sub

    Friend Function GetAccountSelectForm() As frmUserAccountSelectClass
        Return FrmUserAccountSelect
    End Function

    Private Sub SetAccountSelectForm(form As frmUserAccountSelectClass)
        FrmUserAccountSelect = form
    End Sub

    Friend Function GetCoreSystemsForm() As frmUserCoreSystemsClass
        Return FrmUserCoreSystems
    End Function

    Private Sub SetCoreSystemsForm(form As frmUserCoreSystemsClass)
        FrmUserCoreSystems = form
    End Sub

    Friend Function GetCoreConnectionForm() As frmUserCoreConnectionClass
        Return FrmUserCoreConnection
    End Function

    Private Sub SetCoreConnectionForm(form As frmUserCoreConnectionClass)
        FrmUserCoreConnection = form
    End Sub

    Friend Function GetWaitDialogForm() As frmWaitingDialogClass
        Return FrmWaitDialog
    End Function

    Private Sub SetWaitDialogForm(form As frmWaitingDialogClass)
        FrmWaitDialog = form
    End Sub

#Region " Menu "
    Private Sub ConfirmClose(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        ' Disabled means the close was already confirmed. Application.Exit raises Closing again,
        ' and that second pass must not ask again.
        If Not Me.Enabled Then Return
        If CustomMessageBox.ShowCustomMessageBox(Localization.StringTable.GetText10(),
                                                 Text,
                                                 CustomMessageBox.CustomMessageBoxButtons.YesNo,
                                                 CustomMessageBox.CustomMessageBoxIcon.Question,
                                                 Me,
                                                 CustomMessageBox.CustomMessageBoxDefaultButton.Button1) = CustomMessageBox.CustomMessageBoxResult.No Then
            e.Cancel = True
            Return
        End If

        ' Si chiude
        e.Cancel = True

        ' The close was cancelled above so the form stays alive while cleanup runs off the UI
        ' thread. Disabling it blocks input until the task below calls Application.Exit.
        Me.Enabled = False
        Me.Text = Localization.StringTable.GetText11()
        ' Lets the disabled state and the new title paint before the log flush and cleanup start.
        Application.DoEvents()

        ' Flush finale dei log prima della chiusura
        Try
            Log.Information(Localization.StringTable.GetText12())
            Log.Information(Localization.StringTable.GetText13())
            Log.Information(Localization.StringTable.GetText12())
            ' After this call Serilog's static logger is closed, so any Log calls made during the
            ' cleanup below are not written.
            Log.CloseAndFlush()      ' Forza scrittura tutti log prima di uscire
        Catch ex As Exception
            ' Ignora errori durante la chiusura
        End Try

        ' Esegui cleanup asincrono per evitare blocchi
        Task.Run(Sub()
                     ReleaseResources()

                     Dim exitAction As Action = Sub() Application.Exit()
                     ' Application.Exit is marshalled to the UI thread. After the user confirms,
                     ' this is the only path in this handler that actually closes the app.
                     Me.Invoke(exitAction)
                 End Sub)
    End Sub

#End Region

#Region " Gestione timer del form "

    ''' <summary>
    ''' Pulisce tutte le risorse asincrone in modo controllato
    ''' </summary>
    Private Sub ReleaseResources()
        ' Order matters. Timers stop first so no tick starts a grid refresh during teardown. The
        ' token is cancelled before the background task is waited on. The cloud session is closed
        ' before its client is disposed.
        Try
            ' 1. Ferma tutti i timer
            If _statusTimer IsNot Nothing Then
                _statusTimer.Enabled = False
                _statusTimer.Dispose()
                _statusTimer = Nothing
            End If

            If _refreshTimer IsNot Nothing Then
                _refreshTimer.Enabled = False
                _refreshTimer.Dispose()
                _refreshTimer = Nothing
            End If

            If _versionTimer IsNot Nothing Then
                _versionTimer.Enabled = False
                _versionTimer.Dispose()
                _versionTimer = Nothing
            End If

            ' 2. Cancella tutte le operazioni asincrone in corso
            If _cancellation IsNot Nothing Then
                _cancellation.Cancel()

                ' Attendi brevemente che i task si concludano
                Try
                    If _backgroundTask IsNot Nothing Then
                        ' Wait returns False after 500 ms instead of throwing, so the token source
                        ' is disposed next even if the task is still running.
                        _backgroundTask.Wait(500) ' Wait max 500ms
                    End If
                Catch ex As Exception
                    ' Task cancellation exceptions sono attese, ignora
                End Try

                _cancellation.Dispose()
                _cancellation = Nothing
            End If

            ' 3. Cleanup del cloud client
            If _grpcClient IsNot Nothing Then
                ' Chiudi le connessioni attive in modo sincrono
                Try
                    ' Unlike the Firebase step, this wait and the dispose wait below have no time
                    ' limit, so closing waits until they complete.
                    Task.Run(Function() DisconnectFromCoreAsync()).Wait()
                Catch ex As Exception
                    ' Errore disconnessione normale, ignora e procedi  
                End Try

                ' Dispose del client
                Try
                    Task.Run(Sub() _grpcClient.Dispose()).Wait()
                Catch ex As Exception
                    ' Errore durante dispose, ignora
                End Try

                _grpcClient = Nothing
            End If

            ' 4. Cleanup del client Firebase
            Try
                ' A timeout after 1000 ms is not an error: Wait just returns and shutdown
                ' continues.
                Task.Run(Sub() DisposeFirebaseClient()).Wait(1000)
            Catch ex As Exception
                ' Problemi con dispose, ignora e procedi
            End Try

        Catch ex As Exception
            ' Errore generale durante cleanup - ignora per permettere chiusura
            ' Ultimo tentativo di pulizia forzata
            Try
                If _grpcClient IsNot Nothing Then
                    ' Only drops the reference; the client is not disposed on this path.
                    _grpcClient = Nothing
                End If
            Catch
                ' Ignora errori finali
            End Try
        End Try
    End Sub

#End Region

#Region " Timers "
    'Inizializza timers dell'istanza 
    Private Sub InitializeTimers()
        ' Timer for CoreUserSystems updates
        _statusTimer = New Timer With {.Interval = TimerIntervalMs}
        ' Both throttle timers start disabled. ScheduleRefresh enables them and each tick disables
        ' its own timer, so they act as one-shot 500 ms debounces.
        AddHandler _statusTimer.Tick, AddressOf OnStatusTimerTick

        ' Timer for eSiteDiscovery updates
        _refreshTimer = New Timer With {.Interval = TimerIntervalMs}
        AddHandler _refreshTimer.Tick, AddressOf OnRefreshTimerTick

        ' Timer for form title updates (ogni 5 secondi)
        _versionTimer = New Timer With {.Interval = 5000, .Enabled = False}
        ' Starts disabled; the title is refreshed only while it is enabled and the cloud client
        ' reports Connected.
        AddHandler _versionTimer.Tick, AddressOf OnVersionTimerTick
    End Sub

    ''' <summary>
    ''' Handles the timer tick for CoreUserSystems DataGridView update throttling.
    ''' Processes pending updates.
    ''' </summary>
    Private Sub OnStatusTimerTick(sender As Object, e As EventArgs)
        ' Stop the timer to prevent multiple invocations
        If _statusTimer IsNot Nothing Then
            _statusTimer.Enabled = False
        End If

        ' Process pending update if any
        If _statusRefreshPending Then
            ' Cleared before refreshing so a request made during the refresh schedules another
            ' pass instead of being lost.
            _statusRefreshPending = False
            RefreshCoreSystemsGrid()
        End If
    End Sub

    ''' <summary>
    ''' Handles the timer tick for eSiteDiscovery DataGridView update throttling.
    ''' Processes pending updates.
    ''' </summary>
    Private Sub OnRefreshTimerTick(sender As Object, e As EventArgs)
        ' Stop the timer to prevent multiple invocations
        If _refreshTimer IsNot Nothing Then
            _refreshTimer.Enabled = False
        End If

        ' Process pending update if any
        If _refreshPending Then
            _refreshPending = False
            RefreshDiscoveredDevices()
        End If
    End Sub

    ''' <summary>
    ''' Handles the timer tick every 5 seconds.
    ''' Updates the form title when connected to a core system.
    ''' </summary>
    Private Sub OnVersionTimerTick(sender As Object, e As EventArgs)
        Try

            ' Aggiorna il titolo della form se il client è connesso a un system core
            If _grpcClient IsNot Nothing AndAlso _grpcClient.Connected Then
                Me.Text = FsGetAppNameAndVersion()
            End If

        Catch ex As Exception
            ' Ignora eventuali errori nell'aggiornamento del titolo
        End Try
    End Sub

#End Region

#Region " DataGridView update management"

    ''' <summary>
    ''' Throttled update method for the core systems grid to prevent excessive redraws
    ''' </summary>
    Private Sub ScheduleRefresh()
        ' Always run on the UI thread
        If Me.InvokeRequired Then
            ' Invoke is synchronous; the re-entered call finds InvokeRequired False and continues
            ' on the UI thread.
            Me.Invoke(Sub() ScheduleRefresh())
            Return
        End If

        ' While suppressed, requests are dropped, not queued. The pending flag is not set, so
        ' nothing refreshes when suppression ends unless a new request arrives.
        If Not _suppressRefresh Then
            ' Without a timer, update immediately
            If _statusTimer Is Nothing Then
                ' With no timer (before InitializeTimers or after ReleaseResources) the grid
                ' refreshes at once.
                RefreshCoreSystemsGrid()
                Return
            End If

            ' Mark update as pending and start the timer
            _statusRefreshPending = True
            ' Repeated calls within the interval only set the flag, e.g. ten status changes in 500
            ' ms cause one refresh.
            If Not _statusTimer.Enabled Then
                _statusTimer.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Performs the actual DataGridView update for CoreUserSystems.
    ''' Preserves current selection and checkbox states during updates.
    ''' </summary>
    Private Sub RefreshCoreSystemsGrid()
        Try
            Dim changedUids As List(Of String)

            ' Save the currently selected system
            If FrmUserCoreSystems.UserCoreSystemsGrid.SelectedRows.Count > 0 Then
                Dim row As DataGridViewRow = FrmUserCoreSystems.UserCoreSystemsGrid.SelectedRows(0)
                If row.DataBoundItem IsNot Nothing Then
                    Dim system As UserCoreSystem = CType(row.DataBoundItem, UserCoreSystem)
                    ' The flag stays set until RestoreSelection either finds this uid or gives up
                    ' on it.
                    _selectedSystemUid = system.uid
                    _hasSelection = True
                End If
            End If

            ' *** Detect users with changes BEFORE updating DataSource ***
            changedUids = GetChangedSystemUids()
            ' Checkbox values live only in the grid rows, so they are saved before rebinding and
            ' written back by SetUserCheckBoxes afterwards.
            UpdateCheckedStates(changedUids)
            SyncDataSource()
            SetUserCheckBoxes(changedUids)

            ' Restore selection after update
            If _hasSelection AndAlso Not String.IsNullOrEmpty(_selectedSystemUid) Then
                RestoreSelection()
            End If
        Catch ex As TaskCanceledException
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Updates the DataSource of the core systems grid.
    ''' </summary>
    Private Sub SyncDataSource()
        Try

            ' Complete setup 
            If userCoreSystemsBinding.DataSource Is Nothing Then
                If FrmUserCoreSystems IsNot Nothing Then
                    FrmUserCoreSystems.UpdateDataSourceWithFilter(userCoreSystems.Values)
                    If String.IsNullOrEmpty(FrmUserCoreSystems.GetCurrentFilterText()) Then
                    End If
                Else
                    userCoreSystemsBinding.DataSource = userCoreSystems.Values
                End If
                Return
            End If

            ' Check for structural changes (additions/removals of systems)
            Dim currentList As List(Of UserCoreSystem) = CType(userCoreSystemsBinding.DataSource, IEnumerable(Of UserCoreSystem)).ToList()
            Dim needsFullRefresh As Boolean = False
            Dim dictionaryList As List(Of UserCoreSystem) = userCoreSystems.Values.ToList()

            ' Check if the number of systems has changed
            If currentList.Count <> dictionaryList.Count Then
                needsFullRefresh = True
            Else
                ' Check if any systems were added or removed
                For Each dictItem In dictionaryList
                    ' With equal counts, a missing uid means one system was added and another
                    ' removed, which also needs a full rebind.
                    If Not currentList.Any(Function(x) x.uid = dictItem.uid) Then
                        needsFullRefresh = True
                        Exit For
                    End If
                Next
            End If

            ' If structural changes detected, do a full refresh
            If needsFullRefresh Then
                If FrmUserCoreSystems IsNot Nothing Then
                    FrmUserCoreSystems.UpdateDataSourceWithFilter(userCoreSystems.Values)
                Else
                    userCoreSystemsBinding.DataSource = userCoreSystems.Values
                End If
                Return
            End If

            ' No structural changes - update only modified items
            For i As Integer = 0 To currentList.Count - 1
                Dim currentItem As UserCoreSystem = currentList(i)
                Dim updatedItem As UserCoreSystem = dictionaryList.FirstOrDefault(Function(x) x.uid = currentItem.uid)
                If updatedItem IsNot Nothing Then
                    ' Update items only if they're different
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

                        ' The updated list is used only when there is no systems form; with the
                        ' form present the grid is rebound from the dictionary anyway.
                        currentList(i) = updatedItem
                    End If
                End If
            Next

            ' Force refresh
            If FrmUserCoreSystems IsNot Nothing Then
                FrmUserCoreSystems.UpdateDataSourceWithFilter(userCoreSystems.Values)
            Else
                userCoreSystemsBinding.DataSource = currentList
            End If
        Catch ex As Exception
            ' In case of error, fallback to full refresh
            If FrmUserCoreSystems IsNot Nothing Then
                FrmUserCoreSystems.UpdateDataSourceWithFilter(userCoreSystems.Values)
            Else
                userCoreSystemsBinding.DataSource = userCoreSystems.Values
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Saves the current checkbox selection state before DataGridView updates,
    ''' skipping the systems that have changed
    ''' </summary>
    Private Sub UpdateCheckedStates(changedUids As List(Of String))
        Try
            ' Clear the dictionary
            _checkedStates.Clear()

            ' Save current checkbox states from DataGridView
            If FrmUserCoreSystems?.UserCoreSystemsGrid?.Rows IsNot Nothing Then
                For Each row As DataGridViewRow In FrmUserCoreSystems.UserCoreSystemsGrid.Rows
                    If row.DataBoundItem IsNot Nothing Then
                        Dim system As UserCoreSystem = CType(row.DataBoundItem, UserCoreSystem)

                        ' Changed systems are not saved, so their checkboxes take whatever
                        ' SetUserCheckBoxes assigns rather than the old value.
                        If Not changedUids.Contains(system.uid) Then
                            ' Find checkbox column
                            For i As Integer = 0 To row.Cells.Count - 1
                                ' Only the first checkbox cell of each row is read; an unset cell
                                ' is stored as False.
                                If TypeOf row.Cells(i) Is DataGridViewCheckBoxCell Then
                                    ' A value that is not a Boolean makes this cast throw, and the
                                    ' Catch then discards all saved states, not only this row's.
                                    Dim checkboxState As Boolean? = CType(row.Cells(i).Value, Boolean?)
                                    _checkedStates(system.uid) = If(checkboxState, False)
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' If there's an error, discard the saved states
            _checkedStates.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Collects the UIDs of the systems whose connection state has changed or that were added
    ''' </summary>
    ''' <returns>List of UIDs</returns>
    Private Function GetChangedSystemUids() As List(Of String)
        Try

            Dim snapshot As New List(Of String)

            ' Empty before the first binding or when there are no systems, so nothing is treated
            ' as changed.
            If userCoreSystemsBinding.DataSource Is Nothing OrElse userCoreSystems.Count = 0 Then
                Return snapshot
            End If

            Dim currentDataSource As List(Of UserCoreSystem) = CType(userCoreSystemsBinding.DataSource, IEnumerable(Of UserCoreSystem)).ToList()
            Dim dictionaryList As List(Of UserCoreSystem) = userCoreSystems.Values.ToList()

            ' Check which users have connection state changes
            For Each dataItem As UserCoreSystem In currentDataSource
                Dim updatedItem As UserCoreSystem = dictionaryList.FirstOrDefault(Function(x) x.uid = dataItem.uid)

                If updatedItem IsNot Nothing Then
                    ' Check if connection state has changed
                    If dataItem.connected <> updatedItem.connected Then
                        snapshot.Add(dataItem.uid)
                    End If
                End If
            Next

            ' If there are substantial structural changes, handle them
            If currentDataSource.Count <> dictionaryList.Count Then
                ' Any count difference marks every system as changed, e.g. 10 rows against 11
                ' systems returns all 11 uids, so no checkbox state is kept.
                snapshot.Clear()

                ' Add all IDs to the snapshot
                snapshot.AddRange(dictionaryList.Select(Function(o) o.uid))
                Return snapshot
            End If

            ' Check for added items
            For Each dictItem In dictionaryList
                ' Reached only with equal counts, where a new uid means another one was removed.
                If Not currentDataSource.Any(Function(x) x.uid = dictItem.uid) Then
                    ' This is a newly added item
                    snapshot.Add(dictItem.uid)
                End If
            Next

            Return snapshot

        Catch ex As Exception
            ' In case of error, return a complete list
            Return userCoreSystems.Values.Select(Function(o) o.uid).ToList()
        End Try
    End Function

    ''' <summary>
    ''' Restores the selected row of the core systems grid after an update
    ''' </summary>
    Private Sub RestoreSelection()
        Try
            If Not _hasSelection OrElse String.IsNullOrEmpty(_selectedSystemUid) Then Return

            For i As Integer = 0 To FrmUserCoreSystems.UserCoreSystemsGrid.Rows.Count - 1
                Dim row As DataGridViewRow = FrmUserCoreSystems.UserCoreSystemsGrid.Rows(i)
                If row.DataBoundItem IsNot Nothing AndAlso CType(row.DataBoundItem, UserCoreSystem).uid = _selectedSystemUid Then
                    FrmUserCoreSystems.UserCoreSystemsGrid.ClearSelection()
                    row.Selected = True
                    ' Scrolls the restored row to the top of the view; if that assignment throws,
                    ' the Catch clears the selection.
                    FrmUserCoreSystems.UserCoreSystemsGrid.FirstDisplayedScrollingRowIndex = i
                    ' Cleared so a later refresh does not reselect this system unless a row is
                    ' selected again before it.
                    _hasSelection = False
                    Exit For
                End If
            Next

            ' Selected system no longer present
            If _hasSelection Then
                FrmUserCoreSystems.UserCoreSystemsGrid.ClearSelection()
                _hasSelection = False
                _selectedSystemUid = String.Empty
            End If
        Catch ex As Exception
            FrmUserCoreSystems.UserCoreSystemsGrid.ClearSelection()
            _hasSelection = False
            _selectedSystemUid = String.Empty
        End Try
    End Sub

#End Region

End Class
End Namespace
