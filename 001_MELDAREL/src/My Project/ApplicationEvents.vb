Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Runs before the first window exists, as the global error handling requires.
        ''' </summary>
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            Call New ExceptionHandling.GlobalExceptionHandler().SetupGlobalErrorHandling()
        End Sub

    End Class

End Namespace
