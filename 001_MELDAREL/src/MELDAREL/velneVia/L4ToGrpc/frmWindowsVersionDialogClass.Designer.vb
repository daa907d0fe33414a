Namespace MELDAREL.velneVia.L4ToGrpc
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWindowsVersionDialogClass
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
        Me.CenterPanel = New System.Windows.Forms.Panel()
        Me.TopPanel = New System.Windows.Forms.Panel()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.CloudPictureBox = New System.Windows.Forms.PictureBox()
        Me.AppNameAndVersionLabel = New System.Windows.Forms.Label()
        Me.MessageLabel = New System.Windows.Forms.Label()
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.VersionLabel = New System.Windows.Forms.Label()
        Me.WarningIconPictureBox = New System.Windows.Forms.PictureBox()
        Me.MessagePanel = New System.Windows.Forms.Panel()
        Me.BottomPanel = New System.Windows.Forms.Panel()
        Me.CopyrightLabel = New System.Windows.Forms.Label()
        Me.CompanyPictureBox = New System.Windows.Forms.PictureBox()
        Me.CenterPanel.SuspendLayout()
        Me.MessagePanel.SuspendLayout()
        CType(Me.WarningIconPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CloudPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TopPanel.SuspendLayout()
        Me.BottomPanel.SuspendLayout()
        CType(Me.CompanyPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CenterPanel
        '
        Me.CenterPanel.Controls.Add(Me.MessagePanel)
        Me.CenterPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CenterPanel.Location = New System.Drawing.Point(0, 200)
        Me.CenterPanel.Name = "pnlCenter"
        Me.CenterPanel.Size = New System.Drawing.Size(800, 275)
        Me.CenterPanel.TabIndex = 51
        '
        'TopPanel
        '
        Me.TopPanel.Controls.Add(Me.AppNameAndVersionLabel)
        Me.TopPanel.Controls.Add(Me.CloudPictureBox)
        Me.TopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.TopPanel.Location = New System.Drawing.Point(0, 0)
        Me.TopPanel.Name = "pnlTop"
        Me.TopPanel.Size = New System.Drawing.Size(800, 200)
        Me.TopPanel.TabIndex = 52
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CloseButton.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CloseButton.Location = New System.Drawing.Point(94, 178)
        Me.CloseButton.Name = "btnClose"
        Me.CloseButton.Size = New System.Drawing.Size(144, 26)
        Me.CloseButton.TabIndex = 43
        Me.CloseButton.Text = "Close and Exit"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'CloudPictureBox
        '
        Me.CloudPictureBox.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.CloudPictureBox.Image = CType(My.Resources.CloudLogo, System.Drawing.Image)
        Me.CloudPictureBox.Location = New System.Drawing.Point(347, 86)
        Me.CloudPictureBox.Name = "pbxCloud"
        Me.CloudPictureBox.Size = New System.Drawing.Size(106, 60)
        Me.CloudPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.CloudPictureBox.TabIndex = 53
        Me.CloudPictureBox.TabStop = False
        '
        'AppNameAndVersionLabel
        '
        Me.AppNameAndVersionLabel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.AppNameAndVersionLabel.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AppNameAndVersionLabel.Location = New System.Drawing.Point(0, 156)
        Me.AppNameAndVersionLabel.Name = "lblAppNameAndVer"
        Me.AppNameAndVersionLabel.Size = New System.Drawing.Size(800, 42)
        Me.AppNameAndVersionLabel.TabIndex = 54
        Me.AppNameAndVersionLabel.Text = "DICOM Telehealth SCP"
        Me.AppNameAndVersionLabel.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'MessageLabel
        '
        Me.MessageLabel.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MessageLabel.Location = New System.Drawing.Point(5, 42)
        Me.MessageLabel.Name = "lblMessage"
        Me.MessageLabel.Size = New System.Drawing.Size(322, 54)
        Me.MessageLabel.TabIndex = 1
        Me.MessageLabel.Text = "The version of the Windows OS used does not meet the required specification."
        Me.MessageLabel.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'TitleLabel
        '
        Me.TitleLabel.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TitleLabel.Location = New System.Drawing.Point(5, 12)
        Me.TitleLabel.Name = "lblTitle"
        Me.TitleLabel.Size = New System.Drawing.Size(322, 22)
        Me.TitleLabel.TabIndex = 0
        Me.TitleLabel.Text = "Incorrect Windows Version"
        Me.TitleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'VersionLabel
        '
        Me.VersionLabel.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.VersionLabel.ForeColor = System.Drawing.Color.FromArgb(192, 0, 0)
        Me.VersionLabel.Location = New System.Drawing.Point(5, 154)
        Me.VersionLabel.Name = "lblVersion"
        Me.VersionLabel.Size = New System.Drawing.Size(322, 20)
        Me.VersionLabel.TabIndex = 2
        Me.VersionLabel.Text = "Version: Windows 10"
        Me.VersionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'WarningIconPictureBox
        '
        Me.WarningIconPictureBox.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.WarningIconPictureBox.Location = New System.Drawing.Point(140, 100)
        Me.WarningIconPictureBox.Name = "pbxWarningIcon"
        Me.WarningIconPictureBox.Size = New System.Drawing.Size(52, 52)
        Me.WarningIconPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.WarningIconPictureBox.TabIndex = 44
        Me.WarningIconPictureBox.TabStop = False
        '
        'MessagePanel
        '
        Me.MessagePanel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.MessagePanel.BackColor = System.Drawing.Color.Silver
        Me.MessagePanel.Controls.Add(Me.CloseButton)
        Me.MessagePanel.Controls.Add(Me.WarningIconPictureBox)
        Me.MessagePanel.Controls.Add(Me.VersionLabel)
        Me.MessagePanel.Controls.Add(Me.MessageLabel)
        Me.MessagePanel.Controls.Add(Me.TitleLabel)
        Me.MessagePanel.Location = New System.Drawing.Point(234, 27)
        Me.MessagePanel.Name = "pnlMessage"
        Me.MessagePanel.Size = New System.Drawing.Size(332, 221)
        Me.MessagePanel.TabIndex = 51
        '
        'BottomPanel
        '
        Me.BottomPanel.Controls.Add(Me.CopyrightLabel)
        Me.BottomPanel.Controls.Add(Me.CompanyPictureBox)
        Me.BottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.BottomPanel.Location = New System.Drawing.Point(0, 475)
        Me.BottomPanel.Name = "pnlBottom"
        Me.BottomPanel.Size = New System.Drawing.Size(800, 125)
        Me.BottomPanel.TabIndex = 53
        '
        'CopyrightLabel
        '
        Me.CopyrightLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CopyrightLabel.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CopyrightLabel.Location = New System.Drawing.Point(2, 87)
        Me.CopyrightLabel.Name = "lblCopyright"
        Me.CopyrightLabel.Size = New System.Drawing.Size(797, 25)
        Me.CopyrightLabel.TabIndex = 55
        Me.CopyrightLabel.Text = "Copyright © 2021, Example Software LLC"
        Me.CopyrightLabel.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'CompanyPictureBox
        '
        Me.CompanyPictureBox.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CompanyPictureBox.Image = CType(My.Resources.CompanyLogo, System.Drawing.Image)
        Me.CompanyPictureBox.Location = New System.Drawing.Point(318, 24)
        Me.CompanyPictureBox.Name = "pbxCompany"
        Me.CompanyPictureBox.Size = New System.Drawing.Size(164, 55)
        Me.CompanyPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.CompanyPictureBox.TabIndex = 52
        Me.CompanyPictureBox.TabStop = False
        '
        'frmWindowsVersionDialogClass
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.Color.Silver
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.Controls.Add(Me.CenterPanel)
        Me.Controls.Add(Me.BottomPanel)
        Me.Controls.Add(Me.TopPanel)
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmWindowsVersionDialogClass"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Incorrect Version Detected"
        Me.TopMost = True
        Me.CenterPanel.ResumeLayout(False)
        Me.MessagePanel.ResumeLayout(False)
        CType(Me.WarningIconPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CloudPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TopPanel.ResumeLayout(False)
        Me.BottomPanel.ResumeLayout(False)
        CType(Me.CompanyPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CenterPanel As Panel
    Friend WithEvents CloudPictureBox As PictureBox
    Friend WithEvents CompanyPictureBox As PictureBox
    Friend WithEvents AppNameAndVersionLabel As Label
    Friend WithEvents MessagePanel As Panel
    Friend WithEvents TitleLabel As Label
    Friend WithEvents MessageLabel As Label
    Friend WithEvents VersionLabel As Label
    Friend WithEvents WarningIconPictureBox As PictureBox
    Friend WithEvents CloseButton As Button
    Friend WithEvents TopPanel As Panel
    Friend WithEvents BottomPanel As Panel
    Friend WithEvents CopyrightLabel As Label
End Class
End Namespace
