Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' The cloud stand-in (stubs/CloudStandIn) on the ports the shipped settings name, started fresh
''' with the data file beside it for each test class that uses it.
''' </summary>
Public NotInheritable Class StandIn
    Implements IDisposable

    Public Const FirebasePort As Integer = 9400
    Public Const CorePort As Integer = 9401
    Private ReadOnly _process As Process

    Public Sub New()
        Dim root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
        Dim program = Path.Combine(root, "stubs", "CloudStandIn", "bin", "Debug", "net10.0", "CloudStandIn.dll")
        _process = Process.Start(New ProcessStartInfo("dotnet", $"""{program}"" --firebase-port {FirebasePort} --core-port {CorePort}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        _process.BeginOutputReadLine()
        _process.BeginErrorReadLine()
        AppSession.WaitFor(Function() If(Listening(FirebasePort) AndAlso Listening(CorePort), "", Nothing), 60)
    End Sub

    Private Shared Function Listening(port As Integer) As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then _process.Kill()
        _process.WaitForExit(10000)
    End Sub
End Class
