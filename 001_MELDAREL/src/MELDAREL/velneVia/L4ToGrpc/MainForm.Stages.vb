' Switches the main window between the connection stages: Login, AccountSelect, CoreSystems,
' Connected and Disconnected. GoToStageAsync first moves itself onto the UI thread and records the
' stage in _currentState. It then hides and shows the sub-forms for that stage and fills their
' labels. Along the way it creates or tears down the gRPC client, the Firebase client and the
' subscriptions. The forms share _grpcClient, _userAuth, _connectionInfo and _sessionState, so
' Login has to run before Connected. Disconnected can route onward by calling this method again.
Imports Firebase.Database.Streaming
Imports FireBaseClient
Imports Localization
Imports ExceptionHandling

Namespace MELDAREL.velneVia.L4ToGrpc
Partial Public Class MainForm
    Inherits Form


    ''' <summary>
    ''' Only these five stages have a Case. Any other value is stored in _currentState and nothing
    ''' else happens. Callers await the whole stage, including any stage it chains into from
    ''' Disconnected.
    ''' </summary>
    Private Async Function GoToStageAsync(ByVal stage As ConnectionStage) As Task

        If Me.InvokeRequired Then

            ' Marshals the call onto the UI thread. Invoke hands back the stage's task, and
            ' awaiting it lets the caller's await finish only when the stage is done, with its
            ' errors.
            Await DirectCast(Me.Invoke(New Func(Of Task)(Function() Me.GoToStageAsync(stage))), Task)
            Return

        End If

        ' Set before any await, so code that reads _currentState while this stage is still loading
        ' already sees the new stage.
        Me._currentState = stage

        Select Case stage

            Case ConnectionStage.Login

                ' Tears down an existing client in a fixed order: Firebase client, then event
                ' handlers, then disconnect, then dispose. Handlers come off before the disconnect
                ' so the old client's discovery events stop reaching this form. Any exception from
                ' RemoveHandler is swallowed.
                If Me._grpcClient IsNot Nothing Then

                    Await Task.Run(Sub() Me.DisposeFirebaseClient())

                    Try
                        RemoveHandler Me._grpcClient.DeviceConnectDiscovered, AddressOf Me.OnDeviceDiscovered
                    Catch ex As Exception
                    End Try
                    Try
                        RemoveHandler Me._grpcClient.DeviceConnectDiscoveredAll, AddressOf Me.SyncDiscoveredDevices
                    Catch ex As Exception
                    End Try

                    Await Me._grpcClient.DisconnectFromCoreService()
                    Await Task.Run(Sub() Me.DisposeClient())

                    Me._grpcClient = Nothing
                    ' Devices found by the old client are dropped so the refreshed list does not
                    ' show stale entries.
                    Me._discoveredDevices.Clear()
                    Me.RequestRefresh()

                End If

                ' The teardown above has just set the field to Nothing, so every Login gets a
                ' fresh client with both discovery events wired.
                If Me._grpcClient Is Nothing Then

                    Me._grpcClient = New L4ToGrpcClient()
                    AddHandler Me._grpcClient.DeviceConnectDiscovered, AddressOf Me.OnDeviceDiscovered
                    AddHandler Me._grpcClient.DeviceConnectDiscoveredAll, AddressOf Me.SyncDiscoveredDevices
                End If

                ' Runs even when the teardown branch already disposed the Firebase client. This
                ' covers a first Login where no gRPC client existed yet. Task.Run keeps this
                ' blocking cleanup off the UI thread.
                Await Task.Run(Sub() Me.DisposeFirebaseClient())
                Await Task.Run(Sub() Me.ClearCaches())

                Me.ScheduleRefresh()

                ' Clearing _userAuth sends a later CoreSystems stage into its Else branch. That
                ' branch takes the email from the login form's text box.
                Me._userAuth = Nothing
                Me.GetCoreSystemsForm().Hide()
                Me.GetCoreConnectionForm().Hide()
                Me.GetAccountSelectForm().Hide()
                Me.HideOverlay()

                ' Saved credentials load before Show, so the form appears already filled in.
                Me.GetUserLoginForm().LoadSavedCredentials()
                Me.GetUserLoginForm().Show()
                Me.GetUserLoginForm().Focus()

            Case ConnectionStage.AccountSelect

                Me.GetUserLoginForm().Hide()
                Me.GetCoreSystemsForm().Hide()
                Me.GetCoreConnectionForm().Hide()
                Me.HideOverlay()

                ' As in Login, clearing _userAuth makes CoreSystems show the login form's email
                ' and the profile from GetUserProfileAsync.
                Me._userAuth = Nothing
                Me.GetAccountSelectForm().Show()
                Me.GetAccountSelectForm().Focus()

            Case ConnectionStage.CoreSystems

                Me.GetAccountSelectForm().Hide()
                Me.GetCoreConnectionForm().Hide()
                Me.GetUserLoginForm().Hide()

                Dim psUser As String
                Dim psEmail As String
                Dim psParent As String

                ' With _userAuth set, the local values come first and each non-empty server field
                ' replaces one. For example, userName "a" with a server name of "" still shows
                ' "a". If the lookup fails, the exception is swallowed and the local values stay.
                ' Any value still empty shows the GetText57 placeholder.
                If Me._userAuth IsNot Nothing Then

                    psUser = Me._userAuth.userName
                    ' _userAuth supplies no email, so only the server record can fill this one.
                    psEmail = String.Empty
                    psParent = If(String.IsNullOrEmpty(Me._userAuth.partnerName), String.Empty, Me._userAuth.partnerName)

                    Try

                        Dim psUserOnServer = Await Me.GetUserByUidAsync(Me._userAuth.userUid)

                        If psUserOnServer IsNot Nothing Then

                            If Not String.IsNullOrEmpty(psUserOnServer.name) Then psUser = psUserOnServer.name
                            If Not String.IsNullOrEmpty(psUserOnServer.email) Then psEmail = psUserOnServer.email
                            If Not String.IsNullOrEmpty(psUserOnServer.parentName) Then psParent = psUserOnServer.parentName

                        End If
                    Catch ex As Exception

                    End Try


                    Me.GetCoreSystemsForm().UserValueLabel.Text = If(String.IsNullOrEmpty(psUser), StringTable.GetText57(), psUser)
                    Me.GetCoreSystemsForm().EmailValueLabel.Text = If(String.IsNullOrEmpty(psEmail), StringTable.GetText57(), psEmail)
                    Me.GetCoreSystemsForm().AccountValueLabel.Text = If(String.IsNullOrEmpty(psParent), StringTable.GetText57(), psParent)
                    Me.GetCoreSystemsForm().ProfileValueLabel.Text = If(String.IsNullOrEmpty(Me._userAuth.userProfile), String.Empty, Me._userAuth.userProfile)

                Else

                    ' Without _userAuth, the user and account labels show the placeholder and the
                    ' email is whatever is typed in the login form. The profile label is left
                    ' empty if GetUserProfileAsync throws.
                    Me.GetCoreSystemsForm().UserValueLabel.Text = StringTable.GetText57()
                    Me.GetCoreSystemsForm().EmailValueLabel.Text = Me.GetUserLoginForm().tbxUserEmail.Text
                    Me.GetCoreSystemsForm().AccountValueLabel.Text = StringTable.GetText57()

                    Try

                        Dim profileOnServer = Await Me.GetUserProfileAsync()
                        Me.GetCoreSystemsForm().ProfileValueLabel.Text = profileOnServer.ToString

                    Catch ex As Exception

                        Me.GetCoreSystemsForm().ProfileValueLabel.Text = String.Empty

                    End Try

                End If

                ' HeartBeatTimeout is period plus offset, e.g. period 5000 and offset 20 give 5020.
                ' Convert.ToUInt16 throws OverflowException if the sum is outside 0 to 65535, and
                ' nothing in this method catches it.
                Dim heartBeatConfig = Await Me.GetHeartBeatConfigAsync()
                Me.HeartBeatPeriod = heartBeatConfig.period
                Me.HeartBeatOffset = heartBeatConfig.offset
                Me.HeartBeatTimeout = Convert.ToUInt16(heartBeatConfig.period + heartBeatConfig.offset)

                ' Subscribes after the initial read, so later config changes arrive through
                ' OnHeartBeatConfigChanged.
                Me.SubscribeHeartBeatConfig(New Action(Of String, Object, FirebaseEventType)(AddressOf Me.OnHeartBeatConfigChanged))
                ' The grid is emptied first, so the sync fills it from scratch instead of adding
                ' to rows from an earlier visit. The systems subscription starts after the initial
                ' sync and delivers later changes.
                Me.GetCoreSystemsForm().UserCoreSystemsGrid.Rows.Clear()
                Await Me.SyncUserCoreSystemsAsync()
                Await Me.SubscribeUserSystemsAsync(New Action(Of String, FireBaseClient.System, FirebaseEventType)(AddressOf Me.OnSystemChangedAsync))

                Me.GetCoreSystemsForm().Show()
                ' Hides the overlay that the Disconnected stage shows before it chains into this
                ' stage.
                Me.HideOverlay()

            Case ConnectionStage.Connected

                ' Reads only from _connectionInfo, which must be filled before this stage. Model
                ' and Profile must not be Nothing, because ToLower is called on them.
                Me.GetCoreConnectionForm().SystemNameValue.Text = Me._connectionInfo.CoreName
                Me.GetCoreConnectionForm().SystemAccountValue.Text = If(String.IsNullOrEmpty(Me._connectionInfo.SystemAccount), StringTable.GetText57(), Me._connectionInfo.SystemAccount)
                Me.GetCoreConnectionForm().SerialNumberValue.Text = Me._connectionInfo.SerialNumber
                Me.GetCoreConnectionForm().SystemModelValue.Text = Me._connectionInfo.Model

                ' The SSH group shows only when the model matches GetText466, ignoring case.
                If Me._connectionInfo.Model.ToLower() = StringTable.GetText466().ToLower() Then
                    Me.GetCoreConnectionForm().SshGroupBox.Visible = True
                Else
                    Me.GetCoreConnectionForm().SshGroupBox.Visible = False
                End If

                Me.GetCoreConnectionForm().ProjectValue.Text = Me._connectionInfo.Project
                Me.GetCoreConnectionForm().CountryValue.Text = Me._connectionInfo.Country
                Me.GetCoreConnectionForm().LocationValue.Text = Me._connectionInfo.Location
                Me.GetCoreConnectionForm().UserValue.Text = Me._connectionInfo.User
                Me.GetCoreConnectionForm().UserAccountValue.Text = If(String.IsNullOrEmpty(Me._connectionInfo.UserAccount), StringTable.GetText57(), Me._connectionInfo.UserAccount)
                Me.GetCoreConnectionForm().ProfileValue.Text = Me._connectionInfo.Profile

                ' Case-insensitive match against the enum name, so "MANUFACTURER" or
                ' "manufacturer" both give True. This flag also drives the width adjustment below.
                Dim isManufacturer As Boolean = Me._connectionInfo.Profile.ToLower() = FireBaseClient.UserProfile.Manufacturer.ToString().ToLower()

                If isManufacturer Then
                    Me.GetCoreConnectionForm().DiscoverExcludedColumn.Visible = True
                    Me.GetCoreConnectionForm().DescriptionBottomPanel.Visible = True
                Else
                    Me.GetCoreConnectionForm().DiscoverExcludedColumn.Visible = False
                    Me.GetCoreConnectionForm().DescriptionBottomPanel.Visible = False
                End If

                ' The evac settings button is shown and enabled for exactly four profiles:
                ' Manufacturer, Superadmin, Administrator and Installer. Any other profile hides
                ' and disables it.
                If Me._connectionInfo.Profile.ToLower() = FireBaseClient.UserProfile.Manufacturer.ToString().ToLower() OrElse
                    Me._connectionInfo.Profile.ToLower() = FireBaseClient.UserProfile.Superadmin.ToString().ToLower() OrElse
                    Me._connectionInfo.Profile.ToLower() = FireBaseClient.UserProfile.Administrator.ToString().ToLower() OrElse
                    Me._connectionInfo.Profile.ToLower() = FireBaseClient.UserProfile.Installer.ToString().ToLower() Then

                    Me.GetCoreConnectionForm().EvacSettingsWebButton.Visible = True
                    Me.GetCoreConnectionForm().EvacSettingsWebButton.Enabled = True
                Else
                    Me.GetCoreConnectionForm().EvacSettingsWebButton.Visible = False
                    Me.GetCoreConnectionForm().EvacSettingsWebButton.Enabled = False
                End If

                Me.GetCoreConnectionForm().AdjustControlsWidthByProfile(isManufacturer)
                Me.GetCoreConnectionForm().UpdateScrollBarVisibility()

                ' The Firebase client is disposed when connecting, and the forms it fed are hidden
                ' next.
                Await Task.Run(Sub() Me.DisposeFirebaseClient())

                Me.GetCoreSystemsForm().Hide()
                Me.GetUserLoginForm().Hide()

                ' Needs the client created during the Login stage. If that stage has not
                ' run first, _grpcClient is Nothing here.
                Me._grpcClient.StartDiscoverDeviceConnect()

                Me.GetCoreConnectionForm().Show()

            Case ConnectionStage.Disconnected

                ' The core connection is closed before InitializeGrpcClient runs, and both finish
                ' before any silent sign-in is tried.
                Await Me.CloseCoreConnectionAsync()

                Me.HideOverlay()
                Me.InitializeGrpcClient()

                ' A silent sign-in is tried only when both the stored email and password are
                ' non-empty; otherwise the user goes to Login. If SignInWithCredentialsAsync
                ' returns False, no further stage is entered here.
                If Not Me._sessionState.Email = String.Empty AndAlso Not Me._sessionState.Password = String.Empty Then

                    If Await Me.SignInWithCredentialsAsync(Me._sessionState.Email, Me._sessionState.Password) Then

                        ' SelectedUserUid follows the sign-in result and is cleared when no auth
                        ' object came back.
                        If Me._userAuth IsNot Nothing Then
                            Me._firebaseClient.SelectedUserUid = Me._userAuth.userUid
                        Else
                            Me._firebaseClient.SelectedUserUid = Nothing
                        End If

                        ' The four privileged profiles go on to CoreSystems behind an overlay.
                        ' Every other profile goes to Login, which recreates the gRPC client and
                        ' shows the login form.
                        Select Case Await Me.GetUserProfileAsync()

                            Case FireBaseClient.UserProfile.Manufacturer, FireBaseClient.UserProfile.Superadmin,
                            FireBaseClient.UserProfile.Administrator, FireBaseClient.UserProfile.Installer

                                ' Called before the chained CoreSystems stage, so that stage's
                                ' grid load runs after it.
                                Me.GetCoreSystemsForm().SetPreserveFilter()
                                Me.ShowOverlay(StringTable.GetText463())
                                ' The short delay and DoEvents let the overlay paint before the
                                ' long systems load. The CoreSystems stage hides it again when
                                ' it finishes.
                                Await Task.Delay(50)
                                Application.DoEvents()
                                Await Me.GoToStageAsync(ConnectionStage.CoreSystems)

                            Case Else

                                Await Me.GoToStageAsync(ConnectionStage.Login)

                        End Select

                    End If

                Else

                    Await Me.GoToStageAsync(ConnectionStage.Login)

                End If

        End Select

    End Function
End Class


End Namespace
