' Wraps the form's Firebase client calls behind guards that skip the call and return a fallback
' when there is no client or it is not logged in, then uses the partner list to fill display text
' on each core system. The fallbacks differ by method: Nothing for most, UserProfile.Denied for
' the profile, False for the update and an empty list for partners. RefreshPartnerDisplayAsync
' relies on GetPartnersAsync never returning Nothing, and it writes into the userCoreSystems
' entries that the rest of the form reads.
Namespace MELDAREL.velneVia.L4ToGrpc
    Partial Public Class MainForm
        Inherits Form

        ''' <summary>
        ''' A Nothing result can mean the call was skipped because the client was missing or logged
        ''' out, so callers need a null check.
        ''' </summary>
        Private Async Function GetSystemsAsync() As Task(Of List(Of FireBaseClient.System))
            If _firebaseClient Is Nothing Then
                Return Nothing
            End If
            If Not _firebaseClient.Logged Then
                Return Nothing
            End If
            Return Await _firebaseClient.GetSystemsAsync()
        End Function

        ''' <summary>
        ''' Falls back to UserProfile.Denied rather than Nothing, so an unavailable client yields
        ''' the same profile as denied access.
        ''' </summary>
        Private Async Function GetUserProfileAsync() As Task(Of FireBaseClient.UserProfile)
            If _firebaseClient Is Nothing Then
                Return FireBaseClient.UserProfile.Denied
            End If
            If Not _firebaseClient.Logged Then
                Return FireBaseClient.UserProfile.Denied
            End If
            Return Await _firebaseClient.GetUserProfile()
        End Function

        ''' <summary>
        ''' False covers both a skipped call and whatever result the client returns.
        ''' </summary>
        Private Async Function UpdateDefaultUserUidAsync(uid As String, parentUid As String) As Task(Of Boolean)
            If _firebaseClient Is Nothing Then
                Return False
            End If
            If Not _firebaseClient.Logged Then
                Return False
            End If
            Return Await _firebaseClient.UpdateDefaultUserUidAsync(uid, parentUid)
        End Function

        Private Async Function GetDefaultUserUidAsync() As Task(Of String)
            If _firebaseClient Is Nothing Then
                Return Nothing
            End If
            If Not _firebaseClient.Logged Then
                Return Nothing
            End If
            Return Await _firebaseClient.GetDefaultUserUidAsync()
        End Function

        Private Async Function GetUserByUidAsync(uid As String) As Task(Of FireBaseClient.User)
            If _firebaseClient Is Nothing Then
                Return Nothing
            End If
            If Not _firebaseClient.Logged Then
                Return Nothing
            End If
            ' Only this wrapper checks its argument before calling the client; GetSystemStateAsync
            ' passes systemUid on unchecked.
            If String.IsNullOrEmpty(uid) Then
                Return Nothing
            End If
            Return Await _firebaseClient.GetUserByUidAsync(uid)
        End Function

        Private Async Function GetSystemStateAsync(systemUid As String) As Task(Of FireBaseClient.SystemState)
            If _firebaseClient Is Nothing Then
                Return Nothing
            End If
            If Not _firebaseClient.Logged Then
                Return Nothing
            End If
            Return Await _firebaseClient.GetSystemStateAsync(systemUid)
        End Function

        Private Async Function GetPartnersAsync() As Task(Of List(Of FireBaseClient.Partner))
            If _firebaseClient Is Nothing Then
                Return New List(Of FireBaseClient.Partner)
            End If
            If Not _firebaseClient.Logged Then
                Return New List(Of FireBaseClient.Partner)
            End If
            Dim partners As List(Of FireBaseClient.Partner) = Await _firebaseClient.GetPartnersAsync()
            ' Replacing Nothing with an empty list lets RefreshPartnerDisplayAsync loop over the
            ' result without a null check.
            If partners Is Nothing Then
                partners = New List(Of FireBaseClient.Partner)
            End If
            Return partners
        End Function

        ' partnerDisplay / accountDisplay come from the partner hierarchy under the current account.
        Private Async Function RefreshPartnerDisplayAsync() As Task
            ' An exception ends the loop early: systems already handled keep their new display
            ' values, and the rest keep their previous ones.
            Try
                Dim partners As List(Of FireBaseClient.Partner) = Await GetPartnersAsync()
                Dim partnersByUid As New Dictionary(Of String, FireBaseClient.Partner)(StringComparer.Ordinal)
                For Each partner As FireBaseClient.Partner In partners
                    ' The first partner seen for a uid wins; later duplicates and partners with an
                    ' empty uid are skipped.
                    If Not String.IsNullOrEmpty(partner.uid) AndAlso Not partnersByUid.ContainsKey(partner.uid) Then
                        partnersByUid(partner.uid) = partner
                    End If
                Next
                ' The account uid comes from a string table entry and goes through UnquoteValue,
                ' so it can be compared with unquoted parent uids.
                Dim accountUid As String = UnquoteValue(Localization.StringTable.GetText460())
                For Each coreSystem As UserCoreSystem In Me.userCoreSystems.Values
                    Dim parentUid As String = If(coreSystem.parentUid?.Trim(), String.Empty)
                    Dim normalizedParentUid As String = UnquoteValue(parentUid)
                    Dim parentName As String = If(coreSystem.parentName?.Trim(), String.Empty)
                    ' A system whose parent is the account itself gets the parent name as its
                    ' partner and no account.
                    If normalizedParentUid = accountUid Then
                        coreSystem.partnerDisplay = parentName
                        coreSystem.accountDisplay = String.Empty
                    Else
                        Dim parentPartner As FireBaseClient.Partner = Nothing
                        ' This lookup uses the trimmed parentUid, not the unquoted form compared
                        ' above.
                        partnersByUid.TryGetValue(parentUid, parentPartner)
                        ' An unknown parent is displayed the same way as a top-level partner.
                        If parentPartner Is Nothing Then
                            coreSystem.partnerDisplay = parentName
                            coreSystem.accountDisplay = String.Empty
                        ElseIf UnquoteValue(If(parentPartner.parentUid?.Trim(), String.Empty)) = accountUid Then
                            coreSystem.partnerDisplay = parentName
                            coreSystem.accountDisplay = String.Empty
                        Else
                            ' Example: a system under A, where A's parentUid is P and P is not the
                            ' account, gets P's name as partnerDisplay and A's name as
                            ' accountDisplay. If P is not in the map, partnerDisplay becomes
                            ' empty.
                            Dim grandParentUid As String = If(parentPartner.parentUid?.Trim(), String.Empty)
                            Dim grandParent As FireBaseClient.Partner = Nothing
                            partnersByUid.TryGetValue(grandParentUid, grandParent)
                            coreSystem.partnerDisplay = If(grandParent?.name?.Trim(), String.Empty)
                            coreSystem.accountDisplay = parentName
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        End Function

    End Class
End Namespace
