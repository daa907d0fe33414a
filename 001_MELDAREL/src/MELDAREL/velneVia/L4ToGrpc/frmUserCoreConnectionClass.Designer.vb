Imports Localization

Namespace MELDAREL.velneVia.L4ToGrpc
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUserCoreConnectionClass
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required designer variable.
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle13 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle15 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle16 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle17 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle18 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle19 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle20 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle21 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle22 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle23 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Me.SshGroupBox = New System.Windows.Forms.GroupBox()
        Me.SshCloudPortValue = New System.Windows.Forms.Label()
        Me.SshCloudPortLabel = New System.Windows.Forms.Label()
        Me.StartSshButton = New System.Windows.Forms.Button()
        Me.SshConnStatusValue = New System.Windows.Forms.Label()
        Me.StopSshButton = New System.Windows.Forms.Button()
        Me.SshConnStatusLabel = New System.Windows.Forms.Label()
        Me.CopyContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CopyConnectionPortItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyConnectionEndpointItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CoreConnectionGroupBox = New System.Windows.Forms.GroupBox()
        Me.CoreConnectionScrollPanel = New System.Windows.Forms.Panel()
        Me.EvacControlWebButton = New System.Windows.Forms.Button()
        Me.SystemModelValue = New System.Windows.Forms.Label()
        Me.SystemModelLabel = New System.Windows.Forms.Label()
        Me.EvacSettingsWebButton = New System.Windows.Forms.Button()
        Me.SerialNumberValue = New System.Windows.Forms.Label()
        Me.SerialNumberLabel = New System.Windows.Forms.Label()
        Me.ProfileValue = New System.Windows.Forms.Label()
        Me.UserValue = New System.Windows.Forms.Label()
        Me.UserAccountValue = New System.Windows.Forms.Label()
        Me.UserAccountLabel = New System.Windows.Forms.Label()
        Me.ProfileLabel = New System.Windows.Forms.Label()
        Me.UserLabel = New System.Windows.Forms.Label()
        Me.LocationValue = New System.Windows.Forms.Label()
        Me.CountryValue = New System.Windows.Forms.Label()
        Me.ProjectValue = New System.Windows.Forms.Label()
        Me.SystemNameValue = New System.Windows.Forms.Label()
        Me.SystemAccountValue = New System.Windows.Forms.Label()
        Me.SystemAccountLabel = New System.Windows.Forms.Label()
        Me.LocationLabel = New System.Windows.Forms.Label()
        Me.CountryLabel = New System.Windows.Forms.Label()
        Me.ProjectLabel = New System.Windows.Forms.Label()
        Me.SystemNameLabel = New System.Windows.Forms.Label()
        Me.DisconnectButton = New System.Windows.Forms.Button()
        Me.CoreConnectionStatusShow = New System.Windows.Forms.Label()
        Me.CoreConnectionStatusText = New System.Windows.Forms.Label()
        Me.DiscoverDeviceGrid = New System.Windows.Forms.DataGridView()
        Me.DiscoverModelColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DiscoverDescriptionColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DiscoverIpAddressColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DiscoverMacAddressColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DiscoverFwVersionColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DiscoverSerialNumberColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DiscoverLastSeenColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DiscoverOpenRemotePortColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DiscoverOpenRemoteProtocolColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DiscoverOpenUdpCloudPortColumn = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.DiscoverL4CloudPortColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DiscoverExcludedColumn = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.DiscoverStreamIsUpColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ClearDiscoveredButton = New System.Windows.Forms.Button()
        Me.UdpAddButton = New System.Windows.Forms.Button()
        Me.UdpRemoveButton = New System.Windows.Forms.Button()
        Me.DiscoverGroupBox = New System.Windows.Forms.GroupBox()
        Me.DescriptionBottomPanel = New System.Windows.Forms.Panel()
        Me.DiscoverGridPanel = New System.Windows.Forms.Panel()
        Me.SeparatorPanel = New System.Windows.Forms.Panel()
        Me.FilterPanel = New System.Windows.Forms.Panel()
        Me.SearchIconLabel = New System.Windows.Forms.Label()
        Me.FilterTextBox = New System.Windows.Forms.TextBox()
        Me.ClearFilterButton = New System.Windows.Forms.Button()
        Me.CoreColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreColumn7 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DiscoverColumn8 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DiscoverColumn9 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ConnectButtonColumn = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.DiscoverColumn10 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DiscoverColumn11 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StreamsStateTimer = New System.Windows.Forms.Timer(Me.components)
        Me.SshGroupBox.SuspendLayout()
        Me.CopyContextMenu.SuspendLayout()
        Me.CoreConnectionGroupBox.SuspendLayout()
        Me.CoreConnectionScrollPanel.SuspendLayout()
        CType(Me.DiscoverDeviceGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.DiscoverGroupBox.SuspendLayout()
        Me.DescriptionBottomPanel.SuspendLayout()
        Me.DiscoverGridPanel.SuspendLayout()
        Me.FilterPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'SshGroupBox
        '
        Me.SshGroupBox.BackColor = System.Drawing.Color.DimGray
        Me.SshGroupBox.Controls.Add(Me.SshCloudPortValue)
        Me.SshGroupBox.Controls.Add(Me.SshCloudPortLabel)
        Me.SshGroupBox.Controls.Add(Me.StartSshButton)
        Me.SshGroupBox.Controls.Add(Me.SshConnStatusValue)
        Me.SshGroupBox.Controls.Add(Me.StopSshButton)
        Me.SshGroupBox.Controls.Add(Me.SshConnStatusLabel)
        Me.SshGroupBox.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SshGroupBox.Location = New System.Drawing.Point(7, 553)
        Me.SshGroupBox.Name = StringTable.GetText102()
        Me.SshGroupBox.Size = New System.Drawing.Size(126, 167)
        Me.SshGroupBox.TabIndex = 51
        Me.SshGroupBox.TabStop = False
        Me.SshGroupBox.Text = StringTable.GetText103()
        '
        'SshCloudPortValue
        '
        Me.SshCloudPortValue.AutoEllipsis = True
        Me.SshCloudPortValue.BackColor = System.Drawing.Color.LightGray
        Me.SshCloudPortValue.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SshCloudPortValue.Location = New System.Drawing.Point(9, 66)
        Me.SshCloudPortValue.Name = StringTable.GetText104()
        Me.SshCloudPortValue.Size = New System.Drawing.Size(110, 20)
        Me.SshCloudPortValue.TabIndex = 56
        Me.SshCloudPortValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SshCloudPortLabel
        '
        Me.SshCloudPortLabel.AutoSize = True
        Me.SshCloudPortLabel.Location = New System.Drawing.Point(11, 48)
        Me.SshCloudPortLabel.Name = StringTable.GetText105()
        Me.SshCloudPortLabel.Size = New System.Drawing.Size(95, 13)
        Me.SshCloudPortLabel.TabIndex = 45
        Me.SshCloudPortLabel.Text = StringTable.GetText106()
        Me.SshCloudPortLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'StartSshButton
        '
        Me.StartSshButton.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StartSshButton.Location = New System.Drawing.Point(6, 20)
        Me.StartSshButton.Name = StringTable.GetText107()
        Me.StartSshButton.Size = New System.Drawing.Size(113, 23)
        Me.StartSshButton.TabIndex = 14
        Me.StartSshButton.Text = StringTable.GetText108()
        Me.StartSshButton.UseVisualStyleBackColor = True
        '
        'SshConnStatusValue
        '
        Me.SshConnStatusValue.BackColor = System.Drawing.Color.Gray
        Me.SshConnStatusValue.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SshConnStatusValue.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SshConnStatusValue.Location = New System.Drawing.Point(9, 109)
        Me.SshConnStatusValue.Name = StringTable.GetText109()
        Me.SshConnStatusValue.Size = New System.Drawing.Size(110, 20)
        Me.SshConnStatusValue.TabIndex = 0
        Me.SshConnStatusValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'StopSshButton
        '
        Me.StopSshButton.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StopSshButton.Location = New System.Drawing.Point(9, 134)
        Me.StopSshButton.Name = StringTable.GetText110()
        Me.StopSshButton.Size = New System.Drawing.Size(110, 23)
        Me.StopSshButton.TabIndex = 15
        Me.StopSshButton.Text = StringTable.GetText111()
        Me.StopSshButton.UseVisualStyleBackColor = True
        '
        'SshConnStatusLabel
        '
        Me.SshConnStatusLabel.AutoSize = True
        Me.SshConnStatusLabel.Location = New System.Drawing.Point(12, 91)
        Me.SshConnStatusLabel.Name = StringTable.GetText112()
        Me.SshConnStatusLabel.Size = New System.Drawing.Size(47, 13)
        Me.SshConnStatusLabel.TabIndex = 43
        Me.SshConnStatusLabel.Text = StringTable.GetText113()
        Me.SshConnStatusLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'CopyContextMenu
        '
        Me.CopyContextMenu.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.CopyContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyConnectionPortItem, Me.CopyConnectionEndpointItem})
        Me.CopyContextMenu.Name = StringTable.GetText114()
        Me.CopyContextMenu.Size = New System.Drawing.Size(219, 48)
        '
        'CopyConnectionPortItem
        '
        Me.CopyConnectionPortItem.Name = StringTable.GetText115()
        Me.CopyConnectionPortItem.Size = New System.Drawing.Size(218, 22)
        Me.CopyConnectionPortItem.Text = StringTable.GetText116()
        '
        'CopyConnectionEndpointItem
        '
        Me.CopyConnectionEndpointItem.Name = StringTable.GetText117()
        Me.CopyConnectionEndpointItem.Size = New System.Drawing.Size(218, 22)
        Me.CopyConnectionEndpointItem.Text = StringTable.GetText118()
        '
        'CoreConnectionGroupBox
        '
        Me.CoreConnectionGroupBox.BackColor = System.Drawing.Color.DimGray
        Me.CoreConnectionGroupBox.Controls.Add(Me.CoreConnectionScrollPanel)
        Me.CoreConnectionGroupBox.Dock = System.Windows.Forms.DockStyle.Left
        Me.CoreConnectionGroupBox.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CoreConnectionGroupBox.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CoreConnectionGroupBox.Location = New System.Drawing.Point(5, 5)
        Me.CoreConnectionGroupBox.Name = StringTable.GetText119()
        Me.CoreConnectionGroupBox.Padding = New System.Windows.Forms.Padding(5, 15, 5, 5)
        Me.CoreConnectionGroupBox.Size = New System.Drawing.Size(179, 726)
        Me.CoreConnectionGroupBox.TabIndex = 52
        Me.CoreConnectionGroupBox.TabStop = False
        Me.CoreConnectionGroupBox.Text = StringTable.GetText120()
        '
        'CoreConnectionScrollPanel
        '
        Me.CoreConnectionScrollPanel.AutoScroll = True
        Me.CoreConnectionScrollPanel.BackColor = System.Drawing.Color.DimGray
        Me.CoreConnectionScrollPanel.Controls.Add(Me.EvacControlWebButton)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.SystemModelValue)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.SystemModelLabel)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.EvacSettingsWebButton)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.SshGroupBox)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.SerialNumberValue)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.SerialNumberLabel)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.ProfileValue)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.UserValue)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.UserAccountValue)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.UserAccountLabel)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.ProfileLabel)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.UserLabel)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.LocationValue)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.CountryValue)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.ProjectValue)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.SystemNameValue)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.SystemAccountValue)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.SystemAccountLabel)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.LocationLabel)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.CountryLabel)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.ProjectLabel)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.SystemNameLabel)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.DisconnectButton)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.CoreConnectionStatusShow)
        Me.CoreConnectionScrollPanel.Controls.Add(Me.CoreConnectionStatusText)
        Me.CoreConnectionScrollPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CoreConnectionScrollPanel.Location = New System.Drawing.Point(5, 28)
        Me.CoreConnectionScrollPanel.Margin = New System.Windows.Forms.Padding(3, 0, 3, 3)
        Me.CoreConnectionScrollPanel.Name = StringTable.GetText121()
        Me.CoreConnectionScrollPanel.Size = New System.Drawing.Size(169, 693)
        Me.CoreConnectionScrollPanel.TabIndex = 68
        '
        'EvacControlWebButton
        '
        Me.EvacControlWebButton.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EvacControlWebButton.Location = New System.Drawing.Point(7, 523)
        Me.EvacControlWebButton.Name = StringTable.GetText122()
        Me.EvacControlWebButton.Size = New System.Drawing.Size(125, 23)
        Me.EvacControlWebButton.TabIndex = 67
        Me.EvacControlWebButton.Text = StringTable.GetText123()
        Me.EvacControlWebButton.UseVisualStyleBackColor = True
        '
        'SystemModelValue
        '
        Me.SystemModelValue.AutoEllipsis = True
        Me.SystemModelValue.BackColor = System.Drawing.Color.LightGray
        Me.SystemModelValue.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SystemModelValue.Location = New System.Drawing.Point(7, 213)
        Me.SystemModelValue.Name = StringTable.GetText124()
        Me.SystemModelValue.Size = New System.Drawing.Size(125, 20)
        Me.SystemModelValue.TabIndex = 66
        Me.SystemModelValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SystemModelLabel
        '
        Me.SystemModelLabel.AutoSize = True
        Me.SystemModelLabel.Location = New System.Drawing.Point(7, 195)
        Me.SystemModelLabel.Name = StringTable.GetText125()
        Me.SystemModelLabel.Size = New System.Drawing.Size(85, 13)
        Me.SystemModelLabel.TabIndex = 65
        Me.SystemModelLabel.Text = StringTable.GetText126()
        Me.SystemModelLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'EvacSettingsWebButton
        '
        Me.EvacSettingsWebButton.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EvacSettingsWebButton.Location = New System.Drawing.Point(7, 495)
        Me.EvacSettingsWebButton.Name = StringTable.GetText127()
        Me.EvacSettingsWebButton.Size = New System.Drawing.Size(125, 23)
        Me.EvacSettingsWebButton.TabIndex = 64
        Me.EvacSettingsWebButton.Text = StringTable.GetText128()
        Me.EvacSettingsWebButton.UseVisualStyleBackColor = True
        '
        'SerialNumberValue
        '
        Me.SerialNumberValue.AutoEllipsis = True
        Me.SerialNumberValue.BackColor = System.Drawing.Color.LightGray
        Me.SerialNumberValue.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SerialNumberValue.Location = New System.Drawing.Point(7, 170)
        Me.SerialNumberValue.Name = StringTable.GetText129()
        Me.SerialNumberValue.Size = New System.Drawing.Size(125, 20)
        Me.SerialNumberValue.TabIndex = 63
        Me.SerialNumberValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SerialNumberLabel
        '
        Me.SerialNumberLabel.AutoSize = True
        Me.SerialNumberLabel.Location = New System.Drawing.Point(7, 152)
        Me.SerialNumberLabel.Name = StringTable.GetText130()
        Me.SerialNumberLabel.Size = New System.Drawing.Size(86, 13)
        Me.SerialNumberLabel.TabIndex = 62
        Me.SerialNumberLabel.Text = StringTable.GetText131()
        Me.SerialNumberLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'ProfileValue
        '
        Me.ProfileValue.AutoEllipsis = True
        Me.ProfileValue.BackColor = System.Drawing.Color.LightGray
        Me.ProfileValue.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ProfileValue.Location = New System.Drawing.Point(7, 467)
        Me.ProfileValue.Name = StringTable.GetText132()
        Me.ProfileValue.Size = New System.Drawing.Size(125, 20)
        Me.ProfileValue.TabIndex = 61
        Me.ProfileValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UserValue
        '
        Me.UserValue.AutoEllipsis = True
        Me.UserValue.BackColor = System.Drawing.Color.LightGray
        Me.UserValue.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UserValue.Location = New System.Drawing.Point(7, 385)
        Me.UserValue.Name = StringTable.GetText133()
        Me.UserValue.Size = New System.Drawing.Size(125, 20)
        Me.UserValue.TabIndex = 60
        Me.UserValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UserAccountValue
        '
        Me.UserAccountValue.AutoEllipsis = True
        Me.UserAccountValue.BackColor = System.Drawing.Color.LightGray
        Me.UserAccountValue.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UserAccountValue.Location = New System.Drawing.Point(7, 422)
        Me.UserAccountValue.Name = StringTable.GetText134()
        Me.UserAccountValue.Size = New System.Drawing.Size(125, 20)
        Me.UserAccountValue.TabIndex = 72
        Me.UserAccountValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UserAccountLabel
        '
        Me.UserAccountLabel.AutoSize = True
        Me.UserAccountLabel.Location = New System.Drawing.Point(7, 407)
        Me.UserAccountLabel.Name = StringTable.GetText135()
        Me.UserAccountLabel.Size = New System.Drawing.Size(84, 13)
        Me.UserAccountLabel.TabIndex = 71
        Me.UserAccountLabel.Text = StringTable.GetText136()
        Me.UserAccountLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'ProfileLabel
        '
        Me.ProfileLabel.AutoSize = True
        Me.ProfileLabel.Location = New System.Drawing.Point(7, 449)
        Me.ProfileLabel.Name = StringTable.GetText137()
        Me.ProfileLabel.Size = New System.Drawing.Size(43, 13)
        Me.ProfileLabel.TabIndex = 59
        Me.ProfileLabel.Text = StringTable.GetText138()
        Me.ProfileLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'UserLabel
        '
        Me.UserLabel.AutoSize = True
        Me.UserLabel.BackColor = System.Drawing.Color.Transparent
        Me.UserLabel.Location = New System.Drawing.Point(7, 367)
        Me.UserLabel.Name = StringTable.GetText139()
        Me.UserLabel.Size = New System.Drawing.Size(33, 13)
        Me.UserLabel.TabIndex = 58
        Me.UserLabel.Text = StringTable.GetText140()
        Me.UserLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'LocationValue
        '
        Me.LocationValue.AutoEllipsis = True
        Me.LocationValue.BackColor = System.Drawing.Color.LightGray
        Me.LocationValue.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LocationValue.Location = New System.Drawing.Point(7, 299)
        Me.LocationValue.Name = StringTable.GetText141()
        Me.LocationValue.Size = New System.Drawing.Size(125, 20)
        Me.LocationValue.TabIndex = 57
        Me.LocationValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CountryValue
        '
        Me.CountryValue.AutoEllipsis = True
        Me.CountryValue.BackColor = System.Drawing.Color.LightGray
        Me.CountryValue.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CountryValue.Location = New System.Drawing.Point(7, 342)
        Me.CountryValue.Name = StringTable.GetText142()
        Me.CountryValue.Size = New System.Drawing.Size(125, 20)
        Me.CountryValue.TabIndex = 56
        Me.CountryValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ProjectValue
        '
        Me.ProjectValue.AutoEllipsis = True
        Me.ProjectValue.BackColor = System.Drawing.Color.LightGray
        Me.ProjectValue.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ProjectValue.Location = New System.Drawing.Point(7, 256)
        Me.ProjectValue.Name = StringTable.GetText143()
        Me.ProjectValue.Size = New System.Drawing.Size(125, 20)
        Me.ProjectValue.TabIndex = 55
        Me.ProjectValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SystemNameValue
        '
        Me.SystemNameValue.AutoEllipsis = True
        Me.SystemNameValue.BackColor = System.Drawing.Color.LightGray
        Me.SystemNameValue.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SystemNameValue.Location = New System.Drawing.Point(7, 19)
        Me.SystemNameValue.Name = StringTable.GetText144()
        Me.SystemNameValue.Size = New System.Drawing.Size(125, 20)
        Me.SystemNameValue.TabIndex = 53
        Me.SystemNameValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SystemAccountValue
        '
        Me.SystemAccountValue.AutoEllipsis = True
        Me.SystemAccountValue.BackColor = System.Drawing.Color.LightGray
        Me.SystemAccountValue.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SystemAccountValue.Location = New System.Drawing.Point(7, 56)
        Me.SystemAccountValue.Name = StringTable.GetText145()
        Me.SystemAccountValue.Size = New System.Drawing.Size(125, 20)
        Me.SystemAccountValue.TabIndex = 70
        Me.SystemAccountValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SystemAccountLabel
        '
        Me.SystemAccountLabel.AutoSize = True
        Me.SystemAccountLabel.Location = New System.Drawing.Point(7, 41)
        Me.SystemAccountLabel.Name = StringTable.GetText146()
        Me.SystemAccountLabel.Size = New System.Drawing.Size(98, 13)
        Me.SystemAccountLabel.TabIndex = 69
        Me.SystemAccountLabel.Text = StringTable.GetText147()
        Me.SystemAccountLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'LocationLabel
        '
        Me.LocationLabel.AutoSize = True
        Me.LocationLabel.BackColor = System.Drawing.Color.Transparent
        Me.LocationLabel.Location = New System.Drawing.Point(7, 281)
        Me.LocationLabel.Name = StringTable.GetText148()
        Me.LocationLabel.Size = New System.Drawing.Size(56, 13)
        Me.LocationLabel.TabIndex = 52
        Me.LocationLabel.Text = StringTable.GetText149()
        Me.LocationLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'CountryLabel
        '
        Me.CountryLabel.AutoSize = True
        Me.CountryLabel.BackColor = System.Drawing.Color.Transparent
        Me.CountryLabel.Location = New System.Drawing.Point(7, 324)
        Me.CountryLabel.Name = StringTable.GetText150()
        Me.CountryLabel.Size = New System.Drawing.Size(50, 13)
        Me.CountryLabel.TabIndex = 51
        Me.CountryLabel.Text = StringTable.GetText151()
        Me.CountryLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'ProjectLabel
        '
        Me.ProjectLabel.AutoSize = True
        Me.ProjectLabel.Location = New System.Drawing.Point(7, 238)
        Me.ProjectLabel.Name = StringTable.GetText152()
        Me.ProjectLabel.Size = New System.Drawing.Size(47, 13)
        Me.ProjectLabel.TabIndex = 50
        Me.ProjectLabel.Text = StringTable.GetText153()
        Me.ProjectLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'SystemNameLabel
        '
        Me.SystemNameLabel.AutoSize = True
        Me.SystemNameLabel.Location = New System.Drawing.Point(7, 1)
        Me.SystemNameLabel.Name = StringTable.GetText154()
        Me.SystemNameLabel.Size = New System.Drawing.Size(83, 13)
        Me.SystemNameLabel.TabIndex = 49
        Me.SystemNameLabel.Text = StringTable.GetText155()
        Me.SystemNameLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'DisconnectButton
        '
        Me.DisconnectButton.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DisconnectButton.Location = New System.Drawing.Point(7, 124)
        Me.DisconnectButton.Name = StringTable.GetText156()
        Me.DisconnectButton.Size = New System.Drawing.Size(126, 23)
        Me.DisconnectButton.TabIndex = 48
        Me.DisconnectButton.Text = StringTable.GetText157()
        Me.DisconnectButton.UseVisualStyleBackColor = True
        '
        'CoreConnectionStatusShow
        '
        Me.CoreConnectionStatusShow.BackColor = System.Drawing.Color.Gray
        Me.CoreConnectionStatusShow.Location = New System.Drawing.Point(7, 99)
        Me.CoreConnectionStatusShow.Name = StringTable.GetText158()
        Me.CoreConnectionStatusShow.Size = New System.Drawing.Size(125, 20)
        Me.CoreConnectionStatusShow.TabIndex = 46
        Me.CoreConnectionStatusShow.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'CoreConnectionStatusText
        '
        Me.CoreConnectionStatusText.AutoSize = True
        Me.CoreConnectionStatusText.Location = New System.Drawing.Point(7, 81)
        Me.CoreConnectionStatusText.Name = StringTable.GetText159()
        Me.CoreConnectionStatusText.Size = New System.Drawing.Size(111, 13)
        Me.CoreConnectionStatusText.TabIndex = 47
        Me.CoreConnectionStatusText.Text = StringTable.GetText160()
        Me.CoreConnectionStatusText.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'DiscoverDeviceGrid
        '
        Me.DiscoverDeviceGrid.AllowUserToAddRows = False
        Me.DiscoverDeviceGrid.AllowUserToDeleteRows = False
        Me.DiscoverDeviceGrid.AllowUserToResizeRows = False
        Me.DiscoverDeviceGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.DiscoverDeviceGrid.BackgroundColor = System.Drawing.Color.LightGray
        Me.DiscoverDeviceGrid.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DiscoverDeviceGrid.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleVertical
        Me.DiscoverDeviceGrid.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle1.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.White
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DiscoverDeviceGrid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.DiscoverDeviceGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DiscoverDeviceGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DiscoverModelColumn, Me.DiscoverDescriptionColumn, Me.DiscoverIpAddressColumn, Me.DiscoverMacAddressColumn, Me.DiscoverFwVersionColumn, Me.DiscoverSerialNumberColumn, Me.DiscoverLastSeenColumn, Me.DiscoverOpenRemotePortColumn, Me.DiscoverOpenRemoteProtocolColumn, Me.DiscoverOpenUdpCloudPortColumn, Me.DiscoverL4CloudPortColumn, Me.DiscoverExcludedColumn, Me.DiscoverStreamIsUpColumn})
        Me.DiscoverDeviceGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DiscoverDeviceGrid.EnableHeadersVisualStyles = False
        Me.DiscoverDeviceGrid.GridColor = System.Drawing.Color.LightGray
        Me.DiscoverDeviceGrid.Location = New System.Drawing.Point(0, 0)
        Me.DiscoverDeviceGrid.MultiSelect = False
        Me.DiscoverDeviceGrid.Name = StringTable.GetText161()
        Me.DiscoverDeviceGrid.ReadOnly = True
        Me.DiscoverDeviceGrid.RowHeadersVisible = False
        Me.DiscoverDeviceGrid.RowTemplate.DefaultCellStyle.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DiscoverDeviceGrid.RowTemplate.DefaultCellStyle.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        Me.DiscoverDeviceGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DiscoverDeviceGrid.Size = New System.Drawing.Size(932, 633)
        Me.DiscoverDeviceGrid.TabIndex = 48
        '
        'DiscoverModelColumn
        '
        Me.DiscoverModelColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverModelColumn.DataPropertyName = StringTable.GetText162()
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DiscoverModelColumn.DefaultCellStyle = DataGridViewCellStyle2
        Me.DiscoverModelColumn.FillWeight = 65.0!
        Me.DiscoverModelColumn.HeaderText = StringTable.GetText126()
        Me.DiscoverModelColumn.MinimumWidth = 90
        Me.DiscoverModelColumn.Name = StringTable.GetText163()
        Me.DiscoverModelColumn.ReadOnly = True
        '
        'DiscoverDescriptionColumn
        '
        Me.DiscoverDescriptionColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverDescriptionColumn.DataPropertyName = StringTable.GetText164()
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DiscoverDescriptionColumn.DefaultCellStyle = DataGridViewCellStyle3
        Me.DiscoverDescriptionColumn.FillWeight = 110.0!
        Me.DiscoverDescriptionColumn.HeaderText = StringTable.GetText164()
        Me.DiscoverDescriptionColumn.MinimumWidth = 100
        Me.DiscoverDescriptionColumn.Name = StringTable.GetText165()
        Me.DiscoverDescriptionColumn.ReadOnly = True
        '
        'DiscoverIpAddressColumn
        '
        Me.DiscoverIpAddressColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverIpAddressColumn.DataPropertyName = StringTable.GetText166()
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DiscoverIpAddressColumn.DefaultCellStyle = DataGridViewCellStyle4
        Me.DiscoverIpAddressColumn.FillWeight = 90.0!
        Me.DiscoverIpAddressColumn.HeaderText = StringTable.GetText167()
        Me.DiscoverIpAddressColumn.MinimumWidth = 100
        Me.DiscoverIpAddressColumn.Name = StringTable.GetText168()
        Me.DiscoverIpAddressColumn.ReadOnly = True
        '
        'DiscoverMacAddressColumn
        '
        Me.DiscoverMacAddressColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverMacAddressColumn.DataPropertyName = StringTable.GetText169()
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DiscoverMacAddressColumn.DefaultCellStyle = DataGridViewCellStyle5
        Me.DiscoverMacAddressColumn.FillWeight = 90.0!
        Me.DiscoverMacAddressColumn.HeaderText = StringTable.GetText170()
        Me.DiscoverMacAddressColumn.MinimumWidth = 100
        Me.DiscoverMacAddressColumn.Name = StringTable.GetText171()
        Me.DiscoverMacAddressColumn.ReadOnly = True
        Me.DiscoverMacAddressColumn.Visible = False
        '
        'DiscoverFwVersionColumn
        '
        Me.DiscoverFwVersionColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverFwVersionColumn.DataPropertyName = StringTable.GetText172()
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DiscoverFwVersionColumn.DefaultCellStyle = DataGridViewCellStyle6
        Me.DiscoverFwVersionColumn.FillWeight = 60.0!
        Me.DiscoverFwVersionColumn.HeaderText = StringTable.GetText173()
        Me.DiscoverFwVersionColumn.MinimumWidth = 90
        Me.DiscoverFwVersionColumn.Name = StringTable.GetText174()
        Me.DiscoverFwVersionColumn.ReadOnly = True
        '
        'DiscoverSerialNumberColumn
        '
        Me.DiscoverSerialNumberColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverSerialNumberColumn.DataPropertyName = StringTable.GetText175()
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DiscoverSerialNumberColumn.DefaultCellStyle = DataGridViewCellStyle7
        Me.DiscoverSerialNumberColumn.FillWeight = 50.0!
        Me.DiscoverSerialNumberColumn.HeaderText = StringTable.GetText131()
        Me.DiscoverSerialNumberColumn.MinimumWidth = 85
        Me.DiscoverSerialNumberColumn.Name = StringTable.GetText176()
        Me.DiscoverSerialNumberColumn.ReadOnly = True
        '
        'DiscoverLastSeenColumn
        '
        Me.DiscoverLastSeenColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverLastSeenColumn.DataPropertyName = StringTable.GetText177()
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DiscoverLastSeenColumn.DefaultCellStyle = DataGridViewCellStyle8
        Me.DiscoverLastSeenColumn.FillWeight = 60.0!
        Me.DiscoverLastSeenColumn.HeaderText = StringTable.GetText178()
        Me.DiscoverLastSeenColumn.MinimumWidth = 75
        Me.DiscoverLastSeenColumn.Name = StringTable.GetText179()
        Me.DiscoverLastSeenColumn.ReadOnly = True
        Me.DiscoverLastSeenColumn.Visible = False
        '
        'DiscoverOpenRemotePortColumn
        '
        Me.DiscoverOpenRemotePortColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverOpenRemotePortColumn.DataPropertyName = StringTable.GetText180()
        DataGridViewCellStyle9.NullValue = StringTable.GetText181()
        Me.DiscoverOpenRemotePortColumn.DefaultCellStyle = DataGridViewCellStyle9
        Me.DiscoverOpenRemotePortColumn.FillWeight = 35.0!
        Me.DiscoverOpenRemotePortColumn.HeaderText = StringTable.GetText182()
        Me.DiscoverOpenRemotePortColumn.MinimumWidth = 75
        Me.DiscoverOpenRemotePortColumn.Name = StringTable.GetText183()
        Me.DiscoverOpenRemotePortColumn.ReadOnly = True
        '
        'DiscoverOpenRemoteProtocolColumn
        '
        Me.DiscoverOpenRemoteProtocolColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverOpenRemoteProtocolColumn.DataPropertyName = StringTable.GetText184()
        Me.DiscoverOpenRemoteProtocolColumn.FillWeight = 40.0!
        Me.DiscoverOpenRemoteProtocolColumn.HeaderText = StringTable.GetText185()
        Me.DiscoverOpenRemoteProtocolColumn.MinimumWidth = 78
        Me.DiscoverOpenRemoteProtocolColumn.Name = StringTable.GetText186()
        Me.DiscoverOpenRemoteProtocolColumn.ReadOnly = True
        '
        'DiscoverOpenUdpCloudPortColumn
        '
        Me.DiscoverOpenUdpCloudPortColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.DiscoverOpenUdpCloudPortColumn.DataPropertyName = StringTable.GetText187()
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle10.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle10.Padding = New System.Windows.Forms.Padding(2)
        DataGridViewCellStyle10.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DiscoverOpenUdpCloudPortColumn.DefaultCellStyle = DataGridViewCellStyle10
        Me.DiscoverOpenUdpCloudPortColumn.HeaderText = StringTable.GetText188()
        Me.DiscoverOpenUdpCloudPortColumn.MinimumWidth = 80
        Me.DiscoverOpenUdpCloudPortColumn.Name = StringTable.GetText189()
        Me.DiscoverOpenUdpCloudPortColumn.ReadOnly = True
        Me.DiscoverOpenUdpCloudPortColumn.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DiscoverOpenUdpCloudPortColumn.Text = StringTable.GetText72()
        Me.DiscoverOpenUdpCloudPortColumn.Width = 80
        '
        'DiscoverL4CloudPortColumn
        '
        Me.DiscoverL4CloudPortColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverL4CloudPortColumn.DataPropertyName = StringTable.GetText190()
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle11.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle11.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DiscoverL4CloudPortColumn.DefaultCellStyle = DataGridViewCellStyle11
        Me.DiscoverL4CloudPortColumn.FillWeight = 40.0!
        Me.DiscoverL4CloudPortColumn.HeaderText = StringTable.GetText191()
        Me.DiscoverL4CloudPortColumn.MinimumWidth = 75
        Me.DiscoverL4CloudPortColumn.Name = StringTable.GetText192()
        Me.DiscoverL4CloudPortColumn.ReadOnly = True
        '
        'DiscoverExcludedColumn
        '
        Me.DiscoverExcludedColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverExcludedColumn.DataPropertyName = StringTable.GetText193()
        Me.DiscoverExcludedColumn.FillWeight = 42.0!
        Me.DiscoverExcludedColumn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DiscoverExcludedColumn.HeaderText = StringTable.GetText193()
        Me.DiscoverExcludedColumn.MinimumWidth = 98
        Me.DiscoverExcludedColumn.Name = StringTable.GetText194()
        Me.DiscoverExcludedColumn.ReadOnly = True
        Me.DiscoverExcludedColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        '
        'DiscoverStreamIsUpColumn
        '
        Me.DiscoverStreamIsUpColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverStreamIsUpColumn.DataPropertyName = StringTable.GetText195()
        Me.DiscoverStreamIsUpColumn.FillWeight = 30.0!
        Me.DiscoverStreamIsUpColumn.HeaderText = StringTable.GetText72()
        Me.DiscoverStreamIsUpColumn.MinimumWidth = 25
        Me.DiscoverStreamIsUpColumn.Name = StringTable.GetText196()
        Me.DiscoverStreamIsUpColumn.ReadOnly = True
        Me.DiscoverStreamIsUpColumn.Visible = False
        '
        'ClearDiscoveredButton
        '
        Me.ClearDiscoveredButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ClearDiscoveredButton.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ClearDiscoveredButton.Location = New System.Drawing.Point(1263, 3)
        Me.ClearDiscoveredButton.Name = StringTable.GetText197()
        Me.ClearDiscoveredButton.Size = New System.Drawing.Size(104, 23)
        Me.ClearDiscoveredButton.TabIndex = 49
        Me.ClearDiscoveredButton.Text = StringTable.GetText198()
        Me.ClearDiscoveredButton.UseVisualStyleBackColor = True
        Me.ClearDiscoveredButton.Visible = False
        '
        'UdpAddButton
        '
        Me.UdpAddButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.UdpAddButton.AutoSize = True
        Me.UdpAddButton.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UdpAddButton.Location = New System.Drawing.Point(6, 3)
        Me.UdpAddButton.Name = StringTable.GetText199()
        Me.UdpAddButton.Size = New System.Drawing.Size(157, 23)
        Me.UdpAddButton.TabIndex = 50
        Me.UdpAddButton.Text = StringTable.GetText200()
        Me.UdpAddButton.UseVisualStyleBackColor = True
        '
        'UdpRemoveButton
        '
        Me.UdpRemoveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.UdpRemoveButton.AutoSize = True
        Me.UdpRemoveButton.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UdpRemoveButton.Location = New System.Drawing.Point(169, 3)
        Me.UdpRemoveButton.Name = StringTable.GetText201()
        Me.UdpRemoveButton.Size = New System.Drawing.Size(159, 23)
        Me.UdpRemoveButton.TabIndex = 51
        Me.UdpRemoveButton.Text = StringTable.GetText202()
        Me.UdpRemoveButton.UseVisualStyleBackColor = True
        '
        'DiscoverGroupBox
        '
        Me.DiscoverGroupBox.BackColor = System.Drawing.Color.Silver
        Me.DiscoverGroupBox.Controls.Add(Me.DescriptionBottomPanel)
        Me.DiscoverGroupBox.Controls.Add(Me.DiscoverGridPanel)
        Me.DiscoverGroupBox.Controls.Add(Me.SeparatorPanel)
        Me.DiscoverGroupBox.Controls.Add(Me.FilterPanel)
        Me.DiscoverGroupBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DiscoverGroupBox.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DiscoverGroupBox.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DiscoverGroupBox.Location = New System.Drawing.Point(184, 5)
        Me.DiscoverGroupBox.Name = StringTable.GetText203()
        Me.DiscoverGroupBox.Padding = New System.Windows.Forms.Padding(5, 20, 5, 5)
        Me.DiscoverGroupBox.Size = New System.Drawing.Size(942, 726)
        Me.DiscoverGroupBox.TabIndex = 49
        Me.DiscoverGroupBox.TabStop = False
        Me.DiscoverGroupBox.Text = StringTable.GetText204()
        '
        'DescriptionBottomPanel
        '
        Me.DescriptionBottomPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.DescriptionBottomPanel.Controls.Add(Me.ClearDiscoveredButton)
        Me.DescriptionBottomPanel.Controls.Add(Me.UdpRemoveButton)
        Me.DescriptionBottomPanel.Controls.Add(Me.UdpAddButton)
        Me.DescriptionBottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.DescriptionBottomPanel.Location = New System.Drawing.Point(5, 692)
        Me.DescriptionBottomPanel.Name = StringTable.GetText205()
        Me.DescriptionBottomPanel.Size = New System.Drawing.Size(932, 29)
        Me.DescriptionBottomPanel.TabIndex = 52
        Me.DescriptionBottomPanel.Visible = False
        '
        'DiscoverGridPanel
        '
        Me.DiscoverGridPanel.Controls.Add(Me.DiscoverDeviceGrid)
        Me.DiscoverGridPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DiscoverGridPanel.Location = New System.Drawing.Point(5, 88)
        Me.DiscoverGridPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.DiscoverGridPanel.Name = StringTable.GetText206()
        Me.DiscoverGridPanel.Size = New System.Drawing.Size(932, 633)
        Me.DiscoverGridPanel.TabIndex = 53
        '
        'SeparatorPanel
        '
        Me.SeparatorPanel.BackColor = System.Drawing.Color.Silver
        Me.SeparatorPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.SeparatorPanel.Location = New System.Drawing.Point(5, 78)
        Me.SeparatorPanel.Name = StringTable.GetText207()
        Me.SeparatorPanel.Size = New System.Drawing.Size(932, 10)
        Me.SeparatorPanel.TabIndex = 55
        '
        'FilterPanel
        '
        Me.FilterPanel.BackColor = System.Drawing.Color.White
        Me.FilterPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.FilterPanel.Controls.Add(Me.SearchIconLabel)
        Me.FilterPanel.Controls.Add(Me.FilterTextBox)
        Me.FilterPanel.Controls.Add(Me.ClearFilterButton)
        Me.FilterPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.FilterPanel.Location = New System.Drawing.Point(5, 33)
        Me.FilterPanel.Name = StringTable.GetText208()
        Me.FilterPanel.Size = New System.Drawing.Size(932, 45)
        Me.FilterPanel.TabIndex = 54
        '
        'SearchIconLabel
        '
        Me.SearchIconLabel.AutoSize = True
        Me.SearchIconLabel.Font = New System.Drawing.Font(StringTable.GetText209(), 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SearchIconLabel.ForeColor = System.Drawing.Color.Gray
        Me.SearchIconLabel.Location = New System.Drawing.Point(5, 13)
        Me.SearchIconLabel.Name = StringTable.GetText210()
        Me.SearchIconLabel.Size = New System.Drawing.Size(23, 19)
        Me.SearchIconLabel.TabIndex = 0
        Me.SearchIconLabel.Text = StringTable.GetText211()
        '
        'FilterTextBox
        '
        Me.FilterTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FilterTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.FilterTextBox.Font = New System.Drawing.Font(StringTable.GetText53(), 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FilterTextBox.Location = New System.Drawing.Point(30, 11)
        Me.FilterTextBox.Name = StringTable.GetText212()
        Me.FilterTextBox.Size = New System.Drawing.Size(870, 21)
        Me.FilterTextBox.TabIndex = 1
        '
        'ClearFilterButton
        '
        Me.ClearFilterButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ClearFilterButton.BackColor = System.Drawing.Color.Transparent
        Me.ClearFilterButton.FlatAppearance.BorderSize = 0
        Me.ClearFilterButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ClearFilterButton.Font = New System.Drawing.Font(StringTable.GetText209(), 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ClearFilterButton.ForeColor = System.Drawing.Color.Red
        Me.ClearFilterButton.Location = New System.Drawing.Point(900, 12)
        Me.ClearFilterButton.Name = StringTable.GetText213()
        Me.ClearFilterButton.Size = New System.Drawing.Size(20, 20)
        Me.ClearFilterButton.TabIndex = 2
        Me.ClearFilterButton.Text = StringTable.GetText70()
        Me.ClearFilterButton.UseVisualStyleBackColor = False
        '
        'CoreColumn1
        '
        Me.CoreColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CoreColumn1.DataPropertyName = StringTable.GetText162()
        DataGridViewCellStyle12.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CoreColumn1.DefaultCellStyle = DataGridViewCellStyle12
        Me.CoreColumn1.HeaderText = StringTable.GetText126()
        Me.CoreColumn1.MinimumWidth = 100
        Me.CoreColumn1.Name = StringTable.GetText214()
        Me.CoreColumn1.ReadOnly = True
        '
        'CoreColumn2
        '
        Me.CoreColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CoreColumn2.DataPropertyName = StringTable.GetText164()
        DataGridViewCellStyle13.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CoreColumn2.DefaultCellStyle = DataGridViewCellStyle13
        Me.CoreColumn2.FillWeight = 200.0!
        Me.CoreColumn2.HeaderText = StringTable.GetText164()
        Me.CoreColumn2.MinimumWidth = 100
        Me.CoreColumn2.Name = StringTable.GetText215()
        Me.CoreColumn2.ReadOnly = True
        '
        'CoreColumn3
        '
        Me.CoreColumn3.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CoreColumn3.DataPropertyName = StringTable.GetText216()
        DataGridViewCellStyle14.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CoreColumn3.DefaultCellStyle = DataGridViewCellStyle14
        Me.CoreColumn3.FillWeight = 150.0!
        Me.CoreColumn3.HeaderText = StringTable.GetText167()
        Me.CoreColumn3.MinimumWidth = 100
        Me.CoreColumn3.Name = StringTable.GetText217()
        Me.CoreColumn3.ReadOnly = True
        '
        'CoreColumn4
        '
        Me.CoreColumn4.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CoreColumn4.DataPropertyName = StringTable.GetText218()
        DataGridViewCellStyle15.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CoreColumn4.DefaultCellStyle = DataGridViewCellStyle15
        Me.CoreColumn4.FillWeight = 150.0!
        Me.CoreColumn4.HeaderText = StringTable.GetText170()
        Me.CoreColumn4.MinimumWidth = 100
        Me.CoreColumn4.Name = StringTable.GetText219()
        Me.CoreColumn4.ReadOnly = True
        Me.CoreColumn4.Visible = False
        '
        'CoreColumn5
        '
        Me.CoreColumn5.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CoreColumn5.DataPropertyName = StringTable.GetText220()
        DataGridViewCellStyle16.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CoreColumn5.DefaultCellStyle = DataGridViewCellStyle16
        Me.CoreColumn5.FillWeight = 200.0!
        Me.CoreColumn5.HeaderText = StringTable.GetText173()
        Me.CoreColumn5.MinimumWidth = 100
        Me.CoreColumn5.Name = StringTable.GetText221()
        Me.CoreColumn5.ReadOnly = True
        '
        'CoreColumn6
        '
        Me.CoreColumn6.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CoreColumn6.DataPropertyName = StringTable.GetText222()
        DataGridViewCellStyle17.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CoreColumn6.DefaultCellStyle = DataGridViewCellStyle17
        Me.CoreColumn6.FillWeight = 150.0!
        Me.CoreColumn6.HeaderText = StringTable.GetText131()
        Me.CoreColumn6.MinimumWidth = 100
        Me.CoreColumn6.Name = StringTable.GetText223()
        Me.CoreColumn6.ReadOnly = True
        '
        'CoreColumn7
        '
        Me.CoreColumn7.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CoreColumn7.DataPropertyName = StringTable.GetText177()
        DataGridViewCellStyle18.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CoreColumn7.DefaultCellStyle = DataGridViewCellStyle18
        Me.CoreColumn7.FillWeight = 150.0!
        Me.CoreColumn7.HeaderText = StringTable.GetText178()
        Me.CoreColumn7.MinimumWidth = 100
        Me.CoreColumn7.Name = StringTable.GetText224()
        Me.CoreColumn7.ReadOnly = True
        '
        'DiscoverColumn8
        '
        Me.DiscoverColumn8.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverColumn8.DataPropertyName = StringTable.GetText220()
        DataGridViewCellStyle19.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DiscoverColumn8.DefaultCellStyle = DataGridViewCellStyle19
        Me.DiscoverColumn8.FillWeight = 150.0!
        Me.DiscoverColumn8.HeaderText = StringTable.GetText173()
        Me.DiscoverColumn8.MinimumWidth = 100
        Me.DiscoverColumn8.Name = StringTable.GetText225()
        Me.DiscoverColumn8.ReadOnly = True
        '
        'DiscoverColumn9
        '
        Me.DiscoverColumn9.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverColumn9.DataPropertyName = StringTable.GetText222()
        DataGridViewCellStyle20.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DiscoverColumn9.DefaultCellStyle = DataGridViewCellStyle20
        Me.DiscoverColumn9.HeaderText = StringTable.GetText131()
        Me.DiscoverColumn9.MinimumWidth = 100
        Me.DiscoverColumn9.Name = StringTable.GetText226()
        Me.DiscoverColumn9.ReadOnly = True
        '
        'ConnectButtonColumn
        '
        Me.ConnectButtonColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ConnectButtonColumn.DataPropertyName = StringTable.GetText187()
        DataGridViewCellStyle21.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle21.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle21.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ConnectButtonColumn.DefaultCellStyle = DataGridViewCellStyle21
        Me.ConnectButtonColumn.HeaderText = StringTable.GetText188()
        Me.ConnectButtonColumn.MinimumWidth = 75
        Me.ConnectButtonColumn.Name = StringTable.GetText227()
        Me.ConnectButtonColumn.ReadOnly = True
        Me.ConnectButtonColumn.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.ConnectButtonColumn.Text = StringTable.GetText72()
        '
        'DiscoverColumn10
        '
        Me.DiscoverColumn10.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DiscoverColumn10.DataPropertyName = StringTable.GetText177()
        DataGridViewCellStyle22.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DiscoverColumn10.DefaultCellStyle = DataGridViewCellStyle22
        Me.DiscoverColumn10.FillWeight = 150.0!
        Me.DiscoverColumn10.HeaderText = StringTable.GetText178()
        Me.DiscoverColumn10.MinimumWidth = 100
        Me.DiscoverColumn10.Name = StringTable.GetText228()
        Me.DiscoverColumn10.ReadOnly = True
        '
        'DiscoverColumn11
        '
        DataGridViewCellStyle23.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DiscoverColumn11.DefaultCellStyle = DataGridViewCellStyle23
        Me.DiscoverColumn11.HeaderText = StringTable.GetText229()
        Me.DiscoverColumn11.Name = StringTable.GetText230()
        Me.DiscoverColumn11.ReadOnly = True
        '
        'StreamsStateTimer
        '
        Me.StreamsStateTimer.Interval = 1000
        '
        'frmUserCoreConnectionClass
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Silver
        Me.ClientSize = New System.Drawing.Size(1131, 736)
        Me.Controls.Add(Me.DiscoverGroupBox)
        Me.Controls.Add(Me.CoreConnectionGroupBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = StringTable.GetText231()
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.Text = StringTable.GetText232()
        Me.SshGroupBox.ResumeLayout(False)
        Me.SshGroupBox.PerformLayout()
        Me.CopyContextMenu.ResumeLayout(False)
        Me.CoreConnectionGroupBox.ResumeLayout(False)
        Me.CoreConnectionScrollPanel.ResumeLayout(False)
        Me.CoreConnectionScrollPanel.PerformLayout()
        CType(Me.DiscoverDeviceGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.DiscoverGroupBox.ResumeLayout(False)
        Me.DescriptionBottomPanel.ResumeLayout(False)
        Me.DescriptionBottomPanel.PerformLayout()
        Me.DiscoverGridPanel.ResumeLayout(False)
        Me.FilterPanel.ResumeLayout(False)
        Me.FilterPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents SshGroupBox As GroupBox
    Friend WithEvents StartSshButton As Button
    Friend WithEvents SshConnStatusValue As Label
    Friend WithEvents StopSshButton As Button
    Friend WithEvents SshConnStatusLabel As Label
    Friend WithEvents CoreConnectionGroupBox As GroupBox
    Friend WithEvents CoreConnectionScrollPanel As Panel
    Friend WithEvents CoreConnectionStatusShow As Label
    Friend WithEvents CoreConnectionStatusText As Label
    Friend WithEvents DisconnectButton As Button
    Friend WithEvents CoreColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents CoreColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents CoreColumn3 As DataGridViewTextBoxColumn
    Friend WithEvents CoreColumn4 As DataGridViewTextBoxColumn
    Friend WithEvents CoreColumn5 As DataGridViewTextBoxColumn
    Friend WithEvents CoreColumn6 As DataGridViewTextBoxColumn
    Friend WithEvents CoreColumn7 As DataGridViewTextBoxColumn
    Friend WithEvents SystemNameLabel As Label
    Friend WithEvents LocationLabel As Label
    Friend WithEvents CountryLabel As Label
    Friend WithEvents ProjectLabel As Label
    Friend WithEvents ProfileValue As Label
    Friend WithEvents UserValue As Label
    Friend WithEvents ProfileLabel As Label
    Friend WithEvents UserLabel As Label
    Friend WithEvents LocationValue As Label
    Friend WithEvents CountryValue As Label
    Friend WithEvents ProjectValue As Label
    Friend WithEvents SystemNameValue As Label
    Friend WithEvents SystemAccountValue As Label
    Friend WithEvents SystemAccountLabel As Label
    Friend WithEvents UserAccountValue As Label
    Friend WithEvents UserAccountLabel As Label
    Friend WithEvents SerialNumberValue As Label
    Friend WithEvents SerialNumberLabel As Label
    Friend WithEvents SshCloudPortLabel As Label
    Friend WithEvents EvacSettingsWebButton As Button
    Friend WithEvents DiscoverDeviceGrid As DataGridView
    Friend WithEvents ClearDiscoveredButton As Button
    Friend WithEvents UdpAddButton As Button
    Friend WithEvents UdpRemoveButton As Button
    Friend WithEvents DiscoverGroupBox As GroupBox
    Friend WithEvents SshCloudPortValue As Label
    Friend WithEvents DiscoverColumn8 As DataGridViewTextBoxColumn
    Friend WithEvents DiscoverColumn9 As DataGridViewTextBoxColumn
    Friend WithEvents DiscoverColumn10 As DataGridViewTextBoxColumn
    Friend WithEvents DiscoverColumn11 As DataGridViewTextBoxColumn
    Friend WithEvents CopyContextMenu As ContextMenuStrip
    Friend WithEvents CopyConnectionPortItem As ToolStripMenuItem
    Friend WithEvents SystemModelValue As Label
    Friend WithEvents SystemModelLabel As Label
    Friend WithEvents ConnectButtonColumn As DataGridViewButtonColumn
    Friend WithEvents CopyConnectionEndpointItem As ToolStripMenuItem
    Friend WithEvents StreamsStateTimer As System.Windows.Forms.Timer
    Friend WithEvents DescriptionBottomPanel As Panel
    Friend WithEvents DiscoverGridPanel As Panel
    Friend WithEvents EvacControlWebButton As Button
    Friend WithEvents FilterPanel As Panel
    Friend WithEvents SearchIconLabel As Label
    Friend WithEvents FilterTextBox As TextBox
    Friend WithEvents ClearFilterButton As Button
    Friend WithEvents SeparatorPanel As Panel
    Friend WithEvents DiscoverModelColumn As DataGridViewTextBoxColumn
    Friend WithEvents DiscoverDescriptionColumn As DataGridViewTextBoxColumn
    Friend WithEvents DiscoverIpAddressColumn As DataGridViewTextBoxColumn
    Friend WithEvents DiscoverMacAddressColumn As DataGridViewTextBoxColumn
    Friend WithEvents DiscoverFwVersionColumn As DataGridViewTextBoxColumn
    Friend WithEvents DiscoverSerialNumberColumn As DataGridViewTextBoxColumn
    Friend WithEvents DiscoverLastSeenColumn As DataGridViewTextBoxColumn
    Friend WithEvents DiscoverOpenRemotePortColumn As DataGridViewTextBoxColumn
    Friend WithEvents DiscoverOpenRemoteProtocolColumn As DataGridViewTextBoxColumn
    Friend WithEvents DiscoverOpenUdpCloudPortColumn As DataGridViewButtonColumn
    Friend WithEvents DiscoverL4CloudPortColumn As DataGridViewTextBoxColumn
    Friend WithEvents DiscoverExcludedColumn As DataGridViewCheckBoxColumn
    Friend WithEvents DiscoverStreamIsUpColumn As DataGridViewTextBoxColumn
End Class
End Namespace
