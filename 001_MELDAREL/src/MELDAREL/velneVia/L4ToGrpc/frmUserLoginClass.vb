Namespace MELDAREL.velneVia.L4ToGrpc
''' <summary>
''' Borderless sign-in form. It only hands the typed e-mail and password to the caller through
''' UserLogin. Saving the e-mail for the next launch is left to the caller through SaveLastEmail.
''' </summary>
Public Class frmUserLoginClass

    ' Define the registry key where the last email is stored.
    Private Const keyPath As String = "Software\AlbeLia\EvacCloudConnect"
    ''' <summary>
    ''' The read and the write both use this key and value name. Renaming either one loses the
    ''' stored e-mail for existing users.
    ''' </summary>
    Private Const valueName As String = "LastUserEmail"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="frmUserLoginClass"/> class.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


#Region "Events"


    ''' <summary>
    ''' Event raised when the user requests to log in with the entered credentials.
    ''' </summary>
    ''' <param name="userEmail">The user email.</param>
    ''' <param name="userPass">The user password</param>
    Public Event UserLogin(userEmail As String, userPass As String)
#End Region


#Region "Control Event Handlers"

    'Form, Controls and Object Event handlers

    ''' <summary>
    ''' Handles the Load event of the Form object.
    ''' Initialize the form data at startup
    ''' </summary>
    ''' <param name="sender">Contains a reference to the control/object that raised the event.</param>
    ''' <param name="e">Event data.</param>
    Private Sub Form_Load(sender As Object, e As EventArgs) Handles Me.Load
        'Set the initial load settings
        LoadSavedCredentials()
        'Set the enable or not to the login button
        pEnableLoginButton()

    End Sub

    ''' <summary>
    ''' Handles the Click event of the LogIn Button control.
    ''' Dispatch the event to the caller of the form of the Log in action
    ''' </summary>
    ''' <param name="sender">Contains a reference to the control/object that raised the event.</param>
    ''' <param name="e">Event data.</param>
    Private Sub btnUserLogIn_Click(sender As Object, e As EventArgs) Handles btnUserLogIn.Click
        ' RaiseEvent is synchronous, so the button stays disabled until every UserLogin handler
        ' returns. While it is disabled, the Enter check in KeyUp also ignores the key, so a
        ' second login cannot start. An exception from a handler still re-enables the button, then
        ' propagates.
        Try
            'Disable the login button to avoid miss click repetitions
            btnUserLogIn.Enabled = False
            'Execute events before login 
            '(Made in this way to avoid change the user interface state before any pending action)
            Application.DoEvents()

            'Raise the loging action to the caller
            RaiseEvent UserLogin(tbxUserEmail.Text, tbxUserPass.Text)

        Finally
            'Always enable the login button at the end.
            btnUserLogIn.Enabled = True

        End Try
    End Sub

    ''' <summary>
    ''' Handles the KeyUp event of the form and of both text boxes.
    ''' </summary>
    ''' <param name="sender">Contains a reference to the control/object that raised the event.</param>
    ''' <param name="e">The <see cref="KeyEventArgs"/> instance containing the event data.</param>
    Private Sub Form_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp, tbxUserEmail.KeyUp, tbxUserPass.KeyUp

        ' Check if the pressed key is ENTER.
        If e.KeyValue = Keys.Enter AndAlso btnUserLogIn.Enabled Then

            ' Perform the same action as if the login button was clicked.
            btnUserLogIn_Click(btnUserLogIn, New EventArgs())

            ' Enter key press was handled by the login button
            e.SuppressKeyPress = True
            e.Handled = True

        End If

    End Sub

    ''' <summary>
    ''' Handles the KeyPress event of the form.
    ''' </summary>
    ''' <param name="sender">Contains a reference to the control/object that raised the event.</param>
    ''' <param name="e">The <see cref="KeyPressEventArgs"/> instance containing the event data.</param>
    Private Sub Form_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress

        ' Check if the pressed key is ENTER or ESC, in that case, handle the 
        ' event here to avoid a glitch on compute.
        If e.KeyChar = ChrW(Keys.Enter) OrElse e.KeyChar = ChrW(Keys.Escape) Then
            ' Enter or Esc key press was handled by this code.
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' Initializes the user email and password text boxes.
    ''' </summary>
    Friend Sub LoadSavedCredentials()
        ' Get the last email used from the registry
        Dim lastEmail As String = GetLastUserEmail()

        ' If an email is found, pre-populate the text box
        If Not String.IsNullOrWhiteSpace(lastEmail) Then
            ' A stored value that is only whitespace counts as absent. Setting Text fires
            ' TextChanged, and the password is always cleared, so the button stays disabled after
            ' load.
            tbxUserEmail.Text = lastEmail
        Else
            ' If no email is found, leave the text box empty
            tbxUserEmail.Text = String.Empty
        End If

        'Initialize the password without an initial value
        tbxUserPass.Text = String.Empty

    End Sub

    ''' <summary>
    ''' Retrieves the last user email from the registry if it exists.
    ''' </summary>
    ''' <returns>The last user email as a <see cref="String"/>, or an empty string if not found.</returns>
    Private Function GetLastUserEmail() As String
        ' Attempt to open the registry key
        Try
            ' Opened read-only. A missing key gives Nothing rather than being created, so reading
            ' never writes to the registry.
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath, False)
                If key IsNot Nothing Then
                    ' String.Empty is returned when the value name is missing. A value of another
                    ' registry kind is converted with ToString.
                    Dim value = key.GetValue(valueName, String.Empty)
                    If value IsNot Nothing Then
                        Return value.ToString()
                    End If
                End If
            End Using
        Catch ex As Exception
        End Try

        ' Any failure, such as denied access, ends here the same way as a first launch, so the
        ' form still opens with an empty field.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Saves the last user email to the registry for pre-populating the input on next launch.
    ''' </summary>
    ''' <param name="email">The email address to save.</param>
    Friend Sub SaveLastEmail(email As String)
        ' Attempt to write to the registry
        Try
            ' Creates the key if it is missing, otherwise opens it writable.
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(keyPath, True)
                If key IsNot Nothing Then
                    ' Stored as a plain string. A Nothing e-mail makes SetValue throw, which the
                    ' Catch absorbs, so nothing is saved.
                    key.SetValue(valueName, email, Microsoft.Win32.RegistryValueKind.String)
                End If
            End Using
        Catch ex As Exception
            ' Ignore the failure to save the registry value
        End Try
    End Sub

    ''' <summary>
    ''' Handles the Paint event of the pnlLoginTop control.
    ''' </summary>
    ''' <param name="sender">Contains a reference to the control/object that raised the event.</param>
    ''' <param name="e">The <see cref="PaintEventArgs"/> instance containing the event data.</param>
    Private Sub pnlLoginTop_Paint(sender As Object, e As PaintEventArgs) Handles pnlLoginTop.Paint

    End Sub


#End Region


#Region "Setters and Getters"


    ''' <summary>
    ''' Handles the enable or disable of the login button
    ''' </summary>
    Private Sub pEnableLoginButton()
        ' Check if the two input boxes have text and enable the Push button
        btnUserLogIn.Enabled = Not String.IsNullOrWhiteSpace(tbxUserEmail.Text) AndAlso Not String.IsNullOrWhiteSpace(tbxUserPass.Text)
    End Sub


    ''' <summary>
    ''' Handles the text changed event on tbxPass field.
    ''' </summary>
    ''' <param name="sender">Contains a reference to the control/object that raised the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub tbxPass_TextChanged(sender As Object, e As EventArgs) Handles tbxUserPass.TextChanged
        ' Enable/Disable LogIn button
        pEnableLoginButton()
    End Sub

    ''' <summary>
    ''' Handles the text changed event on tbxUser field.
    ''' </summary>
    ''' <param name="sender">Contains a reference to the control/object that raised the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub tbxUser_TextChanged(sender As Object, e As EventArgs) Handles tbxUserEmail.TextChanged
        ' Enable/Disable LogIn button
        pEnableLoginButton()
    End Sub
#End Region

#Region "tbxUserEmail Box problem"
    'The keypress event helps to fix this error
    'The cursor disapears on reset button click
    'https://stackoverflow.com/questions/46179917/problems-with-textbox-and-keypress-event-and-setfocus
    Private Sub tbxUser_KeyPress(sender As Object, e As KeyPressEventArgs) Handles tbxUserEmail.KeyPress

        ' Carriage return is the Enter character. Login is triggered from KeyUp, so the box only
        ' has to swallow the character here.
        If e.KeyChar = vbCr Then 'Chr(13)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Same handling for the password box, so Enter behaves alike in both fields.
    ''' </summary>
    Private Sub tbxPass_KeyPress(sender As Object, e As KeyPressEventArgs) Handles tbxUserPass.KeyPress
        If e.KeyChar = vbCr Then 'Chr(13)
            e.Handled = True
        End If
    End Sub
#End Region

End Class
End Namespace
