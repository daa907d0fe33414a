' Shows a modal message dialog built at run time from a WinForms Form and returns the user's
' choice as a CustomMessageBoxResult. ShowCustomMessageBox does the main work: it sizes the form
' from the measured text and looks for an icon in three places (embedded resources, then files
' under the startup folder, then the first open form). It then lays out the panels and labels and
' calls AddButtonsToPanel and SetupFormForKeyboardNavigation for the buttons and key handlers. A
' click stores its answer in a captured local, while keys and the close box only set the form's
' DialogResult, which ConvertToCustomResult maps after ShowDialog returns. If building or showing
' throws, the standard MessageBox is shown instead, with the enums converted to their framework
' counterparts.
Imports System.IO
Imports Localization

Namespace MELDAREL.velneVia.L4ToGrpc
Public Module CustomMessageBox

    ''' <summary>
    ''' Picks both the colour from GetIconColor and the symbol text from GetIconSymbol, and maps to
    ''' a MessageBoxIcon only in the fallback path.
    ''' </summary>
    Public Enum CustomMessageBoxIcon
        None
        Information
        Warning
        [Error]
        Question
    End Enum

    ''' <summary>
    ''' Each value decides which buttons AddButtonsToPanel creates and which Enter and Escape
    ''' handlers SetupFormForKeyboardNavigation attaches.
    ''' </summary>
    Public Enum CustomMessageBoxButtons
        OK
        YesNo
        OKCancel
        AbortRetryIgnore
        RetryCancel
    End Enum

    ''' <summary>
    ''' Each button and key produces one of these values. None comes back only when
    ''' ConvertToCustomResult meets a DialogResult outside its list.
    ''' </summary>
    Public Enum CustomMessageBoxResult
        None
        OK
        Cancel
        Abort
        Retry
        Ignore
        Yes
        No
    End Enum

    ''' <summary>
    ''' Cast to an integer and used as an index into the buttons in the order AddButtonsToPanel
    ''' added them, not in their left-to-right order on screen.
    ''' </summary>
    Public Enum CustomMessageBoxDefaultButton
        Button1
        Button2
        Button3
    End Enum

    ''' <summary>
    ''' Blocks until the dialog closes. parentForm only chooses the owner passed to ShowDialog,
    ''' which CenterParent centres on; with Nothing the dialog is shown without an owner.
    ''' </summary>
    Public Function ShowCustomMessageBox(text As String, caption As String, buttons As CustomMessageBoxButtons, icon As CustomMessageBoxIcon, Optional parentForm As Form = Nothing, Optional defaultButton As CustomMessageBoxDefaultButton = CustomMessageBoxDefaultButton.Button1) As CustomMessageBoxResult
        ' Any exception that escapes this block drops to the plain MessageBox in the Catch below,
        ' including one thrown while the custom dialog is showing.
        Try
            ' Calculate dynamic text area height based on the form width
            Dim formWidth As Integer = 450
            ' The same 330 pixel width (450 - 120) is used to measure the text and to size
            ' textLabel, so the wrapping measured here matches the label as drawn.
            Dim availableContentWidth As Integer = formWidth - 120
            ' Shared by the measurement and by textLabel, so it must stay alive until the form is
            ' disposed; it is released in the cleanup block.
            Dim textFont As New Font(StringTable.GetText60(), 9)
            ' An unbounded height means only the width limits the measurement, so the returned
            ' height is the full wrapped height of the text.
            Dim measureSize As New Size(availableContentWidth, Integer.MaxValue)
            ' WordBreak with TextBoxControl measures the way a multiline label wraps. For example,
            ' three wrapped lines give a height of roughly three line heights.
            Dim textSize As Size = TextRenderer.MeasureText(text, textFont, measureSize,
                                                           TextFormatFlags.WordBreak Or TextFormatFlags.TextBoxControl)

            ' The floor of 32 matches the icon label's height, so a one-line message still lines
            ' up with the symbol. This uncapped value is also the one tested later to turn on
            ' scrolling.
            Dim dynamicTextPanelHeight As Integer = Math.Max(32, textSize.Height + 4)  ' Add small padding

            ' Cap the text area height to prevent overly tall messageboxes
            Dim textAreaHeight As Integer = Math.Min(dynamicTextPanelHeight, 320)

            ' Adds a 40 pixel top gap, the text area (at least 32), the 15 pixel content padding,
            ' the 50 pixel button panel and 25 more. For example, a text height of 100 gives 104,
            ' then 40+104+15+50+25 = 234, so the form is 234 high. A text height of 10 gives 162,
            ' which is then raised to 200.
            Dim totalHeight As Integer = 40 + Math.Max(32, textAreaHeight) + 15 + 50 + 25 ' Extra bottom padding

            ' Minimum and maximum height limits
            Dim formHeight As Integer = Math.Min(Math.Max(200, totalHeight), 500)

            ' Create a more visually appealing custom messagebox
            Dim customMsgBox As New Form() With {
                .Text = caption,
                .Size = New Size(formWidth, formHeight),
                .StartPosition = FormStartPosition.CenterParent,
                .FormBorderStyle = FormBorderStyle.FixedDialog,
                .MaximizeBox = False,
                .MinimizeBox = False,
                .ShowInTaskbar = False,
                .TopMost = True
            }

            ' Set icon for the message box to match main app
            Try
                ' Debug: List all embedded resources
                DebugEmbeddedResources()

                ' Try multiple methods for loading the icon
                Dim iconLoaded = False

                ' Method 1: From embedded resource
                Dim assembly = System.Reflection.Assembly.GetExecutingAssembly()
                ' Tried in array order; the first name that yields a stream wins and ends the
                ' loop.
                Dim resourceNames = {StringTable.GetText61(), StringTable.GetText62(), StringTable.GetText63(), StringTable.GetText64(), StringTable.GetText65()}

                ' The per-name Try lets a malformed resource fall through to the next name instead
                ' of leaving the icon step.
                For Each resourceName In resourceNames
                    Try
                        ' Using closes each stream, whether or not it was used for the icon.
                        Using stream = assembly.GetManifestResourceStream(resourceName)
                            ' GetManifestResourceStream returns Nothing for a name that is not in
                            ' the assembly, which is the normal miss case here.
                            If stream IsNot Nothing Then
                                customMsgBox.Icon = New Icon(stream)
                                iconLoaded = True
                                Exit For
                            End If
                        End Using
                    Catch resEx As Exception
                        ' Try next resource name
                    End Try
                Next

                ' Method 2: From file system (comprehensive paths)
                If Not iconLoaded Then
                    ' Candidate paths under Application.StartupPath, checked in this order; only
                    ' the first existing file that loads as an Icon is used.
                    Dim possiblePaths = {
                        Path.Combine(Application.StartupPath, StringTable.GetText66(), StringTable.GetText65()),
                        Path.Combine(Application.StartupPath, StringTable.GetText65()),
                        Path.Combine(Application.StartupPath, StringTable.GetText67(), StringTable.GetText67(), StringTable.GetText66(), StringTable.GetText65()),
                        Path.Combine(Application.StartupPath, StringTable.GetText67(), StringTable.GetText66(), StringTable.GetText65())
                    }

                    ' A file that exists but fails to load throws inside the Try, so the loop
                    ' moves on to the next path.
                    For Each iconPath In possiblePaths
                        Try
                            ' The existence check skips missing files without raising an
                            ' exception.
                            If File.Exists(iconPath) Then
                                customMsgBox.Icon = New Icon(iconPath)
                                iconLoaded = True
                                Exit For
                            End If
                        Catch fileEx As Exception
                            ' Try next path
                        End Try
                    Next
                End If

                ' Method 3: Copy from main form if available
                If Not iconLoaded Then
                    ' Runs only when both earlier methods found nothing.
                    Try
                        ' AndAlso short-circuits, so OpenForms(0) is only indexed when at least
                        ' one form is open.
                        If Application.OpenForms.Count > 0 AndAlso Application.OpenForms(0).Icon IsNot Nothing Then
                            ' Shares the open form's Icon object rather than loading a new one.
                            ' The disposal check further down relies on this reference to leave
                            ' that icon alone.
                            customMsgBox.Icon = Application.OpenForms(0).Icon
                            iconLoaded = True
                        End If
                    Catch copyEx As Exception
                        ' Ignore icon copy errors
                    End Try
                End If

            Catch iconEx As Exception
                ' Ignore all icon loading errors to allow messagebox to show
            End Try

            ' Set background color
            customMsgBox.BackColor = Color.FromArgb(240, 240, 240)

            ' Create main panel to hold content
            Dim mainPanel As New Panel With {
                .Dock = DockStyle.Fill,
                .Padding = New Padding(25, 25, 25, 25)
            }
            ' mainPanel's 25 pixel padding on each side insets everything below it from the form
            ' edges.
            customMsgBox.Controls.Add(mainPanel)

            ' Create content panel for text
            Dim contentPanel As New Panel With {
                .Dock = DockStyle.Fill,
                .Padding = New Padding(0, 0, 0, 15)
            }
            ' Compares the uncapped height, so scrolling is enabled only when the text was cut to
            ' 320. For example, a measured height of 400 gives 404 and turns scrolling on.
            If dynamicTextPanelHeight > 320 Then
                contentPanel.AutoScroll = True  ' Only show scrollbar if content truly exceeds maximum
            End If
            ' Added before buttonPanel on purpose; see the note on the button panel.
            mainPanel.Controls.Add(contentPanel)

            ' Create bottom panel for buttons
            Dim buttonPanel As New Panel With {
                .Dock = DockStyle.Bottom,
                .Height = 50,
                .Padding = New Padding(0, 15, 0, 0)
            }
            ' Added after the Fill panel. WinForms docks from the last control in the collection
            ' back to the first, so the 50 pixel bottom strip is reserved before contentPanel
            ' fills what is left.
            mainPanel.Controls.Add(buttonPanel)

            ' Create icon label on the left
            Dim iconLabel As New Label With {
                .Size = New Size(32, 32),
                .Location = New Point(0, 15),
                .TextAlign = ContentAlignment.MiddleCenter,
                .Font = New Font(StringTable.GetText60(), 16, FontStyle.Bold),
                .ForeColor = GetIconColor(icon),
                .Text = GetIconSymbol(icon)
            }
            ' The icon sits at x 0 and the text at x 40, so the symbol takes the first 32 pixels
            ' with an 8 pixel gap.
            contentPanel.Controls.Add(iconLabel)

            ' Create label for text (textSize already calculated above)
            Dim textLabel As New Label With {
                .AutoSize = False,  ' Disable AutoSize to prevent scrollbars
                .Size = New Size(availableContentWidth, textAreaHeight),
                .Location = New Point(40, 15),
                .Text = text,
                .Font = textFont,
                .TextAlign = ContentAlignment.TopLeft,
                .AutoEllipsis = False,  ' Disable ellipsis
                .UseMnemonic = False  ' Disable mnemonic processing to prevent stray "&" from being interpreted as mnemonic
            }
            ' Set explicitly so the text stays black regardless of what the panels pass down.
            textLabel.ForeColor = Color.Black
            contentPanel.Controls.Add(textLabel)

            ' Create buttons based on the requested button type
            Dim buttonResults As New List(Of CustomMessageBoxResult)
            ' Kept parallel to buttonResults: index n in one list matches index n in the other, as
            ' AddButtonsToPanel fills them in step.
            Dim buttonControls As New List(Of Button)
            ' Fills both lists and places the buttons on buttonPanel; the lists come back empty
            ' for a value outside the enum.
            AddButtonsToPanel(buttonPanel, buttons, buttonResults, buttonControls)

            ' Add click handlers for the buttons
            Dim result As CustomMessageBoxResult = CustomMessageBoxResult.None
            ' Each button's handler is wired here from the matching entry in the two parallel
            ' lists.
            For n = 0 To buttonControls.Count - 1
                ' These locals are declared inside the loop body, so each lambda captures its own
                ' button result instead of a value shared by all the handlers.
                Dim btn As Button = buttonControls(n)
                Dim btnResult As CustomMessageBoxResult = buttonResults(n)
                ' Every handler writes to the same captured result local, which
                ' ShowCustomMessageBox reads after ShowDialog returns.
                AddHandler btn.Click, (
                    Sub(sender As Object, e As EventArgs)
                        ' A click stores its exact answer, which keeps the later DialogResult
                        ' conversion from running for this dialog.
                        result = btnResult
                        ' Setting DialogResult on a modal form ends ShowDialog. OK is only a
                        ' placeholder here, since result already holds the real answer.
                        customMsgBox.DialogResult = DialogResult.OK
                        customMsgBox.Close()
                    End Sub)
            Next

            ' Add keyboard navigation
            SetupFormForKeyboardNavigation(customMsgBox, buttons, buttonControls, buttonResults)

            ' Set default button if buttons exist
            If buttonControls.Count > 0 Then
                ' For example, with YesNo and Button1, index 0 is the No button, because No was
                ' added first; Button2 would pick Yes.
                Dim defaultButtonIndex As Integer = CInt(defaultButton)
                ' Guards against an index past the end of the list, such as Button3 with only two
                ' buttons; in that case ActiveControl is left unset.
                If defaultButtonIndex >= 0 AndAlso defaultButtonIndex < buttonControls.Count Then
                    ' Setting ActiveControl before the form is shown gives that button the initial
                    ' focus.
                    customMsgBox.ActiveControl = buttonControls(defaultButtonIndex)
                End If
            End If

            ' Track custom icon reference for proper disposal
            Dim customIconRef As Icon = Nothing
            ' Check if customMsgBox.Icon is the main form's icon (which is what we want to keep)
            If customMsgBox.Icon IsNot Nothing Then
                ' OrElse keeps OpenForms(0) from being read when no form is open. The reference
                ' check keeps an icon shared from the main form out of the disposal below.
                If Application.OpenForms.Count = 0 OrElse customMsgBox.Icon IsNot Application.OpenForms(0).Icon Then
                    customIconRef = customMsgBox.Icon
                End If
            End If

            ' With an owner, CenterParent centres the dialog on parentForm; otherwise ShowDialog
            ' picks the owner itself.
            If parentForm IsNot Nothing Then
                customMsgBox.ShowDialog(parentForm)
            Else
                customMsgBox.ShowDialog()
            End If
            ' Enter, Escape and the close box leave their answer in DialogResult alone.
            If result = CustomMessageBoxResult.None Then result = ConvertToCustomResult(customMsgBox.DialogResult, buttons)

            ' Cleanup resources only - do NOT dispose the main form's icon
            Try
                ' Only dispose the loaded icon, never the main form's icon
                If customIconRef IsNot Nothing Then
                    ' Releases only an icon this method loaded or the form's own default, never
                    ' one shared from an open form.
                    customIconRef.Dispose()
                End If

                ' Disposing the form also disposes its panels, labels and buttons. The labels'
                ' fonts are released on their own afterwards.
                customMsgBox.Dispose()
                ' The labels still reference these fonts, so they are disposed only after the
                ' form.
                textFont.Dispose()
                ' The bold symbol font was created inline in the iconLabel initializer, so its
                ' Font property is the only handle left for releasing it.
                iconLabel.Font.Dispose()
            Catch disposeEx As Exception
                ' Ignore disposal errors to prevent crashes
            End Try

            ' Reached however the dialog was closed: a click's answer, or the one the closing key
            ' or the window's close box left in DialogResult.
            Return result
        Catch ex As Exception
            ' Fallback to standard message box if something goes wrong
            Dim mbResult As DialogResult = MessageBox.Show(text, caption, ConvertToMessageBoxButtons(buttons), ConvertToMessageBoxIcon(icon))

            ' The fallback answer goes through the same mapping as keys and the close box, so
            ' callers get the same enum either way.
            Return ConvertToCustomResult(mbResult, buttons)
        End Try
    End Function

    ''' <summary>
    ''' Information and Question share the same blue. None, and any value outside the enum, get
    ''' grey.
    ''' </summary>
    Private Function GetIconColor(icon As CustomMessageBoxIcon) As Color
        Select Case icon
            Case CustomMessageBoxIcon.Information
                Return Color.FromArgb(0, 120, 215)     ' Blue
            Case CustomMessageBoxIcon.Warning
                Return Color.FromArgb(255, 140, 0)     ' Orange
            Case CustomMessageBoxIcon.Error
                Return Color.FromArgb(232, 17, 35)     ' Red
            Case CustomMessageBoxIcon.Question
                Return Color.FromArgb(0, 120, 215)     ' Blue
            Case Else
                Return Color.FromArgb(100, 100, 100)   ' Gray
        End Select
    End Function

    ''' <summary>
    ''' Lays buttons out from right to left, starting buttonRight pixels from the panel's left edge.
    ''' The rightmost button is added first, so index 0 in both lists is always the rightmost
    ''' button.
    ''' </summary>
    Private Sub AddButtonsToPanel(panel As Panel, buttonsType As CustomMessageBoxButtons, results As List(Of CustomMessageBoxResult), buttons As List(Of Button))
        ' Define button dimensions and spacing with DPI scaling
        Dim dpiFactor As Single = panel.DeviceDpi / 96.0F
        ' Sizes are given at 96 DPI and scaled. For example, at 144 DPI the factor is 1.5, giving
        ' a width of 120, a height of 45, a margin of 15 and a top of 22, since CInt rounds 22.5
        ' to the even value.
        Dim buttonWidth As Integer = CInt(80 * dpiFactor)
        Dim buttonHeight As Integer = CInt(30 * dpiFactor)
        Dim buttonMargin As Integer = CInt(10 * dpiFactor)
        Dim buttonTop As Integer = CInt(15 * dpiFactor)

        ' Account for existing margins
        Dim margin As Integer = CInt(25 * dpiFactor)
        ' Depends on panel.Width at the moment this runs, so every button position is computed
        ' from that width.
        Dim buttonRight As Integer = panel.Width - margin

        ' An enum value with no Case adds no buttons, leaving both lists empty; the caller then
        ' skips choosing a default button.
        Select Case buttonsType
            Case CustomMessageBoxButtons.OK
                Dim btnOK As New Button With {
                    .Text = StringTable.GetText73(),
                    .Size = New Size(buttonWidth, buttonHeight),
                    .Location = New Point(buttonRight - buttonWidth, buttonTop),
                    .UseVisualStyleBackColor = True
                }
                panel.Controls.Add(btnOK)
                results.Add(CustomMessageBoxResult.OK)
                buttons.Add(btnOK)

            ' Positions at 96 DPI: No at buttonRight-80, Yes at buttonRight-170, 10 pixels to its
            ' left.
            Case CustomMessageBoxButtons.YesNo
                Dim btnNo As New Button With {
                    .Text = StringTable.GetText74(),
                    .Size = New Size(buttonWidth, buttonHeight),
                    .Location = New Point(buttonRight - buttonWidth, buttonTop),
                    .UseVisualStyleBackColor = True
                }
                panel.Controls.Add(btnNo)
                results.Add(CustomMessageBoxResult.No)
                buttons.Add(btnNo)

                Dim btnYes As New Button With {
                    .Text = StringTable.GetText75(),
                    .Size = New Size(buttonWidth, buttonHeight),
                    .Location = New Point(buttonRight - buttonWidth * 2 - buttonMargin, buttonTop),
                    .UseVisualStyleBackColor = True
                }
                panel.Controls.Add(btnYes)
                results.Add(CustomMessageBoxResult.Yes)
                buttons.Add(btnYes)

            Case CustomMessageBoxButtons.OKCancel
                Dim btnCancel As New Button With {
                    .Text = StringTable.GetText76(),
                    .Size = New Size(buttonWidth, buttonHeight),
                    .Location = New Point(buttonRight - buttonWidth, buttonTop),
                    .UseVisualStyleBackColor = True
                }
                panel.Controls.Add(btnCancel)
                results.Add(CustomMessageBoxResult.Cancel)
                buttons.Add(btnCancel)

                Dim btnOK As New Button With {
                    .Text = StringTable.GetText73(),
                    .Size = New Size(buttonWidth, buttonHeight),
                    .Location = New Point(buttonRight - buttonWidth * 2 - buttonMargin, buttonTop),
                    .UseVisualStyleBackColor = True
                }
                panel.Controls.Add(btnOK)
                results.Add(CustomMessageBoxResult.OK)
                buttons.Add(btnOK)

            Case CustomMessageBoxButtons.RetryCancel
                Dim btnCancel As New Button With {
                    .Text = StringTable.GetText76(),
                    .Size = New Size(buttonWidth, buttonHeight),
                    .Location = New Point(buttonRight - buttonWidth, buttonTop),
                    .UseVisualStyleBackColor = True
                }
                panel.Controls.Add(btnCancel)
                results.Add(CustomMessageBoxResult.Cancel)
                buttons.Add(btnCancel)

                Dim btnRetry As New Button With {
                    .Text = StringTable.GetText77(),
                    .Size = New Size(buttonWidth, buttonHeight),
                    .Location = New Point(buttonRight - buttonWidth * 2 - buttonMargin, buttonTop),
                    .UseVisualStyleBackColor = True
                }
                panel.Controls.Add(btnRetry)
                results.Add(CustomMessageBoxResult.Retry)
                buttons.Add(btnRetry)

            ' Three buttons at 96 DPI: Ignore at buttonRight-80, Retry at -170, Abort at -260,
            ' each separated by one margin.
            Case CustomMessageBoxButtons.AbortRetryIgnore
                Dim btnIgnore As New Button With {
                    .Text = StringTable.GetText78(),
                    .Size = New Size(buttonWidth, buttonHeight),
                    .Location = New Point(buttonRight - buttonWidth, buttonTop),
                    .UseVisualStyleBackColor = True
                }
                panel.Controls.Add(btnIgnore)
                results.Add(CustomMessageBoxResult.Ignore)
                buttons.Add(btnIgnore)

                Dim btnRetry As New Button With {
                    .Text = StringTable.GetText77(),
                    .Size = New Size(buttonWidth, buttonHeight),
                    .Location = New Point(buttonRight - buttonWidth * 2 - buttonMargin, buttonTop),
                    .UseVisualStyleBackColor = True
                }
                panel.Controls.Add(btnRetry)
                results.Add(CustomMessageBoxResult.Retry)
                buttons.Add(btnRetry)

                Dim btnAbort As New Button With {
                    .Text = StringTable.GetText79(),
                    .Size = New Size(buttonWidth, buttonHeight),
                    .Location = New Point(buttonRight - buttonWidth * 3 - buttonMargin * 2, buttonTop),
                    .UseVisualStyleBackColor = True
                }
                panel.Controls.Add(btnAbort)
                results.Add(CustomMessageBoxResult.Abort)
                buttons.Add(btnAbort)
        End Select
    End Sub

    ''' <summary>
    ''' Only OK, YesNo, OKCancel and RetryCancel get key handlers, and the OK set reacts to Enter
    ''' only. Each handler sets the form's DialogResult and closes it; ShowCustomMessageBox turns
    ''' that DialogResult into its answer.
    ''' </summary>
    Private Sub SetupFormForKeyboardNavigation(form As Form, buttonsType As CustomMessageBoxButtons, allButtons As List(Of Button), results As List(Of CustomMessageBoxResult))
        ' Add keyboard navigation with Enter/Escape based on button type
        Select Case buttonsType
            ' Only Enter is handled for OK; Escape and the close box leave Cancel in DialogResult,
            ' which maps to CustomMessageBoxResult.Cancel.
            Case CustomMessageBoxButtons.OK
                ' Keys reach this form-level handler first because KeyPreview is set at the end of
                ' this method.
                AddHandler form.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                             If e.KeyCode = Keys.Enter Then
                                                 e.Handled = True
                                                 ' SuppressKeyPress stops the key from reaching the
                                                 ' focused button, so Enter cannot also trigger that
                                                 ' button's Click.
                                                 e.SuppressKeyPress = True
                                                 form.DialogResult = DialogResult.OK
                                                 form.Close()
                                             End If
                                         End Sub
            ' Enter always answers Yes and Escape always answers No, whichever button has the
            ' focus.
            Case CustomMessageBoxButtons.YesNo
                AddHandler form.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                             If e.KeyCode = Keys.Enter Then
                                                 e.Handled = True
                                                 e.SuppressKeyPress = True
                                                 ' Only DialogResult is set, so the click-result
                                                 ' local stays None and ShowCustomMessageBox converts
                                                 ' this value after ShowDialog returns.
                                                 form.DialogResult = DialogResult.Yes
                                                 form.Close()
                                             ElseIf e.KeyCode = Keys.Escape Then
                                                 e.Handled = True
                                                 e.SuppressKeyPress = True
                                                 form.DialogResult = DialogResult.No
                                                 form.Close()
                                             End If
                                         End Sub
            ' Enter gives OK and Escape gives Cancel, regardless of focus.
            Case CustomMessageBoxButtons.OKCancel
                AddHandler form.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                             If e.KeyCode = Keys.Enter Then
                                                 e.Handled = True
                                                 e.SuppressKeyPress = True
                                                 form.DialogResult = DialogResult.OK
                                                 form.Close()
                                             ElseIf e.KeyCode = Keys.Escape Then
                                                 e.Handled = True
                                                 e.SuppressKeyPress = True
                                                 form.DialogResult = DialogResult.Cancel
                                                 form.Close()
                                             End If
                                         End Sub
            ' Enter gives Retry and Escape gives Cancel, regardless of focus.
            Case CustomMessageBoxButtons.RetryCancel
                AddHandler form.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                             If e.KeyCode = Keys.Enter Then
                                                 e.Handled = True
                                                 e.SuppressKeyPress = True
                                                 form.DialogResult = DialogResult.Retry
                                                 form.Close()
                                             ElseIf e.KeyCode = Keys.Escape Then
                                                 e.Handled = True
                                                 e.SuppressKeyPress = True
                                                 form.DialogResult = DialogResult.Cancel
                                                 form.Close()
                                             End If
                                         End Sub
        End Select
        ' Set form key preview to true to handle keypress events at form level
        form.KeyPreview = True
    End Sub

    ''' <summary>
    ''' Used only by the fallback path. Each value maps to the framework value with the same name,
    ''' and anything else shows a single OK button.
    ''' </summary>
    Private Function ConvertToMessageBoxButtons(customButtons As CustomMessageBoxButtons) As MessageBoxButtons
        Select Case customButtons
            Case CustomMessageBoxButtons.OK
                Return MessageBoxButtons.OK
            Case CustomMessageBoxButtons.YesNo
                Return MessageBoxButtons.YesNo
            Case CustomMessageBoxButtons.OKCancel
                Return MessageBoxButtons.OKCancel
            Case CustomMessageBoxButtons.AbortRetryIgnore
                Return MessageBoxButtons.AbortRetryIgnore
            Case CustomMessageBoxButtons.RetryCancel
                Return MessageBoxButtons.RetryCancel
            Case Else
                Return MessageBoxButtons.OK
        End Select
    End Function

    ''' <summary>
    ''' Also used only by the fallback path; None and unknown values show no icon.
    ''' </summary>
    Private Function ConvertToMessageBoxIcon(customIcon As CustomMessageBoxIcon) As MessageBoxIcon
        Select Case customIcon
            Case CustomMessageBoxIcon.Information
                Return MessageBoxIcon.Information
            Case CustomMessageBoxIcon.Warning
                Return MessageBoxIcon.Warning
            Case CustomMessageBoxIcon.Error
                Return MessageBoxIcon.Error
            Case CustomMessageBoxIcon.Question
                Return MessageBoxIcon.Question
            Case Else
                Return MessageBoxIcon.None
        End Select
    End Function

    ''' <summary>
    ''' Maps each DialogResult to the CustomMessageBoxResult with the same name. DialogResult.None
    ''' and any other value give CustomMessageBoxResult.None.
    ''' </summary>
    Private Function ConvertToCustomResult(result As DialogResult, buttons As CustomMessageBoxButtons) As CustomMessageBoxResult
        Select Case result
            Case DialogResult.OK
                Return CustomMessageBoxResult.OK
            Case DialogResult.Cancel
                Return CustomMessageBoxResult.Cancel
            Case DialogResult.Abort
                Return CustomMessageBoxResult.Abort
            Case DialogResult.Retry
                Return CustomMessageBoxResult.Retry
            Case DialogResult.Ignore
                Return CustomMessageBoxResult.Ignore
            Case DialogResult.Yes
                Return CustomMessageBoxResult.Yes
            Case DialogResult.No
                Return CustomMessageBoxResult.No
            Case Else
                Return CustomMessageBoxResult.None
        End Select
    End Function

    ''' <summary>
    ''' Debug function to list all embedded resources
    ''' </summary>
    Public Sub DebugEmbeddedResources()
        ' Every exception is swallowed here, so this call at the start of the icon step cannot
        ' stop the dialog from showing.
        Try
            Dim resourceNames = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceNames()

            For Each resourceName In resourceNames
            Next
        Catch ex As Exception
            ' Resource debugging failed silently
        End Try
    End Sub

    ''' <summary>
    ''' Returns the symbol text shown for the given icon type
    ''' </summary>
    Private Function GetIconSymbol(icon As CustomMessageBoxIcon) As String
        ' The symbol text comes from StringTable for each icon type, and the Else branch covers
        ' None and any value outside the enum.
        Select Case icon
            Case CustomMessageBoxIcon.Information
                Return StringTable.GetText68()
            Case CustomMessageBoxIcon.Warning
                Return StringTable.GetText69()
            Case CustomMessageBoxIcon.Error
                Return StringTable.GetText70()
            Case CustomMessageBoxIcon.Question
                Return StringTable.GetText71()
            Case Else
                Return StringTable.GetText72()
        End Select
    End Function

End Module
End Namespace
