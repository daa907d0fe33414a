' Fills a warning form about an unsupported Windows version from the caller's texts and shows it
' modally; the close button dismisses it.
Namespace MELDAREL.velneVia.L4ToGrpc
Public Class frmWindowsVersionDialogClass
    Public Overloads Sub ShowDialog(detectedVersion As String, appNameAndVersion As String, copyright As String, isServer As Boolean)

        ' Layout is suspended while all labels and the icon change, so it recalculates once at
        ' ResumeLayout.
        Me.SuspendLayout()
        AppNameAndVersionLabel.Text = appNameAndVersion
        CopyrightLabel.Text = copyright
        VersionLabel.Text = "Detected " + detectedVersion
        WarningIconPictureBox.Image = System.Drawing.SystemIcons.Error.ToBitmap()
        ' isServer picks between two fixed title and message pairs.
        If isServer Then
            TitleLabel.Text = "Incorrect Operating System"
            MessageLabel.Text = "Windows 10 or higher required."
        Else
            TitleLabel.Text = "Incorrect Windows Version"
            MessageLabel.Text = "The version of the Windows OS used does not meet the required specification."
        End If

        Me.ResumeLayout()
        ' Blocks until the form closes; the dialog result is discarded.
        MyBase.ShowDialog()

    End Sub


    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles CloseButton.Click
        Me.Close()
    End Sub

    Private Sub frmWindowsVersionDialogClass_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub
End Class
End Namespace
