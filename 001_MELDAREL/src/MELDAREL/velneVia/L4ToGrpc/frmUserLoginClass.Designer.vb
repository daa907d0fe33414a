Namespace MELDAREL.velneVia.L4ToGrpc
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUserLoginClass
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
        Me.pnlLoginCenter = New System.Windows.Forms.Panel()
        Me.gbxUserCredentials = New System.Windows.Forms.GroupBox()
        Me.btnUserLogIn = New System.Windows.Forms.Button()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.tbxUserEmail = New System.Windows.Forms.TextBox()
        Me.tbxUserPass = New System.Windows.Forms.TextBox()
        Me.lblPass = New System.Windows.Forms.Label()
        Me.lblAppNameAndVer = New System.Windows.Forms.Label()
        Me.pbxCompany = New System.Windows.Forms.PictureBox()
        Me.pbxCloud = New System.Windows.Forms.PictureBox()
        Me.pnlLoginTop = New System.Windows.Forms.Panel()
        Me.pnlLoginBottom = New System.Windows.Forms.Panel()
        Me.lblCopyright = New System.Windows.Forms.Label()
        Me.pnlLoginCenter.SuspendLayout()
        Me.gbxUserCredentials.SuspendLayout()
        CType(Me.pbxCompany, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbxCloud, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlLoginTop.SuspendLayout()
        Me.pnlLoginBottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlLoginCenter
        '
        Me.pnlLoginCenter.Controls.Add(Me.gbxUserCredentials)
        Me.pnlLoginCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlLoginCenter.Location = New System.Drawing.Point(0, 200)
        Me.pnlLoginCenter.Name = Global.Localization.StringTable.GetText331()
        Me.pnlLoginCenter.Size = New System.Drawing.Size(800, 275)
        Me.pnlLoginCenter.TabIndex = 51
        '
        'gbxUserCredentials
        '
        Me.gbxUserCredentials.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.gbxUserCredentials.BackColor = System.Drawing.Color.Silver
        Me.gbxUserCredentials.Controls.Add(Me.btnUserLogIn)
        Me.gbxUserCredentials.Controls.Add(Me.lblUser)
        Me.gbxUserCredentials.Controls.Add(Me.tbxUserEmail)
        Me.gbxUserCredentials.Controls.Add(Me.tbxUserPass)
        Me.gbxUserCredentials.Controls.Add(Me.lblPass)
        Me.gbxUserCredentials.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.gbxUserCredentials.Font = New System.Drawing.Font(Global.Localization.StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbxUserCredentials.Location = New System.Drawing.Point(264, 27)
        Me.gbxUserCredentials.Name = Global.Localization.StringTable.GetText332()
        Me.gbxUserCredentials.Size = New System.Drawing.Size(272, 221)
        Me.gbxUserCredentials.TabIndex = 51
        Me.gbxUserCredentials.TabStop = False
        Me.gbxUserCredentials.Text = Global.Localization.StringTable.GetText333()
        '
        'btnUserLogIn
        '
        Me.btnUserLogIn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnUserLogIn.Font = New System.Drawing.Font(Global.Localization.StringTable.GetText53(), 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUserLogIn.Location = New System.Drawing.Point(64, 159)
        Me.btnUserLogIn.Name = Global.Localization.StringTable.GetText334()
        Me.btnUserLogIn.Size = New System.Drawing.Size(144, 26)
        Me.btnUserLogIn.TabIndex = 43
        Me.btnUserLogIn.Text = Global.Localization.StringTable.GetText335()
        Me.btnUserLogIn.UseVisualStyleBackColor = True
        '
        'lblUser
        '
        Me.lblUser.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(118, 35)
        Me.lblUser.Name = Global.Localization.StringTable.GetText139()
        Me.lblUser.Size = New System.Drawing.Size(37, 13)
        Me.lblUser.TabIndex = 17
        Me.lblUser.Text = Global.Localization.StringTable.GetText336()
        '
        'tbxUserEmail
        '
        Me.tbxUserEmail.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.tbxUserEmail.Font = New System.Drawing.Font(Global.Localization.StringTable.GetText53(), 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbxUserEmail.Location = New System.Drawing.Point(36, 51)
        Me.tbxUserEmail.Name = Global.Localization.StringTable.GetText337()
        Me.tbxUserEmail.Size = New System.Drawing.Size(200, 23)
        Me.tbxUserEmail.TabIndex = 15
        Me.tbxUserEmail.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'tbxUserPass
        '
        Me.tbxUserPass.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.tbxUserPass.Font = New System.Drawing.Font(Global.Localization.StringTable.GetText53(), 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbxUserPass.Location = New System.Drawing.Point(36, 105)
        Me.tbxUserPass.Name = Global.Localization.StringTable.GetText338()
        Me.tbxUserPass.PasswordChar = "*"c
        Me.tbxUserPass.Size = New System.Drawing.Size(200, 23)
        Me.tbxUserPass.TabIndex = 16
        Me.tbxUserPass.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblPass
        '
        Me.lblPass.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblPass.AutoSize = True
        Me.lblPass.Location = New System.Drawing.Point(106, 89)
        Me.lblPass.Name = Global.Localization.StringTable.GetText339()
        Me.lblPass.Size = New System.Drawing.Size(61, 13)
        Me.lblPass.TabIndex = 18
        Me.lblPass.Text = Global.Localization.StringTable.GetText340()
        '
        'lblAppNameAndVer
        '
        Me.lblAppNameAndVer.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.lblAppNameAndVer.Font = New System.Drawing.Font(Global.Localization.StringTable.GetText53(), 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAppNameAndVer.Location = New System.Drawing.Point(0, 156)
        Me.lblAppNameAndVer.Name = Global.Localization.StringTable.GetText341()
        Me.lblAppNameAndVer.Size = New System.Drawing.Size(800, 42)
        Me.lblAppNameAndVer.TabIndex = 54
        Me.lblAppNameAndVer.Text = Global.Localization.StringTable.GetText342()
        Me.lblAppNameAndVer.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pbxCompany
        '
        Me.pbxCompany.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.pbxCompany.Image = Global.My.Resources.CompanyLogo
        Me.pbxCompany.Location = New System.Drawing.Point(318, 24)
        Me.pbxCompany.Name = Global.Localization.StringTable.GetText343()
        Me.pbxCompany.Size = New System.Drawing.Size(164, 55)
        Me.pbxCompany.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbxCompany.TabIndex = 52
        Me.pbxCompany.TabStop = False
        '
        'pbxCloud
        '
        Me.pbxCloud.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.pbxCloud.Image = Global.My.Resources.CloudLogo
        Me.pbxCloud.Location = New System.Drawing.Point(347, 86)
        Me.pbxCloud.Name = Global.Localization.StringTable.GetText344()
        Me.pbxCloud.Size = New System.Drawing.Size(106, 60)
        Me.pbxCloud.TabIndex = 53
        Me.pbxCloud.TabStop = False
        '
        'pnlLoginTop
        '
        Me.pnlLoginTop.Controls.Add(Me.lblAppNameAndVer)
        Me.pnlLoginTop.Controls.Add(Me.pbxCloud)
        Me.pnlLoginTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlLoginTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlLoginTop.Name = Global.Localization.StringTable.GetText345()
        Me.pnlLoginTop.Size = New System.Drawing.Size(800, 200)
        Me.pnlLoginTop.TabIndex = 52
        '
        'pnlLoginBottom
        '
        Me.pnlLoginBottom.Controls.Add(Me.lblCopyright)
        Me.pnlLoginBottom.Controls.Add(Me.pbxCompany)
        Me.pnlLoginBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlLoginBottom.Location = New System.Drawing.Point(0, 475)
        Me.pnlLoginBottom.Name = Global.Localization.StringTable.GetText346()
        Me.pnlLoginBottom.Size = New System.Drawing.Size(800, 125)
        Me.pnlLoginBottom.TabIndex = 53
        '
        'lblCopyright
        '
        Me.lblCopyright.Anchor = System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.lblCopyright.Font = New System.Drawing.Font(Global.Localization.StringTable.GetText53(), 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCopyright.Location = New System.Drawing.Point(2, 87)
        Me.lblCopyright.Name = Global.Localization.StringTable.GetText347()
        Me.lblCopyright.Size = New System.Drawing.Size(797, 25)
        Me.lblCopyright.TabIndex = 55
        Me.lblCopyright.Text = Global.Localization.StringTable.GetText348()
        Me.lblCopyright.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'frmUserLoginClass
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.Color.Silver
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.Controls.Add(Me.pnlLoginCenter)
        Me.Controls.Add(Me.pnlLoginBottom)
        Me.Controls.Add(Me.pnlLoginTop)
        Me.Font = New System.Drawing.Font(Global.Localization.StringTable.GetText53(), 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = Global.Localization.StringTable.GetText349()
        Me.Text = Global.Localization.StringTable.GetText350()
        Me.pnlLoginCenter.ResumeLayout(False)
        Me.gbxUserCredentials.ResumeLayout(False)
        Me.gbxUserCredentials.PerformLayout()
        CType(Me.pbxCompany, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbxCloud, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlLoginTop.ResumeLayout(False)
        Me.pnlLoginBottom.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlLoginCenter As Panel
    Friend WithEvents pbxCompany As PictureBox
    Friend WithEvents pbxCloud As PictureBox
    Friend WithEvents gbxUserCredentials As GroupBox
    Friend WithEvents btnUserLogIn As Button
    Friend WithEvents lblUser As Label
    Friend WithEvents tbxUserEmail As TextBox
    Friend WithEvents tbxUserPass As TextBox
    Friend WithEvents lblPass As Label
    Friend WithEvents lblAppNameAndVer As Label
    Friend WithEvents pnlLoginTop As Panel
    Friend WithEvents pnlLoginBottom As Panel
    Friend WithEvents lblCopyright As Label
End Class
End Namespace
