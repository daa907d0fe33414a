Imports Localization

Namespace MELDAREL.velneVia.L4ToGrpc
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUserCoreSystemsClass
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.CoreSystemsGroup = New System.Windows.Forms.GroupBox()
        Me.CoreSystemsAvailableLabel = New System.Windows.Forms.Label()
        Me.ActionFlowPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.UserLabel = New System.Windows.Forms.Label()
        Me.UserValueLabel = New System.Windows.Forms.Label()
        Me.EmailLabel = New System.Windows.Forms.Label()
        Me.EmailValueLabel = New System.Windows.Forms.Label()
        Me.AccountLabel = New System.Windows.Forms.Label()
        Me.AccountValueLabel = New System.Windows.Forms.Label()
        Me.ProfileLabel = New System.Windows.Forms.Label()
        Me.ProfileValueLabel = New System.Windows.Forms.Label()
        Me.LogOutButton = New System.Windows.Forms.Button()
        Me.UserCoreSystemsGrid = New System.Windows.Forms.DataGridView()
        Me.CorePartnerColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreAccountColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreProjectColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreCountryColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreLocationColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreSerialNumberColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreVersionColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreConnectedColumn = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.CoreEnabledColumn = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.CoreExpiredColumn = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.CoreLastConnectionDateColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreUidColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RefreshSystemsButton = New System.Windows.Forms.Button()
        Me.ConnectButton = New System.Windows.Forms.Button()
        Me.FilterPanel = New System.Windows.Forms.Panel()
        Me.SearchIconLabel = New System.Windows.Forms.Label()
        Me.FilterTextBox = New System.Windows.Forms.TextBox()
        Me.ClearFilterButton = New System.Windows.Forms.Button()
        Me.FilterLabel = New System.Windows.Forms.Label()
        Me.PartnerDisplayColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.NameDisplayColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ProjectDisplayColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CountryDisplayColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.LocationDisplayColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SerialDisplayColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AccountDisplayColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.VersionDisplayColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CoreSystemsGroup.SuspendLayout()
        Me.ActionFlowPanel.SuspendLayout()
        CType(Me.UserCoreSystemsGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FilterPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'CoreSystemsGroup
        '
        Me.CoreSystemsGroup.BackColor = System.Drawing.Color.Silver
        Me.CoreSystemsGroup.Controls.Add(Me.CoreSystemsAvailableLabel)
        Me.CoreSystemsGroup.Controls.Add(Me.ActionFlowPanel)
        Me.CoreSystemsGroup.Controls.Add(Me.LogOutButton)
        Me.CoreSystemsGroup.Controls.Add(Me.UserCoreSystemsGrid)
        Me.CoreSystemsGroup.Controls.Add(Me.RefreshSystemsButton)
        Me.CoreSystemsGroup.Controls.Add(Me.ConnectButton)
        Me.CoreSystemsGroup.Controls.Add(Me.FilterPanel)
        Me.CoreSystemsGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CoreSystemsGroup.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CoreSystemsGroup.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CoreSystemsGroup.Location = New System.Drawing.Point(0, 0)
        Me.CoreSystemsGroup.Name = StringTable.GetText239()
        Me.CoreSystemsGroup.Size = New System.Drawing.Size(706, 429)
        Me.CoreSystemsGroup.TabIndex = 47
        Me.CoreSystemsGroup.TabStop = False
        Me.CoreSystemsGroup.Text = StringTable.GetText240()
        '
        'CoreSystemsAvailableLabel
        '
        Me.CoreSystemsAvailableLabel.AutoSize = True
        Me.CoreSystemsAvailableLabel.Location = New System.Drawing.Point(6, 45)
        Me.CoreSystemsAvailableLabel.Margin = New System.Windows.Forms.Padding(0)
        Me.CoreSystemsAvailableLabel.MinimumSize = New System.Drawing.Size(0, 20)
        Me.CoreSystemsAvailableLabel.Name = StringTable.GetText241()
        Me.CoreSystemsAvailableLabel.Size = New System.Drawing.Size(146, 20)
        Me.CoreSystemsAvailableLabel.TabIndex = 66
        Me.CoreSystemsAvailableLabel.Text = StringTable.GetText242()
        Me.CoreSystemsAvailableLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ActionFlowPanel
        '
        Me.ActionFlowPanel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ActionFlowPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ActionFlowPanel.Controls.Add(Me.UserLabel)
        Me.ActionFlowPanel.Controls.Add(Me.UserValueLabel)
        Me.ActionFlowPanel.Controls.Add(Me.EmailLabel)
        Me.ActionFlowPanel.Controls.Add(Me.EmailValueLabel)
        Me.ActionFlowPanel.Controls.Add(Me.AccountLabel)
        Me.ActionFlowPanel.Controls.Add(Me.AccountValueLabel)
        Me.ActionFlowPanel.Controls.Add(Me.ProfileLabel)
        Me.ActionFlowPanel.Controls.Add(Me.ProfileValueLabel)
        Me.ActionFlowPanel.Location = New System.Drawing.Point(6, 20)
        Me.ActionFlowPanel.Name = StringTable.GetText243()
        Me.ActionFlowPanel.Size = New System.Drawing.Size(694, 20)
        Me.ActionFlowPanel.TabIndex = 65
        '
        'UserLabel
        '
        Me.UserLabel.AutoSize = True
        Me.UserLabel.Location = New System.Drawing.Point(0, 0)
        Me.UserLabel.Margin = New System.Windows.Forms.Padding(0)
        Me.UserLabel.MinimumSize = New System.Drawing.Size(0, 20)
        Me.UserLabel.Name = StringTable.GetText139()
        Me.UserLabel.Size = New System.Drawing.Size(37, 20)
        Me.UserLabel.TabIndex = 61
        Me.UserLabel.Text = StringTable.GetText244()
        Me.UserLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'UserValueLabel
        '
        Me.UserValueLabel.AutoEllipsis = True
        Me.UserValueLabel.AutoSize = True
        Me.UserValueLabel.BackColor = System.Drawing.Color.Transparent
        Me.UserValueLabel.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UserValueLabel.Location = New System.Drawing.Point(37, 0)
        Me.UserValueLabel.Margin = New System.Windows.Forms.Padding(0)
        Me.UserValueLabel.MinimumSize = New System.Drawing.Size(50, 20)
        Me.UserValueLabel.Name = StringTable.GetText133()
        Me.UserValueLabel.Size = New System.Drawing.Size(50, 20)
        Me.UserValueLabel.TabIndex = 62
        Me.UserValueLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'EmailLabel
        '
        Me.EmailLabel.AutoSize = True
        Me.EmailLabel.Location = New System.Drawing.Point(107, 0)
        Me.EmailLabel.Margin = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.EmailLabel.MinimumSize = New System.Drawing.Size(0, 20)
        Me.EmailLabel.Name = StringTable.GetText245()
        Me.EmailLabel.Size = New System.Drawing.Size(41, 20)
        Me.EmailLabel.TabIndex = 65
        Me.EmailLabel.Text = StringTable.GetText246()
        Me.EmailLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'EmailValueLabel
        '
        Me.EmailValueLabel.AutoEllipsis = True
        Me.EmailValueLabel.AutoSize = True
        Me.EmailValueLabel.BackColor = System.Drawing.Color.Transparent
        Me.EmailValueLabel.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EmailValueLabel.Location = New System.Drawing.Point(148, 0)
        Me.EmailValueLabel.Margin = New System.Windows.Forms.Padding(0)
        Me.EmailValueLabel.MinimumSize = New System.Drawing.Size(50, 20)
        Me.EmailValueLabel.Name = StringTable.GetText247()
        Me.EmailValueLabel.Size = New System.Drawing.Size(50, 20)
        Me.EmailValueLabel.TabIndex = 66
        Me.EmailValueLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AccountLabel
        '
        Me.AccountLabel.AutoSize = True
        Me.AccountLabel.Location = New System.Drawing.Point(218, 0)
        Me.AccountLabel.Margin = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.AccountLabel.MinimumSize = New System.Drawing.Size(0, 20)
        Me.AccountLabel.Name = StringTable.GetText248()
        Me.AccountLabel.Size = New System.Drawing.Size(58, 20)
        Me.AccountLabel.TabIndex = 67
        Me.AccountLabel.Text = StringTable.GetText249()
        Me.AccountLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'AccountValueLabel
        '
        Me.AccountValueLabel.AutoEllipsis = True
        Me.AccountValueLabel.AutoSize = True
        Me.AccountValueLabel.BackColor = System.Drawing.Color.Transparent
        Me.AccountValueLabel.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AccountValueLabel.Location = New System.Drawing.Point(276, 0)
        Me.AccountValueLabel.Margin = New System.Windows.Forms.Padding(0)
        Me.AccountValueLabel.MinimumSize = New System.Drawing.Size(50, 20)
        Me.AccountValueLabel.Name = StringTable.GetText250()
        Me.AccountValueLabel.Size = New System.Drawing.Size(50, 20)
        Me.AccountValueLabel.TabIndex = 68
        Me.AccountValueLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ProfileLabel
        '
        Me.ProfileLabel.AutoSize = True
        Me.ProfileLabel.Location = New System.Drawing.Point(346, 0)
        Me.ProfileLabel.Margin = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.ProfileLabel.MinimumSize = New System.Drawing.Size(0, 20)
        Me.ProfileLabel.Name = StringTable.GetText137()
        Me.ProfileLabel.Size = New System.Drawing.Size(47, 20)
        Me.ProfileLabel.TabIndex = 63
        Me.ProfileLabel.Text = StringTable.GetText251()
        Me.ProfileLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ProfileValueLabel
        '
        Me.ProfileValueLabel.AutoEllipsis = True
        Me.ProfileValueLabel.AutoSize = True
        Me.ProfileValueLabel.BackColor = System.Drawing.Color.Transparent
        Me.ProfileValueLabel.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ProfileValueLabel.Location = New System.Drawing.Point(393, 0)
        Me.ProfileValueLabel.Margin = New System.Windows.Forms.Padding(0)
        Me.ProfileValueLabel.MinimumSize = New System.Drawing.Size(50, 20)
        Me.ProfileValueLabel.Name = StringTable.GetText132()
        Me.ProfileValueLabel.Size = New System.Drawing.Size(50, 20)
        Me.ProfileValueLabel.TabIndex = 64
        Me.ProfileValueLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LogOutButton
        '
        Me.LogOutButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LogOutButton.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LogOutButton.Location = New System.Drawing.Point(6, 400)
        Me.LogOutButton.Name = StringTable.GetText252()
        Me.LogOutButton.Size = New System.Drawing.Size(144, 23)
        Me.LogOutButton.TabIndex = 2
        Me.LogOutButton.Text = StringTable.GetText253()
        Me.LogOutButton.UseVisualStyleBackColor = True
        '
        'UserCoreSystemsGrid
        '
        Me.UserCoreSystemsGrid.AllowUserToAddRows = False
        Me.UserCoreSystemsGrid.AllowUserToDeleteRows = False
        Me.UserCoreSystemsGrid.AllowUserToResizeRows = False
        Me.UserCoreSystemsGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UserCoreSystemsGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders
        Me.UserCoreSystemsGrid.BackgroundColor = System.Drawing.Color.LightGray
        Me.UserCoreSystemsGrid.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.UserCoreSystemsGrid.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleVertical
        Me.UserCoreSystemsGrid.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle1.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.White
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.UserCoreSystemsGrid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.UserCoreSystemsGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.UserCoreSystemsGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.CorePartnerColumn, Me.CoreAccountColumn, Me.CoreNameColumn, Me.CoreProjectColumn, Me.CoreCountryColumn, Me.CoreLocationColumn, Me.CoreSerialNumberColumn, Me.CoreVersionColumn, Me.CoreConnectedColumn, Me.CoreEnabledColumn, Me.CoreExpiredColumn, Me.CoreLastConnectionDateColumn, Me.CoreUidColumn})
        Me.UserCoreSystemsGrid.EnableHeadersVisualStyles = False
        Me.UserCoreSystemsGrid.GridColor = System.Drawing.Color.LightGray
        Me.UserCoreSystemsGrid.Location = New System.Drawing.Point(6, 110)
        Me.UserCoreSystemsGrid.MultiSelect = False
        Me.UserCoreSystemsGrid.Name = StringTable.GetText254()
        Me.UserCoreSystemsGrid.ReadOnly = True
        Me.UserCoreSystemsGrid.RowHeadersVisible = False
        Me.UserCoreSystemsGrid.RowTemplate.DefaultCellStyle.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UserCoreSystemsGrid.RowTemplate.DefaultCellStyle.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        Me.UserCoreSystemsGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.UserCoreSystemsGrid.Size = New System.Drawing.Size(694, 284)
        Me.UserCoreSystemsGrid.TabIndex = 1
        '
        'CorePartnerColumn
        '
        Me.CorePartnerColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.CorePartnerColumn.DataPropertyName = StringTable.GetText255()
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CorePartnerColumn.DefaultCellStyle = DataGridViewCellStyle2
        Me.CorePartnerColumn.HeaderText = StringTable.GetText256()
        Me.CorePartnerColumn.MinimumWidth = 100
        Me.CorePartnerColumn.Name = StringTable.GetText257()
        Me.CorePartnerColumn.ReadOnly = True
        Me.CorePartnerColumn.ToolTipText = StringTable.GetText258()
        Me.CorePartnerColumn.Width = 140
        '
        'CoreAccountColumn
        '
        Me.CoreAccountColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.CoreAccountColumn.DataPropertyName = StringTable.GetText259()
        Me.CoreAccountColumn.HeaderText = StringTable.GetText260()
        Me.CoreAccountColumn.MinimumWidth = 100
        Me.CoreAccountColumn.Name = StringTable.GetText261()
        Me.CoreAccountColumn.ReadOnly = True
        Me.CoreAccountColumn.ToolTipText = StringTable.GetText262()
        Me.CoreAccountColumn.Visible = False
        Me.CoreAccountColumn.Width = 120
        '
        'CoreNameColumn
        '
        Me.CoreNameColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.CoreNameColumn.DataPropertyName = StringTable.GetText263()
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CoreNameColumn.DefaultCellStyle = DataGridViewCellStyle3
        Me.CoreNameColumn.HeaderText = StringTable.GetText264()
        Me.CoreNameColumn.MinimumWidth = 100
        Me.CoreNameColumn.Name = StringTable.GetText265()
        Me.CoreNameColumn.ReadOnly = True
        Me.CoreNameColumn.ToolTipText = StringTable.GetText266()
        Me.CoreNameColumn.Width = 120
        '
        'CoreProjectColumn
        '
        Me.CoreProjectColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.CoreProjectColumn.DataPropertyName = StringTable.GetText267()
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CoreProjectColumn.DefaultCellStyle = DataGridViewCellStyle4
        Me.CoreProjectColumn.HeaderText = StringTable.GetText153()
        Me.CoreProjectColumn.MinimumWidth = 100
        Me.CoreProjectColumn.Name = StringTable.GetText268()
        Me.CoreProjectColumn.ReadOnly = True
        Me.CoreProjectColumn.ToolTipText = StringTable.GetText269()
        '
        'CoreCountryColumn
        '
        Me.CoreCountryColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.CoreCountryColumn.DataPropertyName = StringTable.GetText270()
        DataGridViewCellStyle5.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CoreCountryColumn.DefaultCellStyle = DataGridViewCellStyle5
        Me.CoreCountryColumn.HeaderText = StringTable.GetText151()
        Me.CoreCountryColumn.MinimumWidth = 100
        Me.CoreCountryColumn.Name = StringTable.GetText271()
        Me.CoreCountryColumn.ReadOnly = True
        '
        'CoreLocationColumn
        '
        Me.CoreLocationColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CoreLocationColumn.DataPropertyName = StringTable.GetText272()
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CoreLocationColumn.DefaultCellStyle = DataGridViewCellStyle6
        Me.CoreLocationColumn.FillWeight = 200.0!
        Me.CoreLocationColumn.HeaderText = StringTable.GetText149()
        Me.CoreLocationColumn.MinimumWidth = 95
        Me.CoreLocationColumn.Name = StringTable.GetText273()
        Me.CoreLocationColumn.ReadOnly = True
        Me.CoreLocationColumn.ToolTipText = StringTable.GetText274()
        '
        'CoreSerialNumberColumn
        '
        Me.CoreSerialNumberColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CoreSerialNumberColumn.DataPropertyName = StringTable.GetText275()
        DataGridViewCellStyle7.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CoreSerialNumberColumn.DefaultCellStyle = DataGridViewCellStyle7
        Me.CoreSerialNumberColumn.FillWeight = 120.0!
        Me.CoreSerialNumberColumn.HeaderText = StringTable.GetText131()
        Me.CoreSerialNumberColumn.MinimumWidth = 100
        Me.CoreSerialNumberColumn.Name = StringTable.GetText276()
        Me.CoreSerialNumberColumn.ReadOnly = True
        Me.CoreSerialNumberColumn.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'CoreVersionColumn
        '
        Me.CoreVersionColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.CoreVersionColumn.DataPropertyName = StringTable.GetText277()
        Me.CoreVersionColumn.HeaderText = StringTable.GetText278()
        Me.CoreVersionColumn.MinimumWidth = 80
        Me.CoreVersionColumn.Name = StringTable.GetText279()
        Me.CoreVersionColumn.ReadOnly = True
        Me.CoreVersionColumn.ToolTipText = StringTable.GetText280()
        Me.CoreVersionColumn.Width = 80
        '
        'CoreConnectedColumn
        '
        Me.CoreConnectedColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.CoreConnectedColumn.DataPropertyName = StringTable.GetText281()
        Me.CoreConnectedColumn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CoreConnectedColumn.HeaderText = StringTable.GetText282()
        Me.CoreConnectedColumn.MinimumWidth = 95
        Me.CoreConnectedColumn.Name = StringTable.GetText283()
        Me.CoreConnectedColumn.ReadOnly = True
        Me.CoreConnectedColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.CoreConnectedColumn.Width = 95
        '
        'CoreEnabledColumn
        '
        Me.CoreEnabledColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.CoreEnabledColumn.DataPropertyName = StringTable.GetText284()
        Me.CoreEnabledColumn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CoreEnabledColumn.HeaderText = StringTable.GetText285()
        Me.CoreEnabledColumn.MinimumWidth = 80
        Me.CoreEnabledColumn.Name = StringTable.GetText286()
        Me.CoreEnabledColumn.ReadOnly = True
        Me.CoreEnabledColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.CoreEnabledColumn.Width = 80
        '
        'CoreExpiredColumn
        '
        Me.CoreExpiredColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.CoreExpiredColumn.DataPropertyName = StringTable.GetText287()
        Me.CoreExpiredColumn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CoreExpiredColumn.HeaderText = StringTable.GetText288()
        Me.CoreExpiredColumn.MinimumWidth = 75
        Me.CoreExpiredColumn.Name = StringTable.GetText289()
        Me.CoreExpiredColumn.ReadOnly = True
        Me.CoreExpiredColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.CoreExpiredColumn.Visible = False
        Me.CoreExpiredColumn.Width = 75
        '
        'CoreLastConnectionDateColumn
        '
        Me.CoreLastConnectionDateColumn.DataPropertyName = StringTable.GetText40()
        Me.CoreLastConnectionDateColumn.HeaderText = StringTable.GetText290()
        Me.CoreLastConnectionDateColumn.Name = StringTable.GetText291()
        Me.CoreLastConnectionDateColumn.ReadOnly = True
        Me.CoreLastConnectionDateColumn.Visible = False
        '
        'CoreUidColumn
        '
        Me.CoreUidColumn.DataPropertyName = StringTable.GetText292()
        Me.CoreUidColumn.HeaderText = StringTable.GetText292()
        Me.CoreUidColumn.Name = StringTable.GetText293()
        Me.CoreUidColumn.ReadOnly = True
        Me.CoreUidColumn.Visible = False
        '
        'RefreshSystemsButton
        '
        Me.RefreshSystemsButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.RefreshSystemsButton.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RefreshSystemsButton.Location = New System.Drawing.Point(277, 400)
        Me.RefreshSystemsButton.Name = StringTable.GetText294()
        Me.RefreshSystemsButton.Size = New System.Drawing.Size(144, 23)
        Me.RefreshSystemsButton.TabIndex = 3
        Me.RefreshSystemsButton.Text = StringTable.GetText295()
        Me.RefreshSystemsButton.UseVisualStyleBackColor = True
        '
        'ConnectButton
        '
        Me.ConnectButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ConnectButton.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ConnectButton.Location = New System.Drawing.Point(556, 400)
        Me.ConnectButton.Name = StringTable.GetText296()
        Me.ConnectButton.Size = New System.Drawing.Size(144, 23)
        Me.ConnectButton.TabIndex = 4
        Me.ConnectButton.Text = StringTable.GetText297()
        Me.ConnectButton.UseVisualStyleBackColor = True
        '
        'FilterPanel
        '
        Me.FilterPanel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FilterPanel.BackColor = System.Drawing.Color.White
        Me.FilterPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.FilterPanel.Controls.Add(Me.SearchIconLabel)
        Me.FilterPanel.Controls.Add(Me.FilterTextBox)
        Me.FilterPanel.Controls.Add(Me.ClearFilterButton)
        Me.FilterPanel.Location = New System.Drawing.Point(6, 65)
        Me.FilterPanel.Name = StringTable.GetText298()
        Me.FilterPanel.Size = New System.Drawing.Size(694, 35)
        Me.FilterPanel.TabIndex = 5
        '
        'SearchIconLabel
        '
        Me.SearchIconLabel.AutoSize = True
        Me.SearchIconLabel.Font = New System.Drawing.Font(StringTable.GetText209(), 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SearchIconLabel.ForeColor = System.Drawing.Color.Gray
        Me.SearchIconLabel.Location = New System.Drawing.Point(5, 9)
        Me.SearchIconLabel.Name = StringTable.GetText299()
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
        Me.FilterTextBox.Location = New System.Drawing.Point(30, 7)
        Me.FilterTextBox.Name = StringTable.GetText300()
        Me.FilterTextBox.Size = New System.Drawing.Size(640, 21)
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
        Me.ClearFilterButton.Location = New System.Drawing.Point(670, 8)
        Me.ClearFilterButton.Name = StringTable.GetText301()
        Me.ClearFilterButton.Size = New System.Drawing.Size(20, 20)
        Me.ClearFilterButton.TabIndex = 2
        Me.ClearFilterButton.Text = StringTable.GetText70()
        Me.ClearFilterButton.UseVisualStyleBackColor = False
        '
        'FilterLabel
        '
        Me.FilterLabel.Location = New System.Drawing.Point(0, 0)
        Me.FilterLabel.Name = StringTable.GetText302()
        Me.FilterLabel.Size = New System.Drawing.Size(100, 23)
        Me.FilterLabel.TabIndex = 0
        '
        'PartnerDisplayColumn
        '
        Me.PartnerDisplayColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.PartnerDisplayColumn.DataPropertyName = StringTable.GetText255()
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.PartnerDisplayColumn.DefaultCellStyle = DataGridViewCellStyle8
        Me.PartnerDisplayColumn.FillWeight = 200.0!
        Me.PartnerDisplayColumn.HeaderText = StringTable.GetText256()
        Me.PartnerDisplayColumn.MinimumWidth = 100
        Me.PartnerDisplayColumn.Name = StringTable.GetText214()
        Me.PartnerDisplayColumn.ReadOnly = True
        '
        'NameDisplayColumn
        '
        Me.NameDisplayColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.NameDisplayColumn.DataPropertyName = StringTable.GetText263()
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.NameDisplayColumn.DefaultCellStyle = DataGridViewCellStyle9
        Me.NameDisplayColumn.FillWeight = 200.0!
        Me.NameDisplayColumn.HeaderText = StringTable.GetText264()
        Me.NameDisplayColumn.MinimumWidth = 100
        Me.NameDisplayColumn.Name = StringTable.GetText215()
        Me.NameDisplayColumn.ReadOnly = True
        '
        'ProjectDisplayColumn
        '
        Me.ProjectDisplayColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ProjectDisplayColumn.DataPropertyName = StringTable.GetText267()
        DataGridViewCellStyle10.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ProjectDisplayColumn.DefaultCellStyle = DataGridViewCellStyle10
        Me.ProjectDisplayColumn.FillWeight = 200.0!
        Me.ProjectDisplayColumn.HeaderText = StringTable.GetText153()
        Me.ProjectDisplayColumn.MinimumWidth = 100
        Me.ProjectDisplayColumn.Name = StringTable.GetText217()
        Me.ProjectDisplayColumn.ReadOnly = True
        '
        'CountryDisplayColumn
        '
        Me.CountryDisplayColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CountryDisplayColumn.DataPropertyName = StringTable.GetText270()
        DataGridViewCellStyle11.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CountryDisplayColumn.DefaultCellStyle = DataGridViewCellStyle11
        Me.CountryDisplayColumn.HeaderText = StringTable.GetText151()
        Me.CountryDisplayColumn.MinimumWidth = 100
        Me.CountryDisplayColumn.Name = StringTable.GetText219()
        Me.CountryDisplayColumn.ReadOnly = True
        '
        'LocationDisplayColumn
        '
        Me.LocationDisplayColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.LocationDisplayColumn.DataPropertyName = StringTable.GetText272()
        DataGridViewCellStyle12.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.LocationDisplayColumn.DefaultCellStyle = DataGridViewCellStyle12
        Me.LocationDisplayColumn.HeaderText = StringTable.GetText149()
        Me.LocationDisplayColumn.MinimumWidth = 100
        Me.LocationDisplayColumn.Name = StringTable.GetText221()
        Me.LocationDisplayColumn.ReadOnly = True
        '
        'SerialDisplayColumn
        '
        Me.SerialDisplayColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.SerialDisplayColumn.DataPropertyName = StringTable.GetText275()
        DataGridViewCellStyle13.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.SerialDisplayColumn.DefaultCellStyle = DataGridViewCellStyle13
        Me.SerialDisplayColumn.HeaderText = StringTable.GetText131()
        Me.SerialDisplayColumn.MinimumWidth = 100
        Me.SerialDisplayColumn.Name = StringTable.GetText223()
        Me.SerialDisplayColumn.ReadOnly = True
        '
        'AccountDisplayColumn
        '
        Me.AccountDisplayColumn.DataPropertyName = StringTable.GetText40()
        Me.AccountDisplayColumn.HeaderText = StringTable.GetText290()
        Me.AccountDisplayColumn.Name = StringTable.GetText224()
        Me.AccountDisplayColumn.ReadOnly = True
        Me.AccountDisplayColumn.Visible = False
        '
        'VersionDisplayColumn
        '
        Me.VersionDisplayColumn.DataPropertyName = StringTable.GetText292()
        Me.VersionDisplayColumn.HeaderText = StringTable.GetText292()
        Me.VersionDisplayColumn.Name = StringTable.GetText225()
        Me.VersionDisplayColumn.ReadOnly = True
        Me.VersionDisplayColumn.Visible = False
        '
        'frmUserCoreSystemsClass
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Silver
        Me.ClientSize = New System.Drawing.Size(706, 429)
        Me.Controls.Add(Me.CoreSystemsGroup)
        Me.Font = New System.Drawing.Font(StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = StringTable.GetText303()
        Me.Text = StringTable.GetText304()
        Me.CoreSystemsGroup.ResumeLayout(False)
        Me.CoreSystemsGroup.PerformLayout()
        Me.ActionFlowPanel.ResumeLayout(False)
        Me.ActionFlowPanel.PerformLayout()
        CType(Me.UserCoreSystemsGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FilterPanel.ResumeLayout(False)
        Me.FilterPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CoreSystemsGroup As GroupBox
    Friend WithEvents UserCoreSystemsGrid As DataGridView
    Friend WithEvents RefreshSystemsButton As Button
    Friend WithEvents ConnectButton As Button
    Friend WithEvents LogOutButton As Button
    Friend WithEvents FilterTextBox As TextBox
    Friend WithEvents FilterLabel As Label
    Friend WithEvents FilterPanel As Panel
    Friend WithEvents ClearFilterButton As Button
    Friend WithEvents SearchIconLabel As Label
    Friend WithEvents PartnerDisplayColumn As DataGridViewTextBoxColumn
    Friend WithEvents NameDisplayColumn As DataGridViewTextBoxColumn
    Friend WithEvents ProjectDisplayColumn As DataGridViewTextBoxColumn
    Friend WithEvents CountryDisplayColumn As DataGridViewTextBoxColumn
    Friend WithEvents LocationDisplayColumn As DataGridViewTextBoxColumn
    Friend WithEvents SerialDisplayColumn As DataGridViewTextBoxColumn
    Friend WithEvents UserValueLabel As Label
    Friend WithEvents UserLabel As Label
    Friend WithEvents EmailLabel As Label
    Friend WithEvents EmailValueLabel As Label
    Friend WithEvents AccountLabel As Label
    Friend WithEvents AccountValueLabel As Label
    Friend WithEvents ProfileValueLabel As Label
    Friend WithEvents ProfileLabel As Label
    Friend WithEvents AccountDisplayColumn As DataGridViewTextBoxColumn
    Friend WithEvents VersionDisplayColumn As DataGridViewTextBoxColumn
    Friend WithEvents ActionFlowPanel As FlowLayoutPanel
    Friend WithEvents CoreSystemsAvailableLabel As Label
    Friend WithEvents CorePartnerColumn As DataGridViewTextBoxColumn
    Friend WithEvents CoreAccountColumn As DataGridViewTextBoxColumn
    Friend WithEvents CoreNameColumn As DataGridViewTextBoxColumn
    Friend WithEvents CoreProjectColumn As DataGridViewTextBoxColumn
    Friend WithEvents CoreCountryColumn As DataGridViewTextBoxColumn
    Friend WithEvents CoreLocationColumn As DataGridViewTextBoxColumn
    Friend WithEvents CoreSerialNumberColumn As DataGridViewTextBoxColumn
    Friend WithEvents CoreVersionColumn As DataGridViewTextBoxColumn
    Friend WithEvents CoreConnectedColumn As DataGridViewCheckBoxColumn
    Friend WithEvents CoreEnabledColumn As DataGridViewCheckBoxColumn
    Friend WithEvents CoreExpiredColumn As DataGridViewCheckBoxColumn
    Friend WithEvents CoreLastConnectionDateColumn As DataGridViewTextBoxColumn
    Friend WithEvents CoreUidColumn As DataGridViewTextBoxColumn
End Class
End Namespace
