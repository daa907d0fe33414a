' Installs process-wide handlers for Windows Forms UI-thread, AppDomain and unobserved task
' exceptions, and logs each exception through Serilog. UI-thread and AppDomain exceptions both go
' through HandleException, which classifies them by type: fatal ones get an error dialog and a
' freshly created main form, all others only a warning. Task exceptions are only logged and marked
' observed. CheckWindowsVersion is a separate shared startup gate that shows a dialog and returns
' False below Windows 11. The handlers are instance methods, so the instance that called
' SetupGlobalErrorHandling stays referenced by the events it subscribed to.
Imports MELDAREL.velneVia.L4ToGrpc
Imports MELDAREL.velneVia.L4ToGrpc.Utils
Imports Serilog
Namespace ExceptionHandling
    Friend Class GlobalExceptionHandler

        ''' <summary>
        ''' 檢查 Windows 版本是否為 Windows 11
        ''' </summary>
        Friend Shared Function CheckWindowsVersion() As Boolean
            ' Any failure while probing the version or showing the dialog returns True, so a
            ' detection error never blocks startup.
            Try
                ' 檢查系統版本
                If Not IsWindows11OrGreater() Then
                    ' 顯示專業級版本的自訂訊息對話視窗
                    Dim version As String = GetWindowsVersionInfo()
                    Dim isServer As Boolean = IsWindowsServer()
                    Dim title As String = My.Application.Info.Title & Localization.StringTable.GetText81() & My.Application.Info.Version.ToString()
                    Dim copyright As String = My.Application.Info.Copyright

                    Dim dialog As New frmWindowsVersionDialogClass()
                    dialog.ShowDialog(version, title, copyright, isServer)

                    ' 無論使用者如何選擇，都回傳 False
                    Return False
                End If
                ' Windows 11 or later passes the check without any UI.
                Return True
            Catch ex As Exception
                Return True
            End Try
        End Function


        Friend Sub SetupGlobalErrorHandling()
            Try
                AddHandler Application.ThreadException, AddressOf OnThreadException
                AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
                AddHandler System.Threading.Tasks.TaskScheduler.UnobservedTaskException, AddressOf OnUnobservedTaskException
                ' SetUnhandledExceptionMode throws if a window has already been created, so this
                ' must run early; the empty Catch would hide that failure and leave the three
                ' handlers registered but the mode unchanged.
                Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Receives exceptions thrown on the Windows Forms UI thread; if HandleException itself
        ''' throws, a plain message box reports that secondary exception instead.
        ''' </summary>
        Private Sub OnThreadException(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)
            Try
                HandleException(e.Exception, Localization.StringTable.GetText82())
            Catch ex As Exception
                MessageBox.Show(String.Format(Localization.StringTable.GetText83(), ex.Message), Localization.StringTable.GetText84(), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        Private Sub OnUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
            Try
                ' ExceptionObject is typed Object, and a non-Exception object makes DirectCast
                ' throw, which the empty Catch swallows without logging anything.
                HandleException(DirectCast(e.ExceptionObject, Exception), Localization.StringTable.GetText85())
            Catch ex As Exception
            End Try
        End Sub

        Private Sub OnUnobservedTaskException(ByVal sender As Object, ByVal e As Threading.Tasks.UnobservedTaskExceptionEventArgs)
            Try
                ' Each inner exception of the AggregateException is logged separately, and no
                ' dialog is shown on this path.
                For Each ex As Exception In e.Exception.InnerExceptions
                    ' 記錄任務異常
                    Log.Error(ex, Localization.StringTable.GetText86(), ex.GetType().FullName, ex.Message)
                Next
                ' Marking the exception observed stops the runtime from escalating it as an
                ' unobserved task failure.
                e.SetObserved()
            Catch ex As Exception

            End Try

        End Sub


        ''' <summary>
        ''' This is the shared path for UI-thread and AppDomain exceptions: it logs the exception,
        ''' its first inner exception and the throwing method, then picks the fatal or the warning
        ''' dialog.
        ''' </summary>
        Private Sub HandleException(ByVal exc As Exception, ByVal source As String)
            Try
                ' 記錄完整異常資訊
                Log.Fatal(exc, Localization.StringTable.GetText87(), source, exc.GetType().FullName, exc.Message)

                ' 記錄異常的內部異常（如果有）
                If exc.InnerException IsNot Nothing Then
                    ' Only the first level of InnerException is logged on its own; deeper levels
                    ' appear only inside the full exception logged above.
                    Log.[Error](exc.InnerException, Localization.StringTable.GetText88(), exc.InnerException.GetType().FullName)
                End If

                ' 記錄異常的來源和目標方法
                If exc.TargetSite IsNot Nothing Then
                    ' DeclaringType can be Nothing, for example for dynamically generated methods,
                    ' hence the null-conditional access.
                    Log.[Error](Localization.StringTable.GetText89(), exc.TargetSite.Name, exc.TargetSite.DeclaringType?.FullName)
                End If

                ' 分析異常是否為嚴重異常
                If IsFatalException(exc) Then
                    Log.Fatal(Localization.StringTable.GetText90())
                    ShowFatalError(exc)
                Else
                    Log.[Error](Localization.StringTable.GetText91())
                    ShowWarning(exc)
                End If
            Catch ex As Exception
                ' 如果自身出現異常（例如日誌系統失效），則記錄並顯示錯誤訊息
                Log.Fatal(ex, Localization.StringTable.GetText92())
                ' This fallback box shows the message of the handler's own failure, not the
                ' original exception.
                MessageBox.Show(String.Format(Localization.StringTable.GetText83(), ex.Message), Localization.StringTable.GetText84(), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Returns True for the five listed types or their subclasses, for a NullReferenceException
        ''' whose message contains a localized fragment, and for any DataException or SqlException.
        ''' For example, a SqlException timeout is treated as fatal and leads to a main-form
        ''' restart.
        ''' </summary>
        Private Function IsFatalException(ByVal exc As Exception) As Boolean
            ' 檢查嚴重等級高的異常
            Dim catastrophicExceptions As Type() = {
                GetType(OutOfMemoryException),
                GetType(StackOverflowException),
                GetType(AccessViolationException),
                GetType(BadImageFormatException),
                GetType(InvalidProgramException)
                }

            For Each exType As Type In catastrophicExceptions
                ' IsAssignableFrom also matches derived types, so InsufficientMemoryException
                ' counts as fatal because it derives from OutOfMemoryException.
                If exType.IsAssignableFrom(exc.GetType()) Then
                    Return True
                End If
            Next

            ' 檢查特定錯誤代碼或消息模式
            If TypeOf exc Is NullReferenceException AndAlso
                exc.Message.Contains(Localization.StringTable.GetText93()) Then
                Return True
            ElseIf TypeOf exc Is System.Data.DataException OrElse TypeOf exc Is System.Data.SqlClient.SqlException Then
                Return True
            End If

            ' 默認為可恢復
            Return False
        End Function

        Private Sub ShowFatalError(ByVal exc As Exception)
            Try
                '格式化異常訊息
                Dim message As String = String.Format(Localization.StringTable.GetText94(), Localization.StringTable.GetText95(), Localization.StringTable.GetText95()) &
                             String.Format(Localization.StringTable.GetText96(), exc.GetType().Name, Localization.StringTable.GetText95()) &
                             String.Format(Localization.StringTable.GetText97(), exc.Message, Localization.StringTable.GetText95(), Localization.StringTable.GetText95()) &
                             Localization.StringTable.GetText98()

                ' 顯示訊息框向用戶展示錯誤
                Try
                    ' The backing field is tested instead of My.Forms.MainForm, because reading
                    ' the default-instance property would create a new form when none exists.
                    If My.Forms.m_MainForm IsNot Nothing Then
                        CustomMessageBox.ShowCustomMessageBox(message, Localization.StringTable.GetText99(), CustomMessageBox.CustomMessageBoxButtons.OK, CustomMessageBox.CustomMessageBoxIcon.Error, My.Forms.MainForm _
                            , CustomMessageBox.CustomMessageBoxDefaultButton.Button1)
                    Else
                        ' Plain MessageBox is used when there is no main form.
                        MessageBox.Show(message, Localization.StringTable.GetText99(), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Catch
                    ' Any failure of the custom box falls back to a standard MessageBox with the
                    ' same text.
                    MessageBox.Show(message, Localization.StringTable.GetText99(), MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

                ' 嘗試重新啟動應用程式
                RestartMainForm()
            Catch ex As Exception
                ' 如果對話框也顯示失敗，只能結束程式
                Application.Exit()
            End Try
        End Sub

        ''' <summary>
        ''' On the warning path the application keeps running with its current main form, and any
        ''' failure while showing the message is swallowed.
        ''' </summary>
        Private Sub ShowWarning(ByVal exc As Exception)
            Try
                ' 顯示警告訊息
                Dim message As String = String.Format(Localization.StringTable.GetText100(), Localization.StringTable.GetText95(), Localization.StringTable.GetText95()) &
                             String.Format(Localization.StringTable.GetText96(), exc.GetType().Name, Localization.StringTable.GetText95()) &
                             String.Format(Localization.StringTable.GetText97(), exc.Message, Localization.StringTable.GetText95(), Localization.StringTable.GetText95()) &
                             Localization.StringTable.GetText101()

                Try
                    If My.Forms.m_MainForm IsNot Nothing Then
                        ' Same display logic as the fatal path, but with a warning icon and title
                        ' and no restart afterwards.
                        CustomMessageBox.ShowCustomMessageBox(message, Localization.StringTable.GetText84(), CustomMessageBox.CustomMessageBoxButtons.OK, CustomMessageBox.CustomMessageBoxIcon.Warning, My.Forms.MainForm, CustomMessageBox.CustomMessageBoxDefaultButton.Button1)
                    Else
                        MessageBox.Show(message, Localization.StringTable.GetText84(), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                Catch
                    MessageBox.Show(message, Localization.StringTable.GetText84(), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Called only after the fatal dialog has been dismissed; it discards the current main form
        ''' and builds a new one.
        ''' </summary>
        Private Sub RestartMainForm()
            Try
                ' 關閉當前主窗體（如果有）
                If My.Forms.m_MainForm IsNot Nothing Then
                    ' The form is hidden before it is closed so that it disappears from view right
                    ' away.
                    My.Forms.MainForm.Hide()
                    My.Forms.MainForm.Close()
                End If

                ' 創建並顯示新的主窗體
                My.Forms.m_MainForm = New MainForm()
                ' Because m_MainForm was just replaced, My.Forms.MainForm now returns the new
                ' instance, which is shown modeless on the current thread.
                My.Forms.MainForm.Show()


            Catch ex As Exception
                ' 如果無法重新啟動，結束程式
                Application.Exit()
            End Try
        End Sub
    End Class
End Namespace
