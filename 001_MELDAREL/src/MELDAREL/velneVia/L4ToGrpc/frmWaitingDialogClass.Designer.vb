Namespace MELDAREL.velneVia.L4ToGrpc
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmWaitingDialogClass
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
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblWaitingText = New System.Windows.Forms.Label()
        Me.pbxDialogType = New System.Windows.Forms.PictureBox()
        Me.Panel1.SuspendLayout()
        CType(Me.pbxDialogType, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.lblWaitingText)
        Me.Panel1.Controls.Add(Me.pbxDialogType)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "pnlMain"
        Me.Panel1.Size = New System.Drawing.Size(300, 150)
        Me.Panel1.TabIndex = 0
        '
        'lblWaitingText
        '
        Me.lblWaitingText.AutoEllipsis = True
        Me.lblWaitingText.Location = New System.Drawing.Point(11, 23)
        Me.lblWaitingText.Name = "lblWaitingText"
        Me.lblWaitingText.Size = New System.Drawing.Size(276, 48)
        Me.lblWaitingText.TabIndex = 3
        Me.lblWaitingText.Text = "Waiting for......."
        Me.lblWaitingText.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pbxDialogType
        '
        Me.pbxDialogType.Image = Global.My.Resources.Waiting
        Me.pbxDialogType.Location = New System.Drawing.Point(124, 74)
        Me.pbxDialogType.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.pbxDialogType.Name = "pbxDialogType"
        Me.pbxDialogType.Size = New System.Drawing.Size(50, 50)
        Me.pbxDialogType.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbxDialogType.TabIndex = 2
        Me.pbxDialogType.TabStop = False
        '
        'frmWaitingDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(300, 150)
        Me.Controls.Add(Me.Panel1)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmWaitingDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmWaitingDialog"
        Me.TopMost = True
        Me.Panel1.ResumeLayout(False)
        CType(Me.pbxDialogType, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Panel1 As Panel
    Friend WithEvents pbxDialogType As PictureBox
    Friend WithEvents lblWaitingText As Label
End Class
End Namespace
