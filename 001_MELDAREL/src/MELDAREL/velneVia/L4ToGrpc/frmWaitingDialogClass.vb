Namespace MELDAREL.velneVia.L4ToGrpc
Public Class frmWaitingDialogClass

#Region "constructor"
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region


#Region "public methods"

    ''' <summary>
    ''' Uses the non-modal Show, so this returns at once and always returns OK. The caller must
    ''' close the dialog itself.
    ''' </summary>
    Public Overloads Function ShowDialog(txtMessage As String) As DialogResult
        Me.SuspendLayout()

        'Set the message text
        Me.lblWaitingText.Text = txtMessage

        'Call the base to show the Form 
        MyBase.Show()

        're center the form
        pCenterForm()

        'Back the control redraw
        Me.ResumeLayout()

        Return System.Windows.Forms.DialogResult.OK
    End Function

    Public Sub pCenterForm()
        Try
            ' Get the parent's size
            Dim parentSize As Size = Me.Parent.Size

            ' Calculate the child's new location
            Dim locationX As Double = (parentSize.Width / 2) - (Me.Width / 2)
            ' Example: an 800x600 parent and this 300x150 dialog give a location of (250, 225).
            Dim locationY As Double = (parentSize.Height / 2) - (Me.Height / 2)

            ' Set the child's location
            Me.Location = New Point(locationX, locationY)

        Catch ex As Exception

        End Try

    End Sub


#End Region

End Class
End Namespace
