Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' The devices behind the stand-in Core: servers on the loopback addresses and ports that the
''' stand-in's data gives installer's system sysIns1, and the Core's own SSH port.
''' </summary>
Public NotInheritable Class DeviceServers
    Implements IDisposable

    ''' <summary>
    ''' Every started listener is kept here so that StopTcp and Dispose can find and stop it.
    ''' </summary>
    Private ReadOnly _tcp As New List(Of TcpListener)
    ''' <summary>
    ''' Shared with the receive loop started in the constructor; closing it in Dispose is what ends
    ''' that loop.
    ''' </summary>
    Private _udp As UdpClient

    Public Sub New()
        StartTcp("127.0.0.91", 10001, Nothing)
        StartTcp("127.0.0.1", 22122, "SSH-2.0-Core")
        _udp = New UdpClient(New IPEndPoint(IPAddress.Parse("127.0.0.92"), 10002))
        ' The UDP echo loop runs until ReceiveAsync or SendAsync throws, which happens once
        ' Dispose closes the socket; the empty Catch ends the task quietly.
        Task.Run(Async Function()
                     Try
                         Do
                             Dim datagram = Await _udp.ReceiveAsync()
                             Dim answer = Encoding.ASCII.GetBytes("pong:" & Encoding.ASCII.GetString(datagram.Buffer))
                             ' Each reply goes back to the endpoint the datagram came from, so
                             ' several clients can use the same port.
                             Await _udp.SendAsync(answer, answer.Length, datagram.RemoteEndPoint)
                         Loop
                     Catch
                     End Try
                 End Function)
    End Sub

    ''' <summary>
    ''' A server that greets with the banner, if any, and answers every chunk with "pong:" and it.
    ''' </summary>
    Public Sub StartTcp(address As String, port As Integer, banner As String)
        Dim listener As New TcpListener(IPAddress.Parse(address), port)
        ' Start runs before the accept loop begins, so a connection made right after StartTcp
        ' returns waits in the backlog instead of being refused.
        listener.Start()
        _tcp.Add(listener)
        Task.Run(Async Function()
                     Try
                         Do
                             ' When StopTcp or Dispose stops this listener, the pending accept
                             ' throws and the loop ends in the empty Catch below.
                             Dim client = Await listener.AcceptTcpClientAsync()
                             ' Each client is served on its own task, which is not awaited, so the
                             ' accept loop goes straight back to waiting for the next connection.
                             Dim serve = Task.Run(Async Function()
                                                      Using client
                                                          Dim stream = client.GetStream()
                                                          ' The banner goes out before anything is read, so a
                                                          ' client sees it ahead of its first reply, as
                                                          ' ExchangeTcp expects.
                                                          If banner IsNot Nothing Then Await stream.WriteAsync(Encoding.ASCII.GetBytes(banner), 0, banner.Length)
                                                          Dim buffer(65535) As Byte
                                                          Do
                                                              Dim n = Await stream.ReadAsync(buffer, 0, buffer.Length)
                                                              ' A read of 0 bytes means the peer closed its side,
                                                              ' and leaving the loop lets Using dispose the
                                                              ' client.
                                                              If n = 0 Then Exit Do
                                                              ' Each read chunk gets its own reply, so text that
                                                              ' arrives in two reads comes back as two "pong:"
                                                              ' pieces.
                                                              Dim answer = Encoding.ASCII.GetBytes("pong:" & Encoding.ASCII.GetString(buffer, 0, n))
                                                              Await stream.WriteAsync(answer, 0, answer.Length)
                                                          Loop
                                                      End Using
                                                  End Function)
                         Loop
                     Catch
                     End Try
                 End Function)
    End Sub

    Public Sub StopTcp(port As Integer)
        ' ToList takes a copy first, because _tcp is changed inside the loop; every listener bound
        ' to that port is stopped.
        For Each listener In _tcp.Where(Function(l) CType(l.LocalEndpoint, IPEndPoint).Port = port).ToList()
            listener.Stop()
            _tcp.Remove(listener)
        Next
    End Sub

    ''' <summary>
    ''' Sends the text through a local TCP port and returns what comes back, after the banner the
    ''' server greets with, if one is expected.
    ''' </summary>
    Public Shared Function ExchangeTcp(port As Integer, text As String, Optional banner As String = "") As String
        Using client As New TcpClient("127.0.0.1", port)
            ' A 15000 ms receive timeout makes a missing reply end in an exception instead of a
            ' hang.
            client.ReceiveTimeout = 15000
            Dim stream = client.GetStream()
            ' With the default empty banner this asks for 0 characters and returns at once without
            ' reading; with "SSH-2.0-Core" it reads until at least 12 characters have arrived.
            Dim received = ReadAtLeast(stream, banner.Length)
            stream.Write(Encoding.ASCII.GetBytes(text), 0, text.Length)
            ' For "ls" this waits for at least 7 characters ("pong:ls"), and the result is banner
            ' plus reply, for example "SSH-2.0-Corepong:ls".
            Return received & ReadAtLeast(stream, ("pong:" & text).Length)
        End Using
    End Function

    ''' <summary>
    ''' Appends whole chunks until at least length characters have arrived, so it can return more
    ''' than asked for; it returns fewer if the peer closes first.
    ''' </summary>
    Private Shared Function ReadAtLeast(stream As NetworkStream, length As Integer) As String
        Dim buffer(65535) As Byte
        Dim received As New StringBuilder()
        While received.Length < length
            Dim n = stream.Read(buffer, 0, buffer.Length)
            If n = 0 Then Exit While
            received.Append(Encoding.ASCII.GetString(buffer, 0, n))
        End While
        Return received.ToString()
    End Function

    ''' <summary>
    ''' Returns True only when the connect throws a SocketException; a successful connection is
    ''' closed at once and counts as not refused.
    ''' </summary>
    Public Shared Function Refused(port As Integer) As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", port)
                Return False
            End Using
        Catch ex As SocketException
            Return True
        End Try
    End Function

    Public Shared Function ExchangeUdp(port As Integer, text As String) As String
        ' The client is connected to the port, so Send needs no endpoint, and the one datagram
        ' that Receive returns is the whole reply.
        Using client As New UdpClient("127.0.0.1", port)
            client.Client.ReceiveTimeout = 15000
            client.Send(Encoding.ASCII.GetBytes(text), text.Length)
            Dim from As IPEndPoint = Nothing
            Return Encoding.ASCII.GetString(client.Receive(from))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each listener In _tcp
            listener.Stop()
        Next
        _udp.Close()
    End Sub
End Class
