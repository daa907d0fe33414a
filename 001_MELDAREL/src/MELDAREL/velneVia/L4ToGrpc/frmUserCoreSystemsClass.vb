Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports ExceptionHandling
Imports Localization

Namespace MELDAREL.velneVia.L4ToGrpc
''' <summary>
''' The screen keeps filter and sort state and rebinds the engine's userCoreSystemsBinding. The rows
''' come from the engine metadata keyed by uid. Logging out, refreshing and connecting are handled
''' by the events' subscribers.
''' </summary>
Public Class frmUserCoreSystemsClass
    ' --- Fields to track sorting state ---
    Private _sortOrder As SortOrder = SortOrder.None
    ''' <summary>
    ''' This holds a column Name, not a property name. An empty value means no sort.
    ''' </summary>
    Private _lastSortColumn As String = String.Empty
    Public Event LogOut()
    Public Event UserCoreConnect(connectionInfo As ConnectionInfo)
    Public Event RefreshUserCoreSystemsList()
    Private currentFilterText As String = String.Empty ' Stores the last applied filter
    Private isFilteringInProgress As Boolean = False ' Flag to indicate filtering is in progress
    Private isUpdatingDataSource As Boolean = False ' Flag to indicate a data source update is in progress

    ' --- Timer for filter debounce ---
    Private filterDebounceTimer As Timer
    ' --- Backing field for all user core systems ---
    Private allUserCoreSystems As New List(Of UserCoreSystem)
    ''' <summary>
    ''' Consumed on the next show of the form.
    ''' </summary>
    Private preserveCurrentFilter As Boolean = False

    ' --- Initialize sorting state ---
    Public Sub InitializeSortingState()
        Try
            ' Reset sorting state variables
            _lastSortColumn = String.Empty
            _sortOrder = SortOrder.None

            ' Update UI to show no sorting
            UpdateSortIndicators()
        Catch ex As Exception
            ' Ignore errors during initialization
        End Try
    End Sub

    ' --- Restore sorting after the data has been updated ---
    Public Sub RestoreSortingAfterUpdate()
        ' This rebuilds from the full metadata and ignores the filter, so it suits only the
        ' no-filter case. If the metadata is empty, the previous backing list is kept.
        Try
            ' First, ensure we have the complete dataset
            If My.Forms.m_MainForm IsNot Nothing AndAlso
               My.Forms.MainForm.userCoreSystems IsNot Nothing AndAlso
               My.Forms.MainForm.userCoreSystems.Count > 0 Then

                ' Rebuild the full dataset from current metadata
                allUserCoreSystems = My.Forms.MainForm.userCoreSystems.Values.ToList()
            End If

            ' Use a sort column if we have one stored
            If String.IsNullOrEmpty(_lastSortColumn) OrElse allUserCoreSystems Is Nothing OrElse allUserCoreSystems.Count = 0 Then
                ' With no stored column the bound list is left untouched, in its existing order.
                Return
            End If

            ' Get currently selected item's uid to restore selection after sorting
            Dim selectedUid As String = String.Empty
            If UserCoreSystemsGrid.SelectedRows.Count > 0 Then
                Dim selectedRow = UserCoreSystemsGrid.SelectedRows(0)
                If selectedRow.DataBoundItem IsNot Nothing Then
                    Dim selectedSystem = CType(selectedRow.DataBoundItem, UserCoreSystem)
                    selectedUid = selectedSystem.uid
                End If
            End If

            ' Sort the complete dataset based on stored state
            Dim sortedList As List(Of UserCoreSystem)

            ' Sort based on current direction
            If _sortOrder = SortOrder.Ascending Then
                ' OrderBy is stable, so rows with equal keys keep their metadata order.
                sortedList = allUserCoreSystems.OrderBy(Function(o) GetUserCoreSystemSortableValue(o, _lastSortColumn)).ToList()
            ElseIf _sortOrder = SortOrder.Descending Then
                sortedList = allUserCoreSystems.OrderByDescending(Function(o) GetUserCoreSystemSortableValue(o, _lastSortColumn)).ToList()
            Else
                ' No sorting applied
                Return
            End If

            ' Update the data source with our sorted data
            If My.Forms.m_MainForm IsNot Nothing Then
                ' Assigning DataSource raises DataBindingComplete synchronously. Any default
                ' selection it posts runs before the restore posted below, so the restore wins.
                My.Forms.MainForm.userCoreSystemsBinding.DataSource = sortedList
            End If

            ' Update UI to show sort direction
            UpdateSortIndicators()

            ' Restore selection
            If Not String.IsNullOrEmpty(selectedUid) Then
                ' Use BeginInvoke to ensure selection is restored after UI updates
                Me.BeginInvoke(CType(Sub()
                                         Try
                                             For Each row As DataGridViewRow In UserCoreSystemsGrid.Rows
                                                 If row.DataBoundItem IsNot Nothing Then
                                                     Dim system = CType(row.DataBoundItem, UserCoreSystem)
                                                     If system.uid = selectedUid Then
                                                         UserCoreSystemsGrid.ClearSelection()
                                                         row.Selected = True
                                                         ' Errors while restoring are swallowed, leaving
                                                         ' whatever selection the rebind produced.
                                                         UserCoreSystemsGrid.FirstDisplayedScrollingRowIndex = row.Index
                                                         Exit For
                                                     End If
                                                 End If
                                             Next
                                         Catch ex As Exception
                                             ' Ignore errors during selection
                                         End Try
                                     End Sub, Action))
            End If
        Catch ex As Exception
            ' Silently handle errors during restoration
        End Try
    End Sub

    ' --- Method to update data source with filter applied ---
    Public Sub UpdateDataSourceWithFilter(newData As IEnumerable(Of UserCoreSystem))
        ' The connect button is disabled while the flag is set. The flag is cleared on both the
        ' normal and the error path so the button cannot stay disabled. The rows come from the
        ' engine metadata through FilterAndRepopulateLists.
        Try
            ' Set flag to indicate the update is in progress
            isUpdatingDataSource = True

            ' Disable connect button during update
            UpdateConnectButtonState()

            ' First apply filter
            ' Note: Sorting will be applied after filtering in FilterAndRepopulateLists
            FilterAndRepopulateLists()

            ' Clear flag after completion
            isUpdatingDataSource = False

            ' Re-evaluate connect button after update is complete
            UpdateConnectButtonState()
        Catch ex As Exception
            ' Clear flag even in case of error
            isUpdatingDataSource = False
            ' Re-evaluate connect button even in case of error
            UpdateConnectButtonState()
        End Try
    End Sub

    ' --- Method to restore both filter and sorting ---
    Public Sub RestoreFilterAndSortingAfterUpdate()
        ' Filtering also re-sorts, so only one of the two is needed. With no filter and no stored
        ' sort, nothing changes.
        Try
            ' First apply any active filter
            If Not String.IsNullOrEmpty(currentFilterText) Then
                FilterAndRepopulateLists()
            Else
                ' If no filter is active, just restore sorting
                RestoreSortingAfterUpdate()
            End If
        Catch ex As Exception
            ' Silently handle errors
        End Try
    End Sub

    ' --- Method to get the current filter text ---
    Public Function GetCurrentFilterText() As String
        Return currentFilterText
    End Function

    ' --- Method to indicate filter text should be preserved on next activation ---
    Public Sub SetPreserveFilter()
        preserveCurrentFilter = True
    End Sub

    ' --- Method to Update Connect Button State ---
    Private Sub UpdateConnectButtonState()
        ' Ensure UI updates happen on the main thread
        If Me.InvokeRequired Then
            ' Invoke is synchronous, so the state is current when a worker thread returns from
            ' this call.
            Me.Invoke(New Action(AddressOf UpdateConnectButtonState))
            Return
        End If

        Try
            ' Connect requires exactly one selected row and no filtering, data source update or
            ' pending debounce. A pending debounce means the rows on screen may not match the
            ' typed text.
            Dim isTimerActive = (filterDebounceTimer IsNot Nothing AndAlso filterDebounceTimer.Enabled)
            ' Enable button only if nothing is filtering, updating or waiting on the timer AND ONLY ONE ROW IS SELECTED
            Dim shouldEnable = Not (isFilteringInProgress Or isUpdatingDataSource Or isTimerActive) AndAlso UserCoreSystemsGrid.SelectedRows.Count = 1

            ' Only interact with the button instance variable here
            If ConnectButton.Enabled <> shouldEnable Then
                ConnectButton.Enabled = shouldEnable
                ConnectButton.Text = StringTable.GetText297()
            End If

        Catch ex As Exception
            ' Default to enabled on error to avoid permanently disabling the connect button
            ConnectButton.Enabled = True
            ConnectButton.Text = StringTable.GetText297()
        End Try
    End Sub

    ' --- Form Load event ---
    Private Sub frmUserCoreSystemsClass_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Event Handlers 
        AddHandler UserCoreSystemsGrid.CellPainting, AddressOf CheckBoxCellPainter.PaintCheckBoxCell
        ' Load runs once per form instance, so these handlers are attached once. CellDoubleClick
        ' and the buttons are wired with Handles.
        AddHandler FilterTextBox.TextChanged, AddressOf FilterTextBox_TextChanged
        AddHandler ClearFilterButton.Click, AddressOf ClearFilterButton_Click
        AddHandler UserCoreSystemsGrid.ColumnHeaderMouseClick, AddressOf UserCoreSystemsGrid_ColumnHeaderMouseClick
        ' --- Data Binding Complete Event ---
        AddHandler UserCoreSystemsGrid.DataBindingComplete, AddressOf UserCoreSystemsGrid_DataBindingComplete
        AddHandler UserCoreSystemsGrid.CellMouseEnter, AddressOf UserCoreSystemsGrid_CellMouseEnter
        AddHandler UserCoreSystemsGrid.SelectionChanged, AddressOf UserCoreSystemsGrid_SelectionChanged
        ' --- Initialize and Add Event Handler for Filter Debounce Timer ---
        filterDebounceTimer = New Timer()
        ' The filter is applied 300 ms after the last keystroke that lengthens it.
        filterDebounceTimer.Interval = 300 ' Delay in ms
        ' --- Set initial focus to Filter TextBox --- 
        Me.BeginInvoke(CType(Sub()
                                 FilterTextBox.Focus()
                             End Sub, Action))
        AddHandler filterDebounceTimer.Tick, AddressOf FilterDebounceTimer_Tick

        ' Handle form closing to stop timer
        AddHandler Me.FormClosed, AddressOf frmUserCoreSystemsClass_FormClosed
        AddHandler FilterTextBox.KeyDown, AddressOf TxtFilter_KeyDown
        AddHandler FilterTextBox.KeyPress, AddressOf TxtFilter_KeyPress
        AddHandler UserCoreSystemsGrid.KeyDown, AddressOf UserCoreSystemsGrid_KeyDown

        ' --- Initial UI State Update ---
        UpdateConnectButtonState()

    End Sub

    ' --- Event Handler for KeyDown (Focus Switching) ---
    Private Sub TxtFilter_KeyDown(sender As Object, e As KeyEventArgs)
        ' If a debounced filter is pending, it is applied now, so Enter connects from the filtered
        ' rows rather than the stale ones.
        If e.KeyCode = Keys.Enter Then
            ' --- Cancel Debounce Timer and filter immediately ---
            If filterDebounceTimer IsNot Nothing AndAlso filterDebounceTimer.Enabled Then
                filterDebounceTimer.Stop()
                UpdateConnectButtonState() ' Re-enable button as filtering starts now
                currentFilterText = FilterTextBox.Text.Trim().ToLower() ' Update filter text BEFORE applying
                FilterAndRepopulateLists() ' Apply filter immediately
            End If
            ' MultiSelect is False, so more than zero selected rows means exactly one.
            If UserCoreSystemsGrid.SelectedRows.Count > 0 Then
                btnConnectCoreSystem_Click(sender, e)
            End If
            ' SuppressKeyPress also stops the KeyPress for Enter. TxtFilter_KeyPress swallows it
            ' as a second guard.
            e.Handled = True ' Prevent the beep sound
            e.SuppressKeyPress = True ' Prevent further processing of Enter in the TextBox
        ElseIf e.KeyCode = Keys.Up Then
            ' Up and Down move the grid selection while focus stays in the filter box.
            e.Handled = True ' Prevent cursor movement in TextBox
            ' Select previous row
            SelectAdjacentRowInGrid(-1)
        ElseIf e.KeyCode = Keys.Down Then
            e.Handled = True ' Prevent cursor movement in TextBox
            ' Select next row
            SelectAdjacentRowInGrid(1)
        End If
        ' Let other keys (typing letters) pass through normally
    End Sub

    ' --- Event Handler for KeyPress on Filter TextBox to swallow Enter ---
    Private Sub TxtFilter_KeyPress(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True ' Swallow the key press
        End If
    End Sub

    ' --- Helper to Select Adjacent Row ---
    Private Sub SelectAdjacentRowInGrid(direction As Integer)
        ' The selection wraps at both ends. With 5 rows, -1 from row 0 gives row 4, and +1 from
        ' row 4 gives row 0. With no selection, +1 gives row 0 and -1 gives -2, which wraps to row
        ' 4.
        Try
            If UserCoreSystemsGrid.Rows.Count = 0 Then Return ' No rows to select

            ' Get current row index (if any selection)
            Dim currentIndex As Integer = -1
            If UserCoreSystemsGrid.SelectedRows.Count > 0 Then
                currentIndex = UserCoreSystemsGrid.SelectedRows(0).Index
            End If

            Dim nextIndex As Integer = currentIndex + direction

            ' Wrap around logic
            If nextIndex < 0 Then
                nextIndex = UserCoreSystemsGrid.Rows.Count - 1
            ElseIf nextIndex >= UserCoreSystemsGrid.Rows.Count Then
                nextIndex = 0
            End If

            ' Select the new row
            UserCoreSystemsGrid.ClearSelection()
            UserCoreSystemsGrid.Rows(nextIndex).Selected = True
            UserCoreSystemsGrid.FirstDisplayedScrollingRowIndex = nextIndex ' Ensure visible

        Catch ex As Exception
            ' Ignore selection errors
        End Try
    End Sub

    ' --- Event Handler for KeyDown on DataGridView (Enter Triggers Connect) ---
    Private Sub UserCoreSystemsGrid_KeyDown(sender As Object, e As KeyEventArgs)
        ' This suppresses the grid's default Enter handling, which moves to the next row, so Enter
        ' connects the current row instead.
        If e.KeyCode = Keys.Enter Then
            e.Handled = True ' Prevent default beep/processing
            e.SuppressKeyPress = True

            Dim selectedRow As DataGridViewRow = Nothing
            If UserCoreSystemsGrid.SelectedRows.Count > 0 Then selectedRow = UserCoreSystemsGrid.SelectedRows(0)

            If selectedRow IsNot Nothing Then
                DoConnectAction(selectedRow) ' Call the common connection logic
            End If
        End If
    End Sub

    ' --- Event Handler for FormClosed ---
    Private Sub frmUserCoreSystemsClass_FormClosed(sender As Object, e As FormClosedEventArgs)
        ' Setting the field to Nothing makes every later timer check treat the debounce as idle.
        Try
            If filterDebounceTimer IsNot Nothing Then
                filterDebounceTimer.Stop()
                filterDebounceTimer.Dispose()
                filterDebounceTimer = Nothing
            End If
        Catch ex As Exception
            ' Ignore errors during form closing cleanup
        End Try
    End Sub

    Private Sub btnLogoutUser_Click(sender As Object, e As EventArgs) Handles LogOutButton.Click
        RaiseEvent LogOut()
    End Sub

    Private Sub btnRefreshList_Click(sender As Object, e As EventArgs) Handles RefreshSystemsButton.Click
        RaiseEvent RefreshUserCoreSystemsList()
    End Sub

    Private Sub btnConnectCoreSystem_Click(sender As Object, e As EventArgs) Handles ConnectButton.Click
        If UserCoreSystemsGrid.SelectedRows.Count = 1 Then
            DoConnectAction(UserCoreSystemsGrid.SelectedRows(0))
        End If
    End Sub

    Friend Sub ShowUserNotificationBox(message As String)
        CustomMessageBox.ShowCustomMessageBox(message, Text, CustomMessageBox.CustomMessageBoxButtons.OK, CustomMessageBox.CustomMessageBoxIcon.Warning, Me, CustomMessageBox.CustomMessageBoxDefaultButton.Button1)
    End Sub

    ' --- Common connection logic, called by button click or Enter key ---
    Private Sub DoConnectAction(selectedRow As DataGridViewRow)
        ' The checks run in order: a busy form shows a message and stops; a row not marked
        ' connected needs a Yes; a row without a serial number does nothing. Only then is
        ' UserCoreConnect raised.
        Try
            ' --- Check for running operations ---
            Dim isTimerActive As Boolean = filterDebounceTimer IsNot Nothing AndAlso filterDebounceTimer.Enabled
            ' The message follows the first true condition: filtering, then data source update,
            ' then a pending debounce.
            If isFilteringInProgress Or isUpdatingDataSource Or isTimerActive Then
                If My.Forms.m_MainForm IsNot Nothing Then
                    Dim message As String
                    If isFilteringInProgress Then
                        message = StringTable.GetText305()
                    ElseIf isUpdatingDataSource Then
                        message = StringTable.GetText306()
                    Else
                        message = StringTable.GetText307()
                    End If
                    CustomMessageBox.ShowCustomMessageBox(
                        message,
                        My.Forms.MainForm.GetCoreSystemsForm().Text,
                        CustomMessageBox.CustomMessageBoxButtons.OK,
                        CustomMessageBox.CustomMessageBoxIcon.Information,
                        My.Forms.MainForm.GetCoreSystemsForm(),
                        CustomMessageBox.CustomMessageBoxDefaultButton.Button1)
                End If
                Return ' Exit early if an operation is in progress
            End If

            ' Ensure selectedRow is valid before proceeding
            If selectedRow Is Nothing Then Return

            ' Check if current connection is active
            Dim isConnected As Boolean = False
            ' A null cell counts as not connected, which leads to the confirmation prompt.
            If selectedRow.Cells(CoreConnectedColumn.Index).Value IsNot Nothing Then
                isConnected = CBool(selectedRow.Cells(CoreConnectedColumn.Index).Value)
            End If

            If isConnected = False Then
                If My.Forms.m_MainForm IsNot Nothing Then
                    ' A live update may rebind the list while the prompt is open, which detaches
                    ' this row, so after Yes the row is found again by its uid.
                    Dim systemUid As String = CStr(selectedRow.Cells(CoreUidColumn.Index).Value)
                    Dim result As CustomMessageBox.CustomMessageBoxResult =
                        CustomMessageBox.ShowCustomMessageBox(
                            StringTable.GetText308(),
                            My.Forms.MainForm.GetCoreSystemsForm().Text,
                            CustomMessageBox.CustomMessageBoxButtons.YesNo,
                            CustomMessageBox.CustomMessageBoxIcon.Question,
                            My.Forms.MainForm.GetCoreSystemsForm(),
                            CustomMessageBox.CustomMessageBoxDefaultButton.Button1)
                    ' Any answer other than Yes, including closing the box, cancels the connect.
                    If result <> CustomMessageBox.CustomMessageBoxResult.Yes Then Return
                    selectedRow = UserCoreSystemsGrid.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(r) CStr(r.Cells(CoreUidColumn.Index).Value) = systemUid)
                    If selectedRow Is Nothing Then Return
                End If
            End If

            Dim connectionData As New ConnectionInfo

            connectionData.SerialNumber = CStr(selectedRow.Cells(CoreSerialNumberColumn.Index).Value)
            ' An empty or null serial number ends silently, with no event and no message.
            If connectionData.SerialNumber IsNot Nothing AndAlso connectionData.SerialNumber <> String.Empty Then
                connectionData.CoreName = CStr(selectedRow.Cells(CoreNameColumn.Index).Value)
                connectionData.Location = CStr(selectedRow.Cells(CoreLocationColumn.Index).Value)
                connectionData.Country = CStr(selectedRow.Cells(CoreCountryColumn.Index).Value)
                connectionData.Project = CStr(selectedRow.Cells(CoreProjectColumn.Index).Value)
                ' Hidden columns still hold their bound values, so the uid and version are read
                ' from them.
                connectionData.SystemId = CStr(selectedRow.Cells(CoreUidColumn.Index).Value)
                connectionData.Version = CStr(selectedRow.Cells(CoreVersionColumn.Index).Value)
                Dim selectedUserCoreSystemToStart As UserCoreSystem = TryCast(selectedRow.DataBoundItem, UserCoreSystem)
                ' This uses the bound item's parentName. It is empty when the row is not bound to
                ' a UserCoreSystem or when parentName is empty.
                connectionData.SystemAccount = If(selectedUserCoreSystemToStart IsNot Nothing AndAlso Not String.IsNullOrEmpty(selectedUserCoreSystemToStart.parentName), selectedUserCoreSystemToStart.parentName, String.Empty)
                ' Use the account label as it reflects the user's context
                ' If the account label shows the "no value" text, UserAccount is empty.
                connectionData.UserAccount = If(String.IsNullOrEmpty(AccountValueLabel.Text) OrElse AccountValueLabel.Text = StringTable.GetText57(), String.Empty, AccountValueLabel.Text)
                RaiseEvent UserCoreConnect(connectionData)
            End If
        Catch ex As Exception
            If My.Forms.m_MainForm IsNot Nothing Then
                ' Any exception while building the connection data is reported with its message
                ' appended; no event is raised.
                My.Forms.MainForm.GetCoreSystemsForm().ShowUserNotificationBox(StringTable.GetText309() & ex.Message)
            End If
        End Try
    End Sub
    ' --- END Connection Logic ---

    ' --- Event Handler for Double Click on DataGridView ---
    Private Sub UserCoreSystemsGrid_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles UserCoreSystemsGrid.CellDoubleClick
        ' Ensure a valid row was double-clicked
        If e.RowIndex >= 0 Then
            ' Directly call the Connect button's click handler
            btnConnectCoreSystem_Click(ConnectButton, New EventArgs())
        End If
    End Sub


    ' --- Thread-Safe Method to Update Connection Status Column ---
    ' <summary>
    ' Updates the connection status display in the DataGridView based on the provided connection status.
    ' Calls from other threads are marshalled to the UI thread.
    ' </summary>
    ' <param name="isActive">Indicates whether the connection is active (True) or not active (False).</param>
    ' <param name="activeUid">The UID of the user core system that is no longer active, or an empty string if none.</param>
    Friend Sub SyncConnectionState(isActive As Boolean, activeUid As String)
        ' --- The method handles cross-thread calls directly ---
        If Me.InvokeRequired Then
            ' Invoke is synchronous: the calling thread waits until the UI thread has finished
            ' this update.
            Me.Invoke(New Callback(Sub() SyncConnectionState(isActive, activeUid)))
            Return
        End If
        ' --- If we reach here, we are guaranteed to be on the UI thread ---

        If UserCoreSystemsGrid.DataSource Is Nothing OrElse UserCoreSystemsGrid.Rows.Count = 0 Then Return
        Try
            If My.Forms.m_MainForm IsNot Nothing AndAlso My.Forms.MainForm.userCoreSystems IsNot Nothing Then
                ' With isActive True, every row is refreshed from metadata. With False, only the
                ' row whose uid equals activeUid is refreshed, and an empty activeUid changes
                ' nothing.
                If isActive Then
                    ' Updates the status of the Active connection entry in the grid display.
                    For Each row As DataGridViewRow In UserCoreSystemsGrid.Rows
                        If row.Cells(CoreUidColumn.Index).Value IsNot Nothing Then
                            Dim uidInGrid As String = row.Cells(CoreUidColumn.Index).Value.ToString()
                            ' Ensure UID exists in our latest data
                            If My.Forms.MainForm.userCoreSystems.ContainsKey(uidInGrid) Then
                                Dim userCoreSystem = My.Forms.MainForm.userCoreSystems(uidInGrid)
                                Dim isConnected As Boolean = userCoreSystem.connected

                                ' Get the checkbox column index
                                Dim checkBoxColumnIndex As Integer = CoreConnectedColumn.Index
                                ' Convert.ToBoolean(Nothing) is False, so an empty cell reads as
                                ' not connected.
                                Dim currentCellState As Boolean = Convert.ToBoolean(row.Cells(checkBoxColumnIndex).Value)

                                ' ONLY update the cell if the value is different from what's currently displayed
                                If isConnected <> currentCellState Then
                                    row.Cells(checkBoxColumnIndex).Value = isConnected
                                End If
                            End If
                        End If
                    Next

                Else
                    ' Get the checkbox column index
                    Dim checkBoxColumnIndex As Integer = CoreConnectedColumn.Index
                    If Not String.IsNullOrEmpty(activeUid) Then
                        For Each row As DataGridViewRow In UserCoreSystemsGrid.Rows
                            If row.Cells(CoreUidColumn.Index).Value IsNot Nothing AndAlso
                                   row.Cells(CoreUidColumn.Index).Value.ToString() = activeUid Then
                                ' We found the system that is no longer active

                                ' Check if the system actually exists in metadata
                                If Not My.Forms.MainForm.userCoreSystems.ContainsKey(activeUid) Then
                                    ' A uid missing from metadata leaves its row as it is.
                                    Exit For
                                End If

                                Dim isConnected As Boolean = My.Forms.MainForm.userCoreSystems(activeUid).connected
                                Dim currentCellState As Boolean = Convert.ToBoolean(row.Cells(checkBoxColumnIndex).Value)

                                ' Only update the cell if the value is different
                                If isConnected <> currentCellState Then
                                    row.Cells(checkBoxColumnIndex).Value = isConnected
                                End If
                                Exit For
                            End If
                        Next
                    End If

                End If
            End If
        Catch ex As Exception
            ' Ignore errors while updating the grid
        End Try
    End Sub

    ' --- Method to update connection status for all rows in the DataGridView ---
    ''' <summary>
    ''' Updates the connection status checkbox for all rows in the DataGridView based on current metadata.
    ''' The update is posted to the UI thread.
    ''' </summary>
    Private Sub UpdateAllConnectionStatusInGrid()
        ' BeginInvoke returns at once, and the update runs after the current handler has finished,
        ' so it sees the rebound rows. Posting throws while the form has no window handle; the
        ' outer catch absorbs that.
        Try
            Me.BeginInvoke(New Action(Sub()
                                          Try
                                              If My.Forms.m_MainForm IsNot Nothing AndAlso My.Forms.MainForm.userCoreSystems IsNot Nothing Then
                                                  ' Update the status for all rows based on current metadata
                                                  For Each row As DataGridViewRow In UserCoreSystemsGrid.Rows
                                                      If row.Cells(CoreUidColumn.Index).Value IsNot Nothing Then
                                                          Dim uidInGrid As String = row.Cells(CoreUidColumn.Index).Value.ToString()
                                                          ' Ensure UID exists in our latest data
                                                          If My.Forms.MainForm.userCoreSystems.ContainsKey(uidInGrid) Then
                                                              Dim userCoreSystem = My.Forms.MainForm.userCoreSystems(uidInGrid)
                                                              Dim isConnected As Boolean = userCoreSystem.connected

                                                              ' Get the checkbox column index
                                                              Dim checkBoxColumnIndex As Integer = CoreConnectedColumn.Index
                                                              Dim currentCellState As Boolean = Convert.ToBoolean(row.Cells(checkBoxColumnIndex).Value)

                                                              ' ONLY update the cell if the value is different from what's currently displayed
                                                              If isConnected <> currentCellState Then
                                                                  row.Cells(checkBoxColumnIndex).Value = isConnected
                                                              End If
                                                          End If
                                                      End If
                                                  Next
                                              End If
                                          Catch ex As Exception
                                              ' Ignore errors while updating the grid
                                          End Try
                                      End Sub))
        Catch ex As Exception
            ' Ignore errors while posting the update
        End Try
    End Sub

    ''' <summary>
    ''' A filter that gets shorter or empty is applied at once; a longer one waits for the debounce
    ''' timer. The length is compared with the last applied filter, not the previous text. With
    ''' "abc" applied and "abcd" pending, deleting back to "abc" is still debounced because 3 is not
    ''' less than 3.
    ''' </summary>
    Private Sub FilterTextBox_TextChanged(sender As Object, e As EventArgs)
        Try
            ' "  ABC " becomes "abc". The stored filter is always trimmed and lower-cased to match
            ' the lower-cased fields.
            Dim newFilter As String = FilterTextBox.Text.Trim().ToLower()

            ' Immediate filtering when text becomes shorter or empty
            If newFilter.Length < currentFilterText.Length OrElse String.IsNullOrEmpty(newFilter) Then
                ' Stop debounce timer
                If filterDebounceTimer IsNot Nothing Then
                    filterDebounceTimer.Stop()
                    UpdateConnectButtonState()
                End If
                ' Update filter text and filter immediately
                currentFilterText = newFilter
                FilterAndRepopulateLists()
            Else
                ' Debounce filter when typing more characters
                If filterDebounceTimer IsNot Nothing Then
                    ' Stop then Start restarts the 300 ms count, so filtering runs only after a
                    ' pause following the last keystroke.
                    filterDebounceTimer.Stop()
                    filterDebounceTimer.Start()
                    UpdateConnectButtonState()
                End If
            End If
        Catch ex As Exception
            ' Ignore errors while filtering
        End Try
    End Sub

    ' --- FilterDebounceTimer_Tick ---
    Private Sub FilterDebounceTimer_Tick(sender As Object, e As EventArgs)
        Try
            ' Stop the timer (it's a one-shot timer)
            If filterDebounceTimer IsNot Nothing Then
                ' Stopping first makes the timer fire once per pause. Stopping it also lets
                ' UpdateConnectButtonState see it as idle.
                filterDebounceTimer.Stop()
                UpdateConnectButtonState()
            End If

            ' Update filter text and perform filtering
            currentFilterText = FilterTextBox.Text.Trim().ToLower()
            FilterAndRepopulateLists()
        Catch ex As Exception
            ' Ignore errors while filtering
        End Try
    End Sub

    ' --- Central Filtering and List Repopulation Logic ---
    Private Sub FilterAndRepopulateLists()
        ' Always re-reads the full list from the engine metadata. Sorting is reapplied after
        ' filtering, so the displayed order survives every keystroke. With no metadata, or an
        ' empty dictionary, the grid keeps its current rows.
        Try
            ' --- Populate backing field ---
            If My.Forms.m_MainForm IsNot Nothing AndAlso
               My.Forms.MainForm.userCoreSystems IsNot Nothing AndAlso
               My.Forms.MainForm.userCoreSystems.Count > 0 Then
                allUserCoreSystems = My.Forms.MainForm.userCoreSystems.Values.ToList()
            Else

                Return ' Don't filter if we have no data
            End If

            ' The flag is set only after the early return, so it cannot stay True on that path.
            ' While it is True, Connect is disabled and DataBindingComplete does nothing.
            isFilteringInProgress = True 'Set the flag
            UpdateConnectButtonState() 'Disable buttons

            ' Store the UID of the currently selected user core system to preserve selection after filtering
            Dim selectedUid As String = String.Empty
            If UserCoreSystemsGrid.SelectedRows.Count > 0 Then
                Dim selectedRow = UserCoreSystemsGrid.SelectedRows(0)
                If selectedRow.DataBoundItem IsNot Nothing Then
                    Dim selectedSystem = CType(selectedRow.DataBoundItem, UserCoreSystem)
                    selectedUid = selectedSystem.uid
                End If
            End If

            Dim filteredData As List(Of UserCoreSystem)

            If String.IsNullOrEmpty(currentFilterText) Then
                filteredData = allUserCoreSystems.ToList()
            Else
                ' This is a substring match on any of eight fields, and null fields never match.
                ' For example, the filter "ber" matches a location "Berlin" because both sides are
                ' lower-cased.
                filteredData = allUserCoreSystems.Where(Function(o)
                                                            ' Filter on name, parent, partner, account, location, country, project or serial number (case-insensitive)
                                                            Return (o.name IsNot Nothing AndAlso o.name.ToLower().Contains(currentFilterText)) OrElse
                                                                (o.parentName IsNot Nothing AndAlso o.parentName.ToLower().Contains(currentFilterText)) OrElse
                                                                (o.partnerDisplay IsNot Nothing AndAlso o.partnerDisplay.ToLower().Contains(currentFilterText)) OrElse
                                                                (o.accountDisplay IsNot Nothing AndAlso o.accountDisplay.ToLower().Contains(currentFilterText)) OrElse
                                                                (o.location IsNot Nothing AndAlso o.location.ToLower().Contains(currentFilterText)) OrElse
                                                                (o.country IsNot Nothing AndAlso o.country.ToLower().Contains(currentFilterText)) OrElse
                                                                (o.projectName IsNot Nothing AndAlso o.projectName.ToLower().Contains(currentFilterText)) OrElse
                                                                (o.serialNumber IsNot Nothing AndAlso o.serialNumber.ToLower().Contains(currentFilterText))
                                                        End Function).ToList()
            End If

            ' --- Reapply sorting to the filtered data ---
            If Not String.IsNullOrEmpty(_lastSortColumn) Then
                If _sortOrder = SortOrder.Ascending Then
                    filteredData = filteredData.OrderBy(Function(o) GetUserCoreSystemSortableValue(o, _lastSortColumn)).ToList()
                ElseIf _sortOrder = SortOrder.Descending Then
                    filteredData = filteredData.OrderByDescending(Function(o) GetUserCoreSystemSortableValue(o, _lastSortColumn)).ToList()
                End If
            End If

            If My.Forms.m_MainForm IsNot Nothing Then
                ' Assigning DataSource rebinds the grid and raises DataBindingComplete at once.
                ' Because isFilteringInProgress is still True here, that handler returns early, so
                ' it neither resets the sort state nor selects the first row.
                My.Forms.MainForm.userCoreSystemsBinding.DataSource = filteredData
            End If

            ' --- Update sort indicators after refreshing the data ---
            UpdateSortIndicators()

            ' The flag is cleared only after the rebind, so the DataBindingComplete raised by the
            ' assignment above still sees it set.
            isFilteringInProgress = False ' Set the flag to false after filtering is done
            UpdateConnectButtonState() 'Enable buttons

            ' Refresh the connection checkboxes for the new rows
            UpdateAllConnectionStatusInGrid()

            ' Try to restore the previously selected item if possible
            If Not String.IsNullOrEmpty(selectedUid) Then
                ' Restoring is posted so that it runs after the rebind. If the uid was filtered
                ' out, the grid keeps whatever selection the rebind left.
                Me.BeginInvoke(CType(Sub()
                                         Try
                                             ' Try to find the previously selected row in the filtered set
                                             For Each row As DataGridViewRow In UserCoreSystemsGrid.Rows
                                                 If row.DataBoundItem IsNot Nothing Then
                                                     Dim system = CType(row.DataBoundItem, UserCoreSystem)
                                                     If system.uid = selectedUid Then
                                                         ' Found the same system in the filtered list, restore selection
                                                         UserCoreSystemsGrid.ClearSelection()
                                                         row.Selected = True
                                                         UserCoreSystemsGrid.FirstDisplayedScrollingRowIndex = row.Index
                                                         Exit For
                                                     End If
                                                 End If
                                             Next
                                         Catch ex As Exception
                                             ' Ignore errors during selection
                                         End Try
                                     End Sub, Action))
            End If
        Catch ex As Exception
            ' Clearing the flag on error keeps Connect from staying disabled.
            isFilteringInProgress = False
            UpdateConnectButtonState() ' Ensure button is re-enabled on error
        End Try

    End Sub

    ' --- Method to clear the filter text ---
    Private Sub ClearFilterButton_Click(sender As Object, e As EventArgs)
        Try
            ' Setting the text raises TextChanged. An empty filter is applied immediately, without
            ' the timer.
            FilterTextBox.Text = String.Empty
        Catch ex As Exception
            ' Ignore errors while clearing the filter
        End Try
    End Sub

    ' --- Event Handler for Column Header Click (Sorting) ---
    Private Sub UserCoreSystemsGrid_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Sorting is done on the data source, not by the grid itself.
        Try
            ' Only sort if a column header was clicked
            If e.ColumnIndex < 0 Then Return

            ' Get the clicked column and check if it's sortable
            Dim clickedColumn As DataGridViewColumn = UserCoreSystemsGrid.Columns(e.ColumnIndex)
            Dim columnName As String = clickedColumn.Name

            ' Only sort if column is visible and has automatic sort mode
            If Not clickedColumn.Visible OrElse clickedColumn.SortMode <> DataGridViewColumnSortMode.Automatic Then
                ' Hidden columns, and columns not set to Automatic, ignore header clicks.
                Return
            End If

            ' Toggle sort direction
            If _lastSortColumn = columnName Then
                ' Same column clicked, toggle direction
                If _sortOrder = SortOrder.Ascending Then
                    _sortOrder = SortOrder.Descending
                Else
                    ' The Else branch also covers None, so a column stored without a direction
                    ' becomes ascending.
                    _sortOrder = SortOrder.Ascending
                End If
            Else
                ' New column clicked, set to ascending
                _lastSortColumn = columnName
                _sortOrder = SortOrder.Ascending
            End If

            ' Instead of using the DataGridView's built-in sorting, we update the DataSource
            ' and apply sorting at the source level
            ApplySortingToDataSource()
        Catch ex As Exception
            ' Silently handle errors during sorting
        End Try
    End Sub

    ' --- Method to apply sorting directly to the data source ---
    Private Sub ApplySortingToDataSource()
        ' Sorts the list that is bound now, which is already filtered, not the full metadata list.
        ' A header click therefore keeps the active filter.
        Try
            ' Skip if no data
            If My.Forms.m_MainForm Is Nothing OrElse My.Forms.MainForm.userCoreSystemsBinding.DataSource Is Nothing Then
                ' The sort state was already changed by the caller, so returning here leaves the
                ' stored column and direction set while the grid and glyphs stay as they were.
                Return
            End If

            ' Remember selected item's uid
            Dim selectedUid As String = String.Empty
            If UserCoreSystemsGrid.SelectedRows.Count > 0 Then
                Dim selectedRow = UserCoreSystemsGrid.SelectedRows(0)
                If selectedRow.DataBoundItem IsNot Nothing Then
                    Dim selectedSystem = CType(selectedRow.DataBoundItem, UserCoreSystem)
                    selectedUid = selectedSystem.uid
                End If
            End If

            ' Store which rows are checked before re-binding
            Dim checkedUids As New Dictionary(Of String, Boolean)
            ' The Connected cells are captured by uid before the rebind and written back after it,
            ' so a sort does not change the shown connection state. If a uid repeats, its last
            ' row's value is kept.
            For Each row As DataGridViewRow In UserCoreSystemsGrid.Rows
                If row.DataBoundItem IsNot Nothing Then
                    Dim system = CType(row.DataBoundItem, UserCoreSystem)
                    If row.Cells(CoreConnectedColumn.Index).Value IsNot Nothing Then
                        checkedUids(system.uid) = CBool(row.Cells(CoreConnectedColumn.Index).Value)
                    End If
                End If
            Next

            ' Get the data source
            Dim dataSource As IEnumerable(Of UserCoreSystem) = CType(My.Forms.MainForm.userCoreSystemsBinding.DataSource, IEnumerable(Of UserCoreSystem))

            ' Create a sorted list based on current sort state
            Dim sortedList As List(Of UserCoreSystem)

            If _sortOrder = SortOrder.Ascending Then
                sortedList = dataSource.OrderBy(Function(o) GetUserCoreSystemSortableValue(o, _lastSortColumn)).ToList()
            ElseIf _sortOrder = SortOrder.Descending Then
                sortedList = dataSource.OrderByDescending(Function(o) GetUserCoreSystemSortableValue(o, _lastSortColumn)).ToList()
            Else
                ' No sort - nothing to do
                Return
            End If

            ' Update the data source with the sorted list
            If My.Forms.m_MainForm IsNot Nothing Then
                My.Forms.MainForm.userCoreSystemsBinding.DataSource = sortedList
            End If

            ' Re-apply checkbox states after sorting
            For Each row As DataGridViewRow In UserCoreSystemsGrid.Rows
                If row.DataBoundItem IsNot Nothing Then
                    Dim system = CType(row.DataBoundItem, UserCoreSystem)
                    If checkedUids.ContainsKey(system.uid) Then
                        row.Cells(CoreConnectedColumn.Index).Value = checkedUids(system.uid)
                    End If
                End If
            Next

            ' Restore selection if we had one
            If Not String.IsNullOrEmpty(selectedUid) Then
                For i = 0 To UserCoreSystemsGrid.Rows.Count - 1
                    Dim row = UserCoreSystemsGrid.Rows(i)
                    If row.DataBoundItem IsNot Nothing Then
                        Dim system = CType(row.DataBoundItem, UserCoreSystem)
                        If system.uid = selectedUid Then
                            UserCoreSystemsGrid.ClearSelection()
                            row.Selected = True
                            UserCoreSystemsGrid.FirstDisplayedScrollingRowIndex = i
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Update sort indicators
            UpdateSortIndicators()
        Catch ex As Exception
            ' Ignore errors during sorting
        End Try
    End Sub

    ' --- Clear sort glyphs and show the current one ---
    Private Sub UpdateSortIndicators()
        ' This also sets the glyph on the sorted column. The string indexer
        ' returns Nothing for an unknown name, which the check below handles.
        Try
            ' Clear sort glyphs from all columns
            For Each column As DataGridViewColumn In UserCoreSystemsGrid.Columns
                column.HeaderCell.SortGlyphDirection = SortOrder.None
            Next

            ' Add glyph to the sorted column
            If Not String.IsNullOrEmpty(_lastSortColumn) Then
                Dim column As DataGridViewColumn = UserCoreSystemsGrid.Columns(_lastSortColumn)
                If column IsNot Nothing Then
                    column.HeaderCell.SortGlyphDirection = _sortOrder
                End If
            End If
        Catch ex As Exception
            ' Silently handle errors during UI updates
        End Try
    End Sub

    ' --- Event Handler for Data Binding Complete ---
    Private Sub UserCoreSystemsGrid_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        ' This runs on every rebind. While filtering it does nothing, because
        ' FilterAndRepopulateLists handles selection and status.
        Try
            ' If filtering is in progress, don't do anything - the filtering process will handle selection
            If isFilteringInProgress Then
                Return
            End If

            ' If no sort has been applied yet, reset the sorting state
            If String.IsNullOrEmpty(_lastSortColumn) AndAlso _sortOrder = SortOrder.None AndAlso UserCoreSystemsGrid.Rows.Count > 0 Then
                Me.BeginInvoke(CType(Sub()
                                         Try
                                             InitializeSortingState()
                                         Catch ex As Exception
                                             ' Ignore errors
                                         End Try
                                     End Sub, Action))
            End If

            ' Update all connection statuses across the entire grid when data has been rebound
            UpdateAllConnectionStatusInGrid()

            ' Only select first row if no row is currently selected
            If UserCoreSystemsGrid.SelectedRows.Count = 0 AndAlso UserCoreSystemsGrid.Rows.Count > 0 Then
                ' Row 0 is selected only when nothing is selected, and the selection is posted. A
                ' restore posted later can still override it.
                SelectDefaultDataGridViewRow()
            End If
        Catch ex As Exception
            ' Ignore errors during data binding
        End Try
    End Sub

    ' --- Event Handler for Cell Mouse Enter (Ellipsis ToolTip) ---
    Private Sub UserCoreSystemsGrid_CellMouseEnter(sender As Object, e As DataGridViewCellEventArgs)
        ' A tooltip is set only when the measured text is wider than the cell. Otherwise it is
        ' cleared, so an old tooltip does not linger after the value or width changes.
        Try
            ' Only proceed if the cell is valid (handles header click/row header click)
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
                Dim cell As DataGridViewCell = UserCoreSystemsGrid.Rows(e.RowIndex).Cells(e.ColumnIndex)
                Dim cellValue As String = cell.Value?.ToString()

                ' Check if text is truncated by measuring its width
                If Not String.IsNullOrEmpty(cellValue) Then
                    Dim textSize As Size = TextRenderer.MeasureText(cellValue, cell.Style.Font)
                    Dim cellWidth As Integer = cell.Size.Width

                    ' If text width is larger than cell width, assume truncation
                    If textSize.Width > cellWidth Then
                        cell.ToolTipText = cellValue ' Set tooltip to the full value
                    Else
                        cell.ToolTipText = String.Empty ' Clear tooltip if not truncated
                    End If
                Else
                    cell.ToolTipText = String.Empty ' Clear tooltip if value is empty
                End If
            End If
        Catch ex As Exception
            ' Ignore errors while setting tooltips
        End Try
    End Sub

    ' --- Selection changed: update the connect button ---
    Private Sub UserCoreSystemsGrid_SelectionChanged(sender As Object, e As EventArgs)
        Try
            ' Call method to update button state on selection change
            UpdateConnectButtonState()
        Catch ex As Exception
            ' Ignore errors while updating the button
        End Try
    End Sub

    ' --- Sort Helper Methods ---
    Private Function GetUserCoreSystemPropertyValue(coreSystem As UserCoreSystem, columnName As String) As Object
        ' The Case values must equal the designer column Names, such as CorePartnerColumn.Name.
        ' Renaming a column in one place breaks its sort. An unknown column yields "", so all keys
        ' tie and the order is kept.
        Select Case columnName
            Case StringTable.GetText257()
                ' The partner column falls back to parentName when partnerDisplay is empty. This
                ' sort key does not follow the column's DataPropertyName.
                Return If(String.IsNullOrEmpty(coreSystem.partnerDisplay), If(coreSystem.parentName, String.Empty), coreSystem.partnerDisplay)
            Case StringTable.GetText261()
                Return If(coreSystem.accountDisplay, String.Empty)
            Case StringTable.GetText265()
                Return If(coreSystem.name, String.Empty)
            Case StringTable.GetText268()
                Return If(coreSystem.projectName, String.Empty)
            Case StringTable.GetText271()
                Return If(coreSystem.country, String.Empty)
            Case StringTable.GetText273()
                Return If(coreSystem.location, String.Empty)
            Case StringTable.GetText276()
                Return If(coreSystem.serialNumber, String.Empty)
            Case StringTable.GetText279()
                Return If(coreSystem.CoreSoftwareVersionDisplay, String.Empty)
            Case StringTable.GetText283()
                Return coreSystem.connected
            Case StringTable.GetText286()
                Return coreSystem.enabled
            Case StringTable.GetText289()
                Return coreSystem.expired
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Within one column the keys are either all Integer or all String, so the comparer never
    ''' compares mixed types.
    ''' </summary>
    Private Function GetUserCoreSystemSortableValue(coreSystem As UserCoreSystem, columnName As String) As Object
        Dim propertyValue As Object = GetUserCoreSystemPropertyValue(coreSystem, columnName)

        ' For boolean properties, convert to 1 or 0
        If TypeOf propertyValue Is Boolean Then
            ' True maps to 1 and False to 0, so ascending lists unconnected rows first.
            Return If(CBool(propertyValue), 1, 0)
        End If

        ' For string properties, convert to lowercase for case-insensitive sort
        Return If(propertyValue IsNot Nothing,
                 propertyValue.ToString()?.ToLower(),
                 Nothing)
    End Function

    ' --- Method to switch between manufacturer and partner view ---
    Private Sub ApplyProfileColumns()
        ' ProfileValueLabel must hold the profile before the form becomes visible, because it is
        ' read only when the form is shown. The comparison trims the text and ignores case.
        Try
            ' Check if the profile label contains the Manufacturer name
            Dim isManufacturerProfile As Boolean = If(ProfileValueLabel?.Text, String.Empty).Trim().Equals(FireBaseClient.UserProfile.Manufacturer.ToString(), StringComparison.OrdinalIgnoreCase)
            If isManufacturerProfile Then
                ' Manufacturer User Profile.
                ' First Column is the Manufacturer Display Name. And we add the column 2, 'Partner/Account' column
                CorePartnerColumn.HeaderText = StringTable.GetText256()
                CorePartnerColumn.ToolTipText = StringTable.GetText258()
                ' In the manufacturer view the partner column is bound to a different property and
                ' the account column is shown. Switching back rebinds it and hides the account
                ' column.
                CorePartnerColumn.DataPropertyName = StringTable.GetText310()
                CoreAccountColumn.Visible = True
                CoreAccountColumn.HeaderText = StringTable.GetText260()
                CoreAccountColumn.DataPropertyName = StringTable.GetText259()
            Else
                ' Partner/Account User Profile. - Hide the 'Partner/Account' column
                CorePartnerColumn.HeaderText = StringTable.GetText260()
                CorePartnerColumn.ToolTipText = StringTable.GetText262()
                CorePartnerColumn.DataPropertyName = StringTable.GetText255()
                CoreAccountColumn.Visible = False
            End If
            ' Binding the grid again makes a grid that binds its columns only once (Mono's does)
            ' read the properties they name now.
            Dim source As Object = UserCoreSystemsGrid.DataSource
            UserCoreSystemsGrid.DataSource = Nothing
            UserCoreSystemsGrid.DataSource = source
        Catch ex As Exception
            ' Ignore errors when accessing UI elements
        End Try
    End Sub

    ' --- Method to reset UI to initial state ---
    Private Sub ResetUIState()
        ' Rows are refilled from metadata and the first row is selected.
        ' SelectDefaultDataGridViewRow posts its selection after the restore posted by
        ' FilterAndRepopulateLists, so row 0 always wins.
        Try
            ' 1. Clear filter text
            FilterTextBox.Text = String.Empty

            ' 2. Stop any active timers
            If filterDebounceTimer IsNot Nothing Then
                ' The timer is stopped after clearing the text, so no pending tick can reapply the
                ' old filter.
                filterDebounceTimer.Stop()
            End If

            ' 3. Reset internal state
            currentFilterText = String.Empty
            isFilteringInProgress = False

            ' 4. Update the grid view based on the cleared filter state
            FilterAndRepopulateLists()

            ' 5. Update UI elements that depend on state or selection
            UpdateConnectButtonState()

            ' 6. Select the first row
            SelectDefaultDataGridViewRow()

            ' 7. Set focus to the filter textbox for better user experience
            Me.BeginInvoke(CType(Sub()
                                     FilterTextBox.Focus()
                                 End Sub, Action))

        Catch ex As Exception
            ' Ignore errors while resetting
        End Try
    End Sub

    ' --- VisibleChanged event to reset UI when form becomes visible ---
    Private Sub frmUserCoreSystemsClass_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        ' VisibleChanged also fires on hide, so the reset runs only when the form is shown.
        If Me.Visible Then

            ApplyProfileColumns()

            ' Check if we need to preserve the current filter
            If preserveCurrentFilter Then
                ' Reset the preservation flag
                preserveCurrentFilter = False

                ' Set focus to the filter textbox but don't reset UI state or filter
                Me.BeginInvoke(CType(Sub()
                                         FilterTextBox.Focus()
                                     End Sub, Action))
            Else
                ' Standard behavior: reset UI state when form becomes visible
                ResetUIState()
            End If

        End If
    End Sub

    ' --- Method to select default row in DataGridView ---
    Private Sub SelectDefaultDataGridViewRow()
        ' The selection is posted, and it is skipped when the grid has no rows.
        Try
            ' Use BeginInvoke to ensure UI updates happen on the next UI refresh cycle
            ' This helps prevent flicker
            Me.BeginInvoke(CType(Sub()
                                     Try
                                         ' Reset selection to default (first row)
                                         If UserCoreSystemsGrid.Rows.Count > 0 Then
                                             UserCoreSystemsGrid.ClearSelection()
                                             UserCoreSystemsGrid.Rows(0).Selected = True
                                             UserCoreSystemsGrid.FirstDisplayedScrollingRowIndex = 0
                                         End If
                                     Catch ex As Exception
                                         ' Ignore errors during selection
                                     End Try
                                 End Sub, Action))
        Catch ex As Exception
            ' Ignore errors during selection setup
        End Try
    End Sub
End Class
End Namespace
