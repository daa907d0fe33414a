' Runs the sign-in part of the main form's connection flow: a login event signs in with
' credentials, reads the user's profile, filters the account entries by profile, and then moves
' either to account selection or straight to the core-systems stage. Account selection, the
' core-systems logout event and the go-back event all continue this flow. They share _userAuth,
' _sessionState and the Firebase client. Each handler shows an overlay, yields briefly so it can
' paint, does its work, then hides the overlay.
Option Explicit On

Imports Serilog
Imports FireBaseClient
Imports Localization

Namespace MELDAREL.velneVia.L4ToGrpc
Partial Public Class MainForm
    Inherits Form



#Region "Private Methods"


    Private Async Sub OnUserLoginAsync(ByVal thisEmail As String, ByVal thisPassword As String) Handles FrmUserLogin.UserLogin

        Log.Information(StringTable.GetText467(), MaskEmail(thisEmail))
        ShowOverlay(StringTable.GetText468())

        ' The short delay and DoEvents let the overlay render before the sign-in call starts.
        Await Task.Delay(50)

        Application.DoEvents()

        If Await SignInWithCredentialsAsync(thisEmail, thisPassword) Then

            ' Credentials and the last email are stored only after sign-in succeeds.
            _sessionState.Email = thisEmail
            _sessionState.Password = thisPassword

            GetUserLoginForm().SaveLastEmail(thisEmail)

            Dim oUserProfile As UserProfile = Await GetUserProfileAsync()
            ' Starts True and is cleared whenever the profile is not allowed; a False value later
            ' disposes the client and shows a warning.
            Dim oIsParentAllowed As Boolean = True

            ' Only these seven profiles, None included, go on to the account lookup; any other
            ' profile goes straight to rejection.
            If oUserProfile = UserProfile.Manufacturer OrElse
               oUserProfile = UserProfile.Superadmin OrElse
               oUserProfile = UserProfile.Administrator OrElse
               oUserProfile = UserProfile.Installer OrElse
               oUserProfile = UserProfile.Operator OrElse
               oUserProfile = UserProfile.Reporter OrElse
               oUserProfile = UserProfile.None Then

                Log.Information(StringTable.GetText469(), oUserProfile.ToString())

                _userAuth = Nothing

                ' Both sides are lower-cased, so the match ignores case: an entry with "installer"
                ' is kept and one with "operator" is removed.
                Dim oUsers As List(Of UserAuth) = GetUserAuthEntries()
                If oUsers IsNot Nothing Then

                    ' Keep only installers, administrators, superadmins and manufacturers
                    oUsers.RemoveAll(Function(o As UserAuth) (
                             (o.userProfile.ToLower() = UserProfile.Installer.ToString().ToLower() OrElse
                              o.userProfile.ToLower() = UserProfile.Administrator.ToString().ToLower() OrElse
                              o.userProfile.ToLower() = UserProfile.Superadmin.ToString().ToLower() OrElse
                              o.userProfile.ToLower() = UserProfile.Manufacturer.ToString().ToLower())) = False)

                End If

                ' With two or more eligible entries the user picks one; exactly one is used
                ' directly; none falls back to the signed-in user's own record.
                If oUsers IsNot Nothing AndAlso oUsers.Count > 1 Then

                    ' Return the ID for installation selected
                    Dim uid As String = Await GetDefaultUserUidAsync()

                    GetAccountSelectForm().LoadAccounts(oUsers, uid, thisEmail)

                    Await GoToStageAsync(ConnectionStage.AccountSelect)

                Else

                    If oUsers Is Nothing OrElse oUsers.Count = 0 Then

                        ' The fallback entry is built from the signed-in user's record, so the
                        ' profile check below uses that record's profile.
                        Dim oUser As User = Await _firebaseClient.GetUserByUidAsync(_firebaseClient.UserUid)

                        _userAuth = New UserAuth(oUser.parentName, oUser.parentUid, StringTable.GetText72(), oUser.name, oUser.profile, oUser.uid)

                    Else

                        ' Collection OK 
                        _userAuth = oUsers(0)

                    End If

                    ' Parsing ignores case; text that is not a profile name becomes None, which
                    ' fails the check and shows the same message as a failed sign-in.
                    If Not [Enum].TryParse(_userAuth.userProfile, True, oUserProfile) Then

                        oUserProfile = UserProfile.None

                    End If

                    If oUserProfile = UserProfile.Manufacturer OrElse
                       oUserProfile = UserProfile.Superadmin OrElse
                       oUserProfile = UserProfile.Administrator OrElse oUserProfile = UserProfile.Installer Then

                        ' The logout button gets a different text here than after a manual account
                        ' selection.
                        GetCoreSystemsForm().LogOutButton.Text = StringTable.GetText322()
                        Await GoToStageAsync(ConnectionStage.CoreSystems)

                    Else

                        oIsParentAllowed = False

                    End If

                End If

                HideOverlay()

            Else

                oIsParentAllowed = False

            End If

            If Not oIsParentAllowed Then

                Log.Warning(StringTable.GetText470(), oUserProfile.ToString())
                HideOverlay()
                DisposeFirebaseClient()

                ' None reuses the failed-sign-in message; other rejected profiles get their own
                ' message.
                If oUserProfile = UserProfile.None Then
                    CustomMessageBox.ShowCustomMessageBox(StringTable.GetText471(), Text, CustomMessageBox.CustomMessageBoxButtons.OK, CustomMessageBox.CustomMessageBoxIcon.Warning, Me, CustomMessageBox.CustomMessageBoxDefaultButton.Button1)

                Else
                    CustomMessageBox.ShowCustomMessageBox(StringTable.GetText472(), Text, CustomMessageBox.CustomMessageBoxButtons.OK, CustomMessageBox.CustomMessageBoxIcon.Warning, Me, CustomMessageBox.CustomMessageBoxDefaultButton.Button1)

                End If

            End If

        Else

            ' Sign-in failed, so no session state is stored and the client is left as it is.
            Log.Warning(StringTable.GetText473())
            HideOverlay()
            CustomMessageBox.ShowCustomMessageBox(StringTable.GetText471(), Text, CustomMessageBox.CustomMessageBoxButtons.OK, CustomMessageBox.CustomMessageBoxIcon.Warning, Me, CustomMessageBox.CustomMessageBoxDefaultButton.Button1)

        End If

    End Sub


    ''' <summary>
    ''' Any exception while fetching the chosen user's record counts as a missing record, and the
    ''' user stays on the selection screen with a warning.
    ''' </summary>
    Private Async Sub HandleUserAuth(ByVal thisUserAuth As UserAuth) Handles FrmUserAccountSelect.AccountSelected

        Dim oUser As User = Nothing

        Try

            oUser = Await GetUserByUidAsync(thisUserAuth.userUid)

        Catch ex As Exception

        End Try

        If oUser Is Nothing Then

            CustomMessageBox.ShowCustomMessageBox(StringTable.GetText474(), Text, CustomMessageBox.CustomMessageBoxButtons.OK, CustomMessageBox.CustomMessageBoxIcon.Warning, Me, CustomMessageBox.CustomMessageBoxDefaultButton.Button1)

            Return

        End If

        ' _userAuth changes only after the chosen record is confirmed to exist.
        _userAuth = thisUserAuth

        If _firebaseClient IsNot Nothing AndAlso Not String.IsNullOrEmpty(thisUserAuth.userUid) Then

            _firebaseClient.SelectedUserUid = thisUserAuth.userUid

        End If

        ' The choice is saved as the default only when the client is logged in and both uids are
        ' non-empty; a failed save is ignored so navigation still goes on.
        If _firebaseClient IsNot Nothing AndAlso _firebaseClient.Logged AndAlso Not String.IsNullOrEmpty(_firebaseClient.UserUid) AndAlso
           Not String.IsNullOrEmpty(thisUserAuth.userUid) Then

            Try

                Await UpdateDefaultUserUidAsync(_firebaseClient.UserUid, thisUserAuth.userUid)

            Catch ex As Exception

            End Try

        End If

        ShowOverlay(StringTable.GetText475())

        Await Task.Delay(50)

        Application.DoEvents()

        GetCoreSystemsForm().LogOutButton.Text = StringTable.GetText253()

        Await GoToStageAsync(ConnectionStage.CoreSystems)

        HideOverlay()

    End Sub


    ''' <summary>
    ''' Runs on logout from core systems and filters the account entries in the same way as sign-in.
    ''' </summary>
    Private Async Sub ReloadUserAccounts() Handles FrmUserCoreSystems.LogOut

        Log.Information(StringTable.GetText477())
        ShowOverlay(StringTable.GetText478())

        Await Task.Delay(50)

        Application.DoEvents()

        Dim oUsers As List(Of UserAuth) = GetUserAuthEntries()
        If oUsers IsNot Nothing Then

            ' Keep only installers, administrators, superadmins and manufacturers
            oUsers.RemoveAll(Function(o As UserAuth) (
                     (o.userProfile.ToLower() = UserProfile.Installer.ToString().ToLower() OrElse
                      o.userProfile.ToLower() = UserProfile.Administrator.ToString().ToLower() OrElse
                      o.userProfile.ToLower() = UserProfile.Superadmin.ToString().ToLower() OrElse
                      o.userProfile.ToLower() = UserProfile.Manufacturer.ToString().ToLower())) = False)

        End If

        ' With two or more eligible entries the selection screen is reloaded, using the email
        ' still in the login form, and the Firebase session stays open.
        If oUsers IsNot Nothing AndAlso oUsers.Count > 1 Then

            _userAuth = Nothing

            ' The stored default uid is passed along so the selection screen can offer that
            ' account first.
            Dim uid As String = Await GetDefaultUserUidAsync()

            GetAccountSelectForm().LoadAccounts(oUsers, uid, GetUserLoginForm().tbxUserEmail.Text)

            Await GoToStageAsync(ConnectionStage.AccountSelect)

        Else

            ' With at most one eligible account left, the Firebase client is disposed off the UI
            ' thread and the flow returns to Login with no account selected.
            Await Task.Run(AddressOf DisposeFirebaseClient)

            _userAuth = Nothing

            Await GoToStageAsync(ConnectionStage.Login)

        End If

        HideOverlay()

    End Sub


#End Region


    ' Design/Pages
    Private Async Sub OnGoBackToLogin() Handles FrmUserAccountSelect.GoBackToLogin

        ' Ends the session from the account selection screen and clears the chosen account before
        ' the Login stage is shown.
        ShowOverlay(StringTable.GetText476())

        Await Task.Delay(50)

        Application.DoEvents()

        ' The Firebase client is disposed off the UI thread before the Login screen is shown.
        Await Task.Run(AddressOf DisposeFirebaseClient)

        _userAuth = Nothing

        Await GoToStageAsync(ConnectionStage.Login)

        HideOverlay()

    End Sub

End Class
End Namespace
