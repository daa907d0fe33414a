Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' The cloud stand-in (stubs/CloudStandIn) on the ports the shipped settings name, started fresh
''' with the data file beside it for each test class that uses it.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public Const FirebasePort As Integer = 9400
    Public Const CorePort As Integer = 9401
    Private ReadOnly _arguments As String
    Private _process As Process

    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' A lifetime given here replaces the Core token lifetime of the data file.
    ''' </summary>
    Protected Sub New(coreTokenLifetimeSeconds As Integer?)
        Dim folder = Path.Combine(RepositoryRoot(), "stubs", "CloudStandIn", "bin", "Debug", "net10.0")
        _arguments = $"""{Path.Combine(folder, "CloudStandIn.dll")}"" --firebase-port {FirebasePort} --core-port {CorePort}"
        If coreTokenLifetimeSeconds.HasValue Then
            Dim data = Path.Combine(Path.GetTempPath(), "standin-data.json")
            File.WriteAllText(data, File.ReadAllText(Path.Combine(folder, "data.json")).Replace("""coreTokenLifetimeSeconds"": 600", $"""coreTokenLifetimeSeconds"": {coreTokenLifetimeSeconds}"))
            _arguments &= $" --data ""{data}"""
        End If
        Start()
    End Sub

    Public Shared Function RepositoryRoot() As String
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
    End Function

    Public Sub Start()
        _process = Process.Start(New ProcessStartInfo("dotnet", _arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        _process.BeginOutputReadLine()
        _process.BeginErrorReadLine()
        AppSession.WaitFor(Function() If(Listening(FirebasePort) AndAlso Listening(CorePort), "", Nothing), 60)
    End Sub

    Public Sub [Stop]()
        If Not _process.HasExited Then _process.Kill()
        _process.WaitForExit(10000)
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
        [Stop]()
    End Sub
End Class

''' <summary>
''' The stand-in with Core tokens that live 4 s, so renewal happens within a test.
''' </summary>
Public Class ShortLivedStandIn
    Inherits StandIn

    Public Sub New()
        MyBase.New(4)
    End Sub
End Class
