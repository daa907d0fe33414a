Namespace MELDAREL.velneVia.L4ToGrpc
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmUserAccountSelectClass
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.gbxAccounts = New System.Windows.Forms.GroupBox()
        Me.dgvAccounts = New System.Windows.Forms.DataGridView()
        Me.columnPartnerName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.columnUserName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.columnUserProfile = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnBackToLogin = New System.Windows.Forms.Button()
        Me.btnContinue = New System.Windows.Forms.Button()
        Me.flpInstructions = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblInstructions = New System.Windows.Forms.Label()
        Me.lblLoginEmail = New System.Windows.Forms.Label()
        Me.gbxAccounts.SuspendLayout()
        CType(Me.dgvAccounts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.flpInstructions.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbxAccounts
        '
        Me.gbxAccounts.BackColor = System.Drawing.Color.Silver
        Me.gbxAccounts.Controls.Add(Me.dgvAccounts)
        Me.gbxAccounts.Controls.Add(Me.btnBackToLogin)
        Me.gbxAccounts.Controls.Add(Me.btnContinue)
        Me.gbxAccounts.Controls.Add(Me.flpInstructions)
        Me.gbxAccounts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gbxAccounts.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.gbxAccounts.Font = New System.Drawing.Font(Localization.StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbxAccounts.Location = New System.Drawing.Point(0, 0)
        Me.gbxAccounts.Name = Localization.StringTable.GetText311()
        Me.gbxAccounts.Size = New System.Drawing.Size(800, 500)
        Me.gbxAccounts.TabIndex = 0
        Me.gbxAccounts.TabStop = False
        Me.gbxAccounts.Text = Localization.StringTable.GetText312()
        '
        'dgvAccounts
        '
        Me.dgvAccounts.AllowUserToAddRows = False
        Me.dgvAccounts.AllowUserToDeleteRows = False
        Me.dgvAccounts.AllowUserToResizeRows = False
        Me.dgvAccounts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvAccounts.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders
        Me.dgvAccounts.BackgroundColor = System.Drawing.Color.LightGray
        Me.dgvAccounts.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvAccounts.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleVertical
        Me.dgvAccounts.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle1.Font = New System.Drawing.Font(Localization.StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.White
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvAccounts.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvAccounts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvAccounts.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.columnPartnerName, Me.columnUserName, Me.columnUserProfile})
        Me.dgvAccounts.EnableHeadersVisualStyles = False
        Me.dgvAccounts.GridColor = System.Drawing.Color.LightGray
        Me.dgvAccounts.Location = New System.Drawing.Point(6, 48)
        Me.dgvAccounts.MultiSelect = False
        Me.dgvAccounts.Name = Localization.StringTable.GetText313()
        Me.dgvAccounts.ReadOnly = True
        Me.dgvAccounts.RowHeadersVisible = False
        Me.dgvAccounts.RowTemplate.DefaultCellStyle.Font = New System.Drawing.Font(Localization.StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dgvAccounts.RowTemplate.DefaultCellStyle.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        Me.dgvAccounts.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvAccounts.Size = New System.Drawing.Size(788, 418)
        Me.dgvAccounts.TabIndex = 1
        '
        'columnPartnerName
        '
        Me.columnPartnerName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.columnPartnerName.DataPropertyName = Localization.StringTable.GetText314()
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.columnPartnerName.DefaultCellStyle = DataGridViewCellStyle2
        Me.columnPartnerName.HeaderText = Localization.StringTable.GetText260()
        Me.columnPartnerName.MinimumWidth = 100
        Me.columnPartnerName.Name = Localization.StringTable.GetText315()
        Me.columnPartnerName.ReadOnly = True
        Me.columnPartnerName.Width = 180
        '
        'columnUserName
        '
        Me.columnUserName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.columnUserName.DataPropertyName = Localization.StringTable.GetText316()
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.columnUserName.DefaultCellStyle = DataGridViewCellStyle3
        Me.columnUserName.HeaderText = Localization.StringTable.GetText317()
        Me.columnUserName.MinimumWidth = 100
        Me.columnUserName.Name = Localization.StringTable.GetText318()
        Me.columnUserName.ReadOnly = True
        Me.columnUserName.Width = 180
        '
        'columnUserProfile
        '
        Me.columnUserProfile.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.columnUserProfile.DataPropertyName = Localization.StringTable.GetText319()
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.Padding = New System.Windows.Forms.Padding(2, 4, 2, 4)
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.columnUserProfile.DefaultCellStyle = DataGridViewCellStyle4
        Me.columnUserProfile.HeaderText = Localization.StringTable.GetText138()
        Me.columnUserProfile.MinimumWidth = 80
        Me.columnUserProfile.Name = Localization.StringTable.GetText320()
        Me.columnUserProfile.ReadOnly = True
        '
        'btnBackToLogin
        '
        Me.btnBackToLogin.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnBackToLogin.Font = New System.Drawing.Font(Localization.StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBackToLogin.Location = New System.Drawing.Point(6, 471)
        Me.btnBackToLogin.Name = Localization.StringTable.GetText321()
        Me.btnBackToLogin.Size = New System.Drawing.Size(144, 23)
        Me.btnBackToLogin.TabIndex = 3
        Me.btnBackToLogin.Text = Localization.StringTable.GetText322()
        Me.btnBackToLogin.UseVisualStyleBackColor = True
        '
        'btnContinue
        '
        Me.btnContinue.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnContinue.Enabled = False
        Me.btnContinue.Font = New System.Drawing.Font(Localization.StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnContinue.Location = New System.Drawing.Point(650, 471)
        Me.btnContinue.Name = Localization.StringTable.GetText323()
        Me.btnContinue.Size = New System.Drawing.Size(144, 23)
        Me.btnContinue.TabIndex = 2
        Me.btnContinue.Text = Localization.StringTable.GetText324()
        Me.btnContinue.UseVisualStyleBackColor = True
        '
        'flpInstructions
        '
        Me.flpInstructions.AutoSize = True
        Me.flpInstructions.Controls.Add(Me.lblInstructions)
        Me.flpInstructions.Controls.Add(Me.lblLoginEmail)
        Me.flpInstructions.Location = New System.Drawing.Point(6, 25)
        Me.flpInstructions.Name = Localization.StringTable.GetText325()
        Me.flpInstructions.Size = New System.Drawing.Size(352, 13)
        Me.flpInstructions.TabIndex = 4
        Me.flpInstructions.WrapContents = False
        '
        'lblInstructions
        '
        Me.lblInstructions.AutoSize = True
        Me.lblInstructions.Font = New System.Drawing.Font(Localization.StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstructions.Location = New System.Drawing.Point(0, 0)
        Me.lblInstructions.Margin = New System.Windows.Forms.Padding(0, 0, 6, 0)
        Me.lblInstructions.Name = Localization.StringTable.GetText326()
        Me.lblInstructions.Size = New System.Drawing.Size(346, 13)
        Me.lblInstructions.TabIndex = 0
        Me.lblInstructions.Text = Localization.StringTable.GetText327()
        '
        'lblLoginEmail
        '
        Me.lblLoginEmail.AutoSize = True
        Me.lblLoginEmail.Font = New System.Drawing.Font(Localization.StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLoginEmail.Location = New System.Drawing.Point(352, 0)
        Me.lblLoginEmail.Margin = New System.Windows.Forms.Padding(0)
        Me.lblLoginEmail.Name = Localization.StringTable.GetText328()
        Me.lblLoginEmail.Size = New System.Drawing.Size(0, 13)
        Me.lblLoginEmail.TabIndex = 1
        '
        'frmUserAccountSelectClass
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Silver
        Me.ClientSize = New System.Drawing.Size(800, 500)
        Me.Controls.Add(Me.gbxAccounts)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = Localization.StringTable.GetText329()
        Me.Text = Localization.StringTable.GetText330()
        Me.gbxAccounts.ResumeLayout(False)
        Me.gbxAccounts.PerformLayout()
        CType(Me.dgvAccounts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.flpInstructions.ResumeLayout(False)
        Me.flpInstructions.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents gbxAccounts As GroupBox
    Friend WithEvents flpInstructions As FlowLayoutPanel
    Friend WithEvents lblInstructions As Label
    Friend WithEvents lblLoginEmail As Label
    Friend WithEvents dgvAccounts As DataGridView
    Friend WithEvents btnContinue As Button
    Friend WithEvents btnBackToLogin As Button
    Friend WithEvents columnPartnerName As DataGridViewTextBoxColumn
    Friend WithEvents columnUserName As DataGridViewTextBoxColumn
    Friend WithEvents columnUserProfile As DataGridViewTextBoxColumn
End Class
End Namespace
