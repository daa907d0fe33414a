Imports System.Threading

Namespace MELDAREL.velneVia.L4ToGrpc
Partial Public Class MainForm
    Inherits Form

    Public Async Sub InitializeAsync() Handles Me.Load
        ' Exits before any child form or the monitor task is created, so nothing needs cleanup
        ' when the Windows version check fails.
        If Not ExceptionHandling.GlobalExceptionHandler.CheckWindowsVersion() Then
            Application.Exit()
            Exit Sub
        End If

#Region "Set initial Job Parameters"  'Initializes the Contol and then creates a handle
        SshHost = Localization.StringTable.GetText465()

        SshPort = 22122   'Default

        'Sets the title for the application.
        Me.Text = FsGetAppNameAndVersion()  'Creates a name for the application. Also populates the common object

        '   Load the individual controls into the form
        SetUserLoginForm(New frmUserLoginClass() With {
            .TopLevel = False,
            .Dock = DockStyle.Fill
        })
        ' This must follow the Me.Text assignment, because the login title copies whatever the
        ' window title holds at this point.
        GetUserLoginForm().lblAppNameAndVer.Text = Me.Text             'Sets both the title
        GetUserLoginForm().lblCopyright.Text = My.Application.Info.Copyright    'And the copyright on the form

        SetAccountSelectForm(New frmUserAccountSelectClass() With {
            .TopLevel = False,
            .Dock = DockStyle.Fill
        })

        SetCoreSystemsForm(New frmUserCoreSystemsClass() With {
            .TopLevel = False,
            .Dock = DockStyle.Fill
        })
        SetCoreConnectionForm(New frmUserCoreConnectionClass() With {
            .TopLevel = False,
            .Dock = DockStyle.Fill
        })

        SetWaitDialogForm(New frmWaitingDialogClass() With {
            .TopLevel = False,
            .Visible = False
        })

        'Once the Form (whatever) object is instantiated, you need to prep the object before using it.
        GetWaitDialogForm().CreateControl()   'This insures that when the threaded user process starts, the handle already will be available
        ' Reading Handle forces the window handle to be created now, on the UI thread.
        Dim waitDialogHandle = GetWaitDialogForm().Handle
        GetWaitDialogForm().SuspendLayout()
        GetWaitDialogForm().PerformLayout()   'Finishes the suspendLayout actions
        GetWaitDialogForm().ResumeLayout(False)
        GetWaitDialogForm().Update()            'Sets the layout in the form

        InitializeTimers()

        'Sets that this control can use DoubleBuffer to help with flicker
        ControlEnableDoubleBuffered(GetCoreSystemsForm().UserCoreSystemsGrid())
        ControlEnableDoubleBuffered(GetCoreConnectionForm().DiscoverDeviceGrid())
        ControlEnableDoubleBuffered(GetAccountSelectForm().dgvAccounts)

        ' Mono's grid sizes its rows without the cells' padding and draws no text in a row too low
        ' for the text, the padding and its own border and text insets (5 px beyond the font's
        ' height), so there each row is made at least that high.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            For Each grid In {GetCoreSystemsForm().UserCoreSystemsGrid, GetCoreConnectionForm().DiscoverDeviceGrid, GetAccountSelectForm().dgvAccounts}
                grid.RowTemplate.MinimumHeight = grid.RowTemplate.DefaultCellStyle.Font.Height + grid.RowTemplate.DefaultCellStyle.Padding.Vertical + 5
            Next
        End If

        GetAccountSelectForm().dgvAccounts.AutoGenerateColumns = False

        GetCoreSystemsForm().UserCoreSystemsGrid().AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None  'this is the critial setting. the designer does not set this value and the ntire autosize just chops a column attribute out for no apparent reason
        GetCoreSystemsForm().UserCoreSystemsGrid().VirtualMode = False

        'Makes the mode sensitive to selecting the whole row, not just one (or a random) column
        GetCoreSystemsForm().UserCoreSystemsGrid().SelectionMode = DataGridViewSelectionMode.FullRowSelect


        'Connection page
        GetCoreConnectionForm().DiscoverDeviceGrid().AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        GetCoreConnectionForm().DiscoverDeviceGrid().ScrollBars = ScrollBars.Vertical
        GetCoreConnectionForm().DiscoverDeviceGrid().VirtualMode = False

        'Makes the mode sensitive to selecting the whole row, not just one (or a random) column
        GetCoreConnectionForm().DiscoverDeviceGrid().SelectionMode = DataGridViewSelectionMode.FullRowSelect

        GetCoreConnectionForm().DiscoverDeviceGrid().AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells

        'Puts the different grids into the screen
        Me.Controls.Add(GetUserLoginForm())
        ' The login form was added first, so it has the highest z-order; each page added later
        ' sits beneath the ones before it.
        Me.Controls.Add(GetAccountSelectForm())
        Me.Controls.Add(GetCoreSystemsForm())
        Me.Controls.Add(GetCoreConnectionForm())
        Me.Controls.Add(GetWaitDialogForm())

        'Sets the initial connections.

        GetCoreSystemsForm().UserCoreSystemsGrid().AutoGenerateColumns = False
        ' Auto-generation is turned off before any DataSource is assigned, so both grids keep only
        ' their designer columns.
        GetCoreConnectionForm().DiscoverDeviceGrid().AutoGenerateColumns = False

        ' Each binding starts with an empty list of its item type, so a grid that binds its columns
        ' only once (Mono's does) finds the properties its columns name.
        userCoreSystemsBinding = New BindingSource(New List(Of UserCoreSystem), String.Empty)
        ScheduleRefresh()
        GetCoreSystemsForm().UserCoreSystemsGrid().DataSource = userCoreSystemsBinding

        'Discovered devices grid
        _discoveredBinding = New BindingSource(New List(Of CoreDiscoveredDeviceV1), String.Empty)
        RequestRefresh()
        GetCoreConnectionForm().DiscoverDeviceGrid().DataSource = _discoveredBinding

        ' The token source must exist before RunMonitorAsync receives its token. The monitor
        ' starts running here, and it is not awaited until after the initial device stage.
        _cancellation = New CancellationTokenSource ' CancellationTokenSource
        _backgroundTask = RunMonitorAsync(_cancellation.Token)

        'These set the colors of the various grids.
        GetCoreSystemsForm().UserCoreSystemsGrid().AlternatingRowsDefaultCellStyle.BackColor = Color.White
        GetCoreSystemsForm().UserCoreSystemsGrid().DefaultCellStyle.BackColor = Color.FromArgb(240, 240, 240)

        GetAccountSelectForm().dgvAccounts.AlternatingRowsDefaultCellStyle.BackColor = Color.White
        GetAccountSelectForm().dgvAccounts.DefaultCellStyle.BackColor = Color.FromArgb(240, 240, 240)

        GetCoreConnectionForm().DiscoverDeviceGrid().AlternatingRowsDefaultCellStyle.BackColor = Color.White
        GetCoreConnectionForm().DiscoverDeviceGrid().DefaultCellStyle.BackColor = Color.FromArgb(240, 240, 240)
#End Region

        ' This runs while the monitor task is already in progress.
        Await GoToStageAsync(ConnectionStage.Login)
        ' This keeps the Async Sub pending until the monitor ends. A fault from the monitor is
        ' rethrown here, and because this is an Async Sub no caller can await it.
        Await _backgroundTask

    End Sub
End Class


End Namespace
