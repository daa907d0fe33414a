' Shows a list of user accounts in a grid, lets the user sort it by clicking column headers and
' pick one account, then reports the choice through AccountSelected or a return through
' GoBackToLogin. LoadAccounts must be called first: it stores the list that later header clicks
' re-sort. Each re-sort rebinds the grid to a new sorted copy and restores the selection by
' userUid. The Continue button is enabled only while exactly one row is selected. Double-click,
' Enter and Continue all go through one acceptance routine.
Imports FireBaseClient

Namespace MELDAREL.velneVia.L4ToGrpc
Public Class frmUserAccountSelectClass

    ' ===============================
    ' Events declarations
    ' ===============================

#Region "api/frmUserAccountSelectClass_events"

    Public Event AccountSelected(selectedAccount As FireBaseClient.UserAuth)

    Public Event GoBackToLogin()

#End Region

    ''' <summary>
    ''' The list as passed to LoadAccounts; sorting builds new lists from it and never reorders it.
    ''' </summary>
    Dim _accounts As List(Of FireBaseClient.UserAuth)
    ''' <summary>
    ''' Column that shows the sort glyph; -1 means no glyph is shown.
    ''' </summary>
    Dim _currentSortColumnIndex As Integer = -1
    Dim _ascSortOrder As Boolean = True

    ''' <summary>
    ''' Index of the column LoadAccounts starts sorted on, ascending.
    ''' </summary>
    Const COLUMN_INDEX_PARTNER = 0

    Friend Sub LoadAccounts(accounts As List(Of FireBaseClient.UserAuth), Optional ByVal preselectedUserUid As String = Nothing, Optional ByVal loginEmail As String = Nothing)

        'Prepare the Form
        _accounts = accounts
        ' Each load resets sorting to ascending on the first column, whatever the user chose
        ' before.
        _currentSortColumnIndex = COLUMN_INDEX_PARTNER
        _ascSortOrder = True

        'Label instructions
        lblInstructions.Text = Localization.StringTable.GetText327()

        'Login in Email
        If Not String.IsNullOrEmpty(loginEmail) Then
            ' The login email label is shown only when an email is given.
            lblLoginEmail.Text = loginEmail
            lblLoginEmail.Visible = True
        Else
            lblLoginEmail.Text = Localization.StringTable.GetText72()
            lblLoginEmail.Visible = False
        End If

        'Clear grid
        dgvAccounts.DataSource = Nothing
        ' Clears the glyphs before rebinding and marks the first column ascending.
        UpdateSortIndicators()

        ' A null or empty list leaves the grid unbound and shows no sort glyph.
        If accounts IsNot Nothing AndAlso accounts.Count > 0 Then

            'Sort accounts
            Dim sortedList = _accounts.OrderBy(SortKeyFor(Localization.StringTable.GetText314()), StringComparer.OrdinalIgnoreCase).ToList()

            'Fill grid
            dgvAccounts.DataSource = sortedList
            ' Clears any default selection so the row chosen below is the only one selected.
            dgvAccounts.ClearSelection()

            Dim rowIndex As Integer = 0

            ' Try to select the row with the preselectedUserUid
            If Not String.IsNullOrEmpty(preselectedUserUid) Then

                ' If the uid is not in the list, FindIndex returns -1 and the first row stays the
                ' choice.
                Dim foundIndex As Integer = sortedList.FindIndex(Function(account) account.userUid = preselectedUserUid)
                If foundIndex >= 0 Then
                    rowIndex = foundIndex
                End If

            End If

            ' Select the row once the grid has finished binding
            Me.BeginInvoke(New Action(Sub()
                                          ' The selection is posted with BeginInvoke so it runs
                                          ' after the grid has created its rows. The bounds check
                                          ' covers a grid that ends up with fewer rows.
                                          If dgvAccounts.Rows.Count > 0 AndAlso rowIndex < dgvAccounts.Rows.Count Then
                                              dgvAccounts.Rows(rowIndex).Selected = True
                                          End If
                                          UpdateSortIndicators()
                                          UpdateButtonsState()
                                      End Sub))

        Else
            _currentSortColumnIndex = -1
            UpdateSortIndicators()
        End If

        ' This runs before the posted call, so Continue stays disabled until the queued selection
        ' runs.
        UpdateButtonsState()
    End Sub

    Private Sub UpdateButtonsState()
        btnContinue.Enabled = (dgvAccounts.SelectedRows.Count = 1)
    End Sub

    Private Sub OnAccountsGridSelectionChanged(sender As Object, e As EventArgs) Handles dgvAccounts.SelectionChanged
        UpdateButtonsState()
    End Sub

    Private Sub OnAccountsGridHeaderClicked(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvAccounts.ColumnHeaderMouseClick
        ' Header clicks before any accounts are loaded, or outside the column range, do nothing.
        If _accounts Is Nothing OrElse _accounts.Count = 0 OrElse e.ColumnIndex < 0 OrElse e.ColumnIndex >= dgvAccounts.Columns.Count Then
            Exit Sub
        End If

        ' A column without a data property name falls back to the fallback text. A name that is
        ' empty after trimming stops the sort.
        Dim sortPropertyName As String = If(dgvAccounts.Columns(e.ColumnIndex).DataPropertyName, Localization.StringTable.GetText72()).Trim()
        If String.IsNullOrEmpty(sortPropertyName) Then Exit Sub

        ' Clicking column 1 twice sorts it ascending, then descending. Clicking column 2 next
        ' starts again at ascending.
        If _currentSortColumnIndex = e.ColumnIndex Then
            '' Same column clicked: toggle between ASC and DESC order
            _ascSortOrder = Not _ascSortOrder
        Else
            '' New column clicked: Start with ASC
            _currentSortColumnIndex = e.ColumnIndex
            _ascSortOrder = True

        End If

        ' --- Store Selected Row User UID before sorting ---
        Dim selectedUserUid As String = Nothing
        ' Rebinding drops the row selection, so the selected account's uid is saved here and
        ' looked up again after the sort.
        If dgvAccounts.SelectedRows.Count = 1 Then
            ' Get the underlying object (UserAuth) from the selected row
            ' .DataBoundItem gives you the actual object.
            Dim selectedItem = TryCast(dgvAccounts.SelectedRows(0).DataBoundItem, UserAuth)
            If selectedItem IsNot Nothing Then
                selectedUserUid = selectedItem.userUid
            End If
        End If
        ' -------------------------------------------------

        Dim keySelector As Func(Of UserAuth, String) = SortKeyFor(sortPropertyName)

        Dim sortedList As List(Of UserAuth)
        If _ascSortOrder Then
            ' OrderBy is stable and the comparison is ordinal and case-insensitive, so "alpha"
            ' sorts before "Beta". Equal keys keep their original order.
            sortedList = _accounts.OrderBy(keySelector, StringComparer.OrdinalIgnoreCase).ToList()
        Else
            sortedList = _accounts.OrderByDescending(keySelector, StringComparer.OrdinalIgnoreCase).ToList()
        End If

        ' --- Update grid source (forcing a refresh) ---
        dgvAccounts.DataSource = Nothing
        ' Setting Nothing first forces the grid to rebind even though only the order has changed.
        dgvAccounts.DataSource = sortedList

        ' --- Restore selection by finding the UID in the new list ---
        If Not String.IsNullOrEmpty(selectedUserUid) Then
            ' Find the index of the previously selected account in the new sorted list
            Dim rowIndex As Integer = sortedList.FindIndex(Function(account) account.userUid = selectedUserUid)
            ' If the account cannot be found, no row is selected and Continue is disabled.
            If rowIndex >= 0 AndAlso rowIndex < dgvAccounts.Rows.Count Then
                ' Select the row at the new index
                dgvAccounts.Rows(rowIndex).Selected = True
            End If
        End If
        UpdateSortIndicators()
        UpdateButtonsState()

    End Sub

    Private Sub UpdateSortIndicators()

        ' All glyphs are cleared first so that at most one column shows a sort direction.
        For Each column As DataGridViewColumn In dgvAccounts.Columns
            column.HeaderCell.SortGlyphDirection = SortOrder.None
        Next column

        If _currentSortColumnIndex >= 0 AndAlso _currentSortColumnIndex < dgvAccounts.Columns.Count Then
            Dim direction As SortOrder = If(_ascSortOrder, SortOrder.Ascending, SortOrder.Descending)
            dgvAccounts.Columns(_currentSortColumnIndex).HeaderCell.SortGlyphDirection = direction
        End If
    End Sub

    ''' <summary>
    ''' A null account or field becomes the same fallback text,
    ''' and an unknown property gives every row one constant key, so a stable sort leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Function SortKeyFor(propertyName As String) As Func(Of UserAuth, String)
        ' The property name is matched against localized texts from the string table.
        Select Case propertyName
            Case Localization.StringTable.GetText314()
                Return Function(account) If(account?.partnerName, Localization.StringTable.GetText72())
            Case Localization.StringTable.GetText316()
                Return Function(account) If(account?.userName, Localization.StringTable.GetText72())
            Case Localization.StringTable.GetText319()
                Return Function(account) If(account?.userProfile, Localization.StringTable.GetText72())
            Case Else
                Return Function(account) Localization.StringTable.GetText72()
        End Select
    End Function

    Private Sub OnAccountsGridCellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvAccounts.CellDoubleClick
        ' A double-click on the header row has RowIndex -1 and is ignored.
        If e.RowIndex < 0 Then Exit Sub

        AcceptedSelection()
    End Sub

    Private Sub OnAccountsGridKeyDown(sender As Object, e As KeyEventArgs) Handles dgvAccounts.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Marking Enter as handled keeps the grid from acting on the key itself, which would
            ' move the current row before acceptance.
            e.Handled = True
            e.SuppressKeyPress = True

            AcceptedSelection()
        End If
    End Sub

    Private Sub OnContinueClicked(sender As Object, e As EventArgs) Handles btnContinue.Click
        AcceptedSelection()
    End Sub

    ''' <summary>
    ''' Shared by double-click, Enter and Continue. The event is raised only when exactly one
    ''' selected row is bound to a UserAuth.
    ''' </summary>
    Private Sub AcceptedSelection()

        If (dgvAccounts.SelectedRows.Count = 1) Then

            Dim selectedItem As UserAuth = TryCast(dgvAccounts.SelectedRows(0).DataBoundItem, UserAuth)

            If (selectedItem IsNot Nothing) Then
                RaiseEvent AccountSelected(selectedItem)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Raises the return event without checking the selection.
    ''' </summary>
    Private Sub OnGoBackClicked(sender As Object, e As EventArgs) Handles btnBackToLogin.Click
        RaiseEvent GoBackToLogin()
    End Sub

End Class
End Namespace
