' Keeps the form's userCoreSystems collection, keyed by system uid, in step with the backend's
' list of systems and their connection state. StartLoadSequence removes earlier subscriptions and
' then runs a full sync in SyncUserCoreSystemsAsync. At the same time it starts a change
' subscription whose events arrive in OnSystemChangedAsync, so single changes can be applied while
' the full sync is still running. Both paths fetch each system's state and derive a connected flag
' from the last connection time and HeartBeatTimeout, and both finish with ScheduleRefresh. The
' last two handlers pass device identify and IP-change requests from the connection form on to the
' gRPC client when one exists.
Imports System.Globalization
Imports FireBaseClient
Imports Firebase.Database.Streaming

Namespace MELDAREL.velneVia.L4ToGrpc

    Partial Public Class MainForm
        Inherits System.Windows.Forms.Form

        ''' <summary>
        ''' Returns False when the backend list cannot be read or any step throws, and True
        ''' otherwise. Existing entries are updated in place, new uids are added, and entries whose
        ''' uid the backend no longer lists are removed.
        ''' </summary>
        Private Async Function SyncUserCoreSystemsAsync() As Task(Of Boolean)
            Dim Result As Boolean = True
            ' Read once, so every system in one run is judged against the same current time.
            Dim dtNow As DateTime = DateTime.UtcNow
            Dim myConnected As Boolean = False
            Dim myDateString As String = String.Empty
            Try

                'Get BE version and FB version...
                Dim mySystems As List(Of FireBaseClient.System) = Await Me.GetSystemsAsync()

                ' A Nothing list means the backend could not be reached; the collection is then
                ' left unchanged and False is returned.
                If mySystems IsNot Nothing Then

                    'BE is accessible...

                    Me._suppressRefresh = True
                    ' _suppressRefresh and _pendingUpdates are set for the length of the loop and
                    ' reset on both the normal and the exception path; _pendingUpdates starts at
                    ' the number of systems the backend returned.
                    Me._pendingUpdates = mySystems.Count

                    ' Snapshot of the current entries by uid; when two values share a uid, the
                    ' first one seen is kept. The values are the same UserCoreSystem objects held
                    ' in userCoreSystems, so setting their properties below changes the collection
                    ' directly.
                    Dim keyDictionary As New Dictionary(Of String, UserCoreSystem)

                    For Each kvp In Me.userCoreSystems.Values
                        Try
                            ' Ensure no duplicate keys by checking before adding
                            If Not keyDictionary.ContainsKey(kvp.uid) Then
                                keyDictionary.Add(kvp.uid, kvp)
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    'Remove - to delete...
                    Dim keyList As List(Of String) = keyDictionary.Keys.ToList()

                    ' Each uid still in keyList after this loop was not in the backend list and is
                    ' deleted afterwards.
                    For Each mySystem As FireBaseClient.System In mySystems

                        ' One state request per system, awaited one after another, so a run takes
                        ' as long as all these requests together.
                        Dim mySystemState As FireBaseClient.SystemState = Await Me.GetSystemStateAsync(mySystem.uid)

                        Dim myLastConnectionDate As DateTime
                        If mySystemState IsNot Nothing Then

                            ' The expected format comes from the string table; a value that is
                            ' empty or does not match falls into the never-connected branch.
                            If DateTime.TryParseExact(mySystemState.lastConnectionDate, Localization.StringTable.GetText39(), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, myLastConnectionDate) Then

                                ' Ensure UTC handling
                                If myLastConnectionDate.Kind <> DateTimeKind.Utc Then
                                    ' ToUniversalTime treats an Unspecified value as local time,
                                    ' so the minute comparison below is made in UTC against dtNow.
                                    myLastConnectionDate = myLastConnectionDate.ToUniversalTime()
                                End If

                                ' HeartBeatTimeout is used here as a minute threshold. DateDiff counts
                                ' minute boundaries crossed, not whole elapsed minutes. With
                                ' HeartBeatTimeout = 5 and a last connection at 10:00:30, the system
                                ' shows as connected up to 10:04:59 and as disconnected from
                                ' 10:05:00.
                                If DateDiff(DateInterval.Minute, myLastConnectionDate, dtNow) >= Me.HeartBeatTimeout Then

                                    'System is disconnected...
                                    myConnected = False

                                Else

                                    'System is connected...
                                    myConnected = True

                                End If

                            Else

                                'System is never connected...
                                myLastConnectionDate = #12:00:00 AM#
                                ' #12:00:00 AM# is the earliest DateTime value and serves here as
                                ' the marker for a system with no usable connection date.
                                myConnected = False

                            End If

                        Else

                            'System is never connected...
                            myLastConnectionDate = #12:00:00 AM#
                            ' Same marker when no state record was returned at all.
                            myConnected = False

                        End If

                        ' For an existing entry only name, serial number, connection date and
                        ' connected flag are refreshed; its other fields keep their current
                        ' values.
                        If keyDictionary.Keys.Contains(mySystem.uid) Then

                            'System to update
                            keyDictionary.Item(mySystem.uid).name = mySystem.name
                            keyDictionary.Item(mySystem.uid).serialNumber = mySystem.serialNumber
                            keyDictionary.Item(mySystem.uid).lastConnectionDate = myLastConnectionDate
                            keyDictionary.Item(mySystem.uid).connected = myConnected

                            ' Remove the system from the to-delete list
                            keyList.Remove(mySystem.uid)

                        Else

                            'System to add
                            Dim myUserCoreSystem = New UserCoreSystem(mySystem) With {
                                .lastConnectionDate = myLastConnectionDate,
                                .connected = myConnected,
                                .enabled = Not mySystem.disabled
                            }

                            ' The update function replaces any entry stored under the same uid in
                            ' the meantime, for example one added by a change event that arrived
                            ' during the sync.
                            Me.userCoreSystems.AddOrUpdate(myUserCoreSystem.uid, myUserCoreSystem,
                                Function(key As String, oldValue As UserCoreSystem)
                                    Return myUserCoreSystem
                                End Function)

                        End If

                    Next

                    ' Example: with entries A, B and C and a backend list of A and C, only B is
                    ' left in keyList, so only B is removed.
                    For Each myKey As String In keyList

                        Dim myUserCoreSystem As UserCoreSystem = Nothing

                        Me.userCoreSystems.TryRemove(myKey, myUserCoreSystem)

                    Next

                    Me._suppressRefresh = False
                    Me._pendingUpdates = 0
                    ' The partner display is refreshed only for the Manufacturer profile, and only
                    ' after the collection has been updated.
                    Dim myUserProfile As FireBaseClient.UserProfile = Await Me.GetUserProfileAsync()
                    If myUserProfile = FireBaseClient.UserProfile.Manufacturer Then
                        Await Me.RefreshPartnerDisplayAsync()
                    End If

                Else

                    'Unable to connect to BE.
                    Result = False

                End If

            Catch ex As Exception

                ' On any exception the whole collection is emptied rather than left partly
                ' updated.
                Me.userCoreSystems.Clear()

                Result = False

                'Unable to connect to BE.
                Me._suppressRefresh = False
                Me._pendingUpdates = 0

            End Try

            'GRID REFRESH
            Me.ScheduleRefresh()

            ' ScheduleRefresh above runs on every path, including the unreachable-backend and
            ' exception paths.
            Return Result

        End Function

        ''' <summary>
        ''' Handler for one change event from the system subscription. When raised off the UI
        ''' thread, it calls itself again on the UI thread through Invoke and does all its work
        ''' there, so collection updates and grid calls happen on the UI thread.
        ''' </summary>
        Private Async Sub OnSystemChangedAsync(ByVal key As String, ByVal mySystem As FireBaseClient.System, ByVal myFirebaseEventType As FirebaseEventType)

            If Me.InvokeRequired Then

                Me.Invoke(Sub() Me.OnSystemChangedAsync(key, mySystem, myFirebaseEventType))

            Else

                'GRID WRITE
                Me.RefreshStatusText(mySystem.uid & Localization.StringTable.GetText461() & mySystem.serialNumber & Localization.StringTable.GetText461() & mySystem.name & Localization.StringTable.GetText462() & myFirebaseEventType.ToString)

                ' Only InsertOrUpdate and Delete change the collection; any other event type only
                ' updates the status text and schedules a refresh.
                Select Case myFirebaseEventType
                    Case FirebaseEventType.InsertOrUpdate

                        Dim mySystemState As SystemState = Await Me.GetSystemStateAsync(mySystem.uid)
                        Dim dtNow As DateTime = DateTime.UtcNow
                        Dim myDate As DateTime
                        Dim myConnected As Boolean = False
                        Dim myDateString As String = String.Empty

                        If mySystemState IsNot Nothing Then

                            ' Same format, UTC handling and never-connected marker as in
                            ' SyncUserCoreSystemsAsync.
                            If DateTime.TryParseExact(mySystemState.lastConnectionDate, Localization.StringTable.GetText39(), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, myDate) Then

                                ' Ensure UTC handling
                                If myDate.Kind <> DateTimeKind.Utc Then
                                    myDate = myDate.ToUniversalTime()
                                End If

                                ' Same connected rule as in SyncUserCoreSystemsAsync: fewer than
                                ' HeartBeatTimeout minute boundaries since the last connection.
                                If DateDiff(DateInterval.Minute, myDate, dtNow) >= Me.HeartBeatTimeout Then

                                    'System is disconnected...
                                    myConnected = False

                                Else

                                    'System is connected...
                                    myConnected = True

                                End If

                            Else

                                'System is never connected...
                                myDate = #12:00:00 AM#
                                myConnected = False

                            End If

                        Else

                            'System is never connected...
                            myDate = #12:00:00 AM#
                            myConnected = False

                        End If

                        Dim myFound As Boolean
                        myFound = Me.userCoreSystems.ContainsKey(mySystem.uid)

                        ' Unlike the full sync, an event updates every listed field of an existing
                        ' entry, including parent, model, software and location details.
                        If myFound Then

                            'System to update
                            Dim myOldConnected As Boolean = Me.userCoreSystems(mySystem.uid).connected
                            Me.userCoreSystems(mySystem.uid).serialNumber = mySystem.serialNumber
                            Me.userCoreSystems(mySystem.uid).parentUid = mySystem.parentUid
                            Me.userCoreSystems(mySystem.uid).parentName = mySystem.parentName
                            Me.userCoreSystems(mySystem.uid).name = mySystem.name
                            Me.userCoreSystems(mySystem.uid).disabled = mySystem.disabled
                            Me.userCoreSystems(mySystem.uid).enabled = Not mySystem.disabled
                            Me.userCoreSystems(mySystem.uid).expired = mySystem.expired
                            Me.userCoreSystems(mySystem.uid).model = mySystem.model
                            Me.userCoreSystems(mySystem.uid).coreSoftwareId = mySystem.coreSoftwareId
                            Me.userCoreSystems(mySystem.uid).userGroups = mySystem.userGroups
                            Me.userCoreSystems(mySystem.uid).coreSoftwareVersion = mySystem.coreSoftwareVersion
                            Me.userCoreSystems(mySystem.uid).projectName = mySystem.projectName
                            Me.userCoreSystems(mySystem.uid).country = mySystem.country
                            Me.userCoreSystems(mySystem.uid).location = mySystem.location
                            Me.userCoreSystems(mySystem.uid).comments = mySystem.comments
                            ' Stored as myDate.ToString, which formats the value with the current
                            ' culture.
                            Me.userCoreSystems(mySystem.uid).lastConnectionDate = myDate.ToString
                            ' connected is written only when the new value differs from the stored
                            ' one.
                            If myOldConnected <> myConnected Then
                                Me.userCoreSystems(mySystem.uid).connected = myConnected
                            End If

                        Else

                            'System to add
                            Dim myUserCoreSystem = New UserCoreSystem(mySystem) With {
                                .lastConnectionDate = myDate.ToString,
                                .connected = myConnected,
                                .enabled = Not mySystem.disabled
                            }

                            Me.userCoreSystems.AddOrUpdate(myUserCoreSystem.uid, myUserCoreSystem,
                                Function(userKey As String, oldValue As UserCoreSystem)
                                    Return myUserCoreSystem
                                End Function)

                        End If

                        ' After the collection is updated, the partner display is refreshed for
                        ' Manufacturer profiles, and the system's state is subscribed so that
                        ' later connection-date changes reach OnConnectionDateChanged.
                        Dim myUserProfile As FireBaseClient.UserProfile = Await Me.GetUserProfileAsync()
                        If myUserProfile = FireBaseClient.UserProfile.Manufacturer Then
                            Await Me.RefreshPartnerDisplayAsync()
                        End If

                        'Handles its children
                        Me.SubscribeUserSystemState(mySystem.uid, AddressOf Me.OnConnectionDateChanged)

                    Case FirebaseEventType.Delete
                        'Handles its children
                        Me.UnsubscribeUserSystemState(mySystem.uid)
                        ' The state subscription is dropped before the entry is removed; removing
                        ' a uid that is not present has no effect.
                        Me.userCoreSystems.TryRemove(mySystem.uid, Nothing)
                    Case Else
                End Select

                'GRID REFRESH
                Me.ScheduleRefresh()

                ' The core-systems form syncs its connection state for this uid only while the
                ' current stage is CoreSystems.
                If Me._currentState = ConnectionStage.CoreSystems Then
                    'systemconStateUidCanDontExist = False (this parameter is used in case of "delete"...
                    Me.GetCoreSystemsForm().SyncConnectionState(False, mySystem.uid)
                End If

            End If

        End Sub

        ''' <summary>
        ''' Runs when the core-systems form asks for its list to be reloaded. Earlier subscriptions
        ''' are removed before the new sync and the new subscription start.
        ''' </summary>
        Private Async Sub StartLoadSequence() Handles FrmUserCoreSystems.RefreshUserCoreSystemsList

            Try

                Me.ShowOverlay("Starting-user-profiles-engine")
                ' The short delay and DoEvents give the overlay a chance to paint before the work
                ' starts.
                Await Task.Delay(50)
                Application.DoEvents()

                ' The unsubscribe runs on a thread-pool thread so the UI stays responsive.
                Await Task.Run(Sub() Me.UnsubscribeUserSystems())

                Me.ScheduleRefresh()

                ' Sync and subscription are started together and awaited with WhenAll, so change
                ' events can arrive while the sync loop is still running.
                Dim mySyncTask As Task(Of Boolean) = Me.SyncUserCoreSystemsAsync()

                'Pass to stream task
                Dim mySubscribeTask As Task(Of Boolean) = Me.SubscribeUserSystemsAsync(AddressOf Me.OnSystemChangedAsync)

                Await Task.WhenAll(mySyncTask, mySubscribeTask)

                'BE is not accessible...
                If mySubscribeTask.Result = False Then
                    ' Only the subscription result decides whether the warning is shown; a False
                    ' result from the sync is not reported here.
                    CustomMessageBox.ShowCustomMessageBox(Localization.StringTable.GetText464(), Me.Text, CustomMessageBox.CustomMessageBoxButtons.OK, CustomMessageBox.CustomMessageBoxIcon.Warning, Me, CustomMessageBox.CustomMessageBoxDefaultButton.Button1)
                End If

            Catch Ex As Exception

                CustomMessageBox.ShowCustomMessageBox(Localization.StringTable.GetText464(), Me.Text, CustomMessageBox.CustomMessageBoxButtons.OK, CustomMessageBox.CustomMessageBoxIcon.Warning, Me, CustomMessageBox.CustomMessageBoxDefaultButton.Button1)

            Finally

                ' Runs on success and on failure, so the overlay is hidden in every case; focus
                ' moves to the systems filter through BeginInvoke only when the form exists and is
                ' visible.
                Me.HideOverlay()

                If Me.GetCoreSystemsForm() IsNot Nothing Then
                    If Me.GetCoreSystemsForm().Visible Then
                        Me.GetCoreSystemsForm().BeginInvoke(New Action(AddressOf Me.FocusSystemsFilter))
                    End If
                End If

            End Try

        End Sub

        ''' <summary>
        ''' Forwards an identify request from the connection form; without a gRPC client the request
        ''' is ignored.
        ''' </summary>
        Private Async Sub IdentifyDevice(ByVal identifier As String, ByVal hint As String) Handles FrmUserCoreConnection.IdentifyDevice
            If Me._grpcClient IsNot Nothing Then
                Await Me._grpcClient.DiscoverDeviceIdentify(identifier, hint)
            End If
        End Sub

        ''' <summary>
        ''' Forwards an IP change for the device to the gRPC client; nothing happens when there is
        ''' no client.
        ''' </summary>
        Private Async Sub ChangeDeviceIp(ByVal identifier As String, ByVal currentIp As String, ByVal newIp As String) Handles FrmUserCoreConnection.ChangeDeviceIP
            If Me._grpcClient IsNot Nothing Then
                Await Me._grpcClient.DiscoverDeviceChangeIp(identifier, currentIp, newIp)
            End If
        End Sub

    End Class

End Namespace
