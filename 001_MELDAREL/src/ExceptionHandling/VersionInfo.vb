Namespace ExceptionHandling
    ''' <summary>
    ''' Matches any Sub that takes no arguments.
    ''' </summary>
    Friend Delegate Sub Callback()

    Friend Class VersionInfo
        ''' <summary>
        ''' Four-part version string, while MinimumVersion has three parts.
        ''' </summary>
        Friend Const CurrentVersion As String = "6.9.3.0"
        Friend Const MinimumVersion As String = "6.0.0"
    End Class
End Namespace
