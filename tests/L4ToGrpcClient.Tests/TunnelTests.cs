/*
 * Checks that the client's local TCP and UDP ports carry traffic through the Core to echo servers
 * and back, and that the tunnels keep working across stop and start, removal and re-adding, a lost
 * link and a disconnect. EchoDevices is a class fixture that binds to the device endpoints
 * TunnelTests reads from Cloud.Device, so every byte or datagram sent into a working tunnel comes
 * back unchanged. xUnit builds a new TunnelTests per test, so each test gets a fresh client,
 * connected in InitializeAsync and disconnected in DisposeAsync. The helpers send a unique payload
 * and require exactly the same bytes back.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using MELDAREL.velneVia.L4ToGrpc;
using Xunit;
using Result = MELDAREL.velneVia.L4ToGrpc.L4ToGrpcClient.TConnectionResult;

namespace LibraryTests;

/// <summary>Echo servers at the addresses and ports data.json gives the system's TCP and UDP devices.</summary>
public sealed class EchoDevices : IDisposable
{
    /// <summary>
    /// These initializers read TunnelTests' static fields, so TunnelTests' static initializer, and
    /// its Cloud.Device lookups, run before the fixture binds its sockets.
    /// </summary>
    private readonly TcpListener _tcp = new(IPAddress.Parse(TunnelTests.TcpIp), TunnelTests.TcpPort);
    private readonly UdpClient _udp = new(new IPEndPoint(IPAddress.Parse(TunnelTests.UdpIp), TunnelTests.UdpPort));

    public EchoDevices()
    {
        _tcp.Start();
        // The accept loop runs in the background, so the constructor returns at once, and each
        // connection is served on its own task.
        Task.Run(async () =>
        {
            while (true)
            {
                var client = await _tcp.AcceptTcpClientAsync();
                _ = Task.Run(() =>
                {
                    using (client)
                    {
                        var stream = client.GetStream();
                        var buffer = new byte[4096];
                        // Echoes whatever arrives until Read returns 0, which means the peer
                        // closed; the using block then disposes the connection.
                        for (int n; (n = stream.Read(buffer, 0, buffer.Length)) > 0;) stream.Write(buffer, 0, n);
                    }
                });
            }
        });
        Task.Run(async () =>
        {
            while (true)
            {
                var datagram = await _udp.ReceiveAsync();
                // The reply goes to the datagram's source endpoint, so it travels back the way the
                // request came.
                await _udp.SendAsync(datagram.Buffer, datagram.Buffer.Length, datagram.RemoteEndPoint);
            }
        });
    }

    public void Dispose()
    {
        // Stopping both sockets frees the device ports once the test class is done.
        _tcp.Stop();
        _udp.Close();
    }
}

/// <summary>Cloud ports: local TCP/UDP ports tunnelled through the Core to a device.</summary>
public class TunnelTests : IClassFixture<StandIn>, IClassFixture<EchoDevices>, IAsyncLifetime
{
    /// <summary>
    /// Each cast requires the device entry's ip to be a string and its port an int, or the static
    /// initializer throws.
    /// </summary>
    public static readonly string TcpIp = (string)Cloud.Device("TCP")["ip"], UdpIp = (string)Cloud.Device("UDP")["ip"];
    public static readonly int TcpPort = (int)Cloud.Device("TCP")["port"], UdpPort = (int)Cloud.Device("UDP")["port"];
    private readonly L4ToGrpcClient _client = new();

    public async Task InitializeAsync() => Assert.Equal(Result.ConnectionOk, await _client.ConnectAsync());
    public async Task DisposeAsync() => await _client.DisconnectFromCoreService();

    [Fact]
    public async Task Disconnect_ClosesTheTunnelsForGood()
    {
        // The local port is discarded because only the tunnel's existence before the disconnect
        // matters.
        Assert.True(_client.AddTcpDataStream(TcpIp, TcpPort, out _));
        await _client.DisconnectFromCoreService();
        Assert.Equal(Result.ConnectionOk, await _client.ConnectAsync());
        await Task.Delay(4000); // longer than the library's first TCP reconnection delay (Grpc.InitialBackoffSeconds, 3 s)
        // After reconnecting, the TCP tunnel added before the disconnect must still be absent once
        // the first reconnection delay has passed.
        Assert.Equal(0, _client.DeviceTcpStreamCount);
    }

    [Fact]
    public void TcpTunnel_CarriesBytesBothWays_AndReportsItself()
    {
        Assert.True(_client.AddTcpDataStream(TcpIp, TcpPort, out var port));
        AssertTcpEcho(port);
        Assert.True(_client.GetTcpDataStreamStatus(TcpIp, TcpPort, out var up) && up);
        Assert.True(_client.GetTcpDataStreamActive(TcpIp, TcpPort, out var active) && active);
        Assert.True(_client.GetTcpDataStreamLocalPort(TcpIp, TcpPort, out var reported));
        Assert.Equal(port, reported);
    }

    [Fact]
    public void TcpTunnel_StopsAndStartsAgain()
    {
        Assert.True(_client.AddTcpDataStream(TcpIp, TcpPort, out var port));
        // This connection is held open across the stop so the test can check that the stop closed
        // it.
        using var connected = new TcpClient("127.0.0.1", port);
        Exchange(connected);
        Assert.True(_client.StopTcpDataStream(TcpIp, TcpPort));
        Assert.True(_client.GetTcpDataStreamStatus(TcpIp, TcpPort, out var up) && !up);
        // A stopped tunnel no longer listens on its local port, so the connect attempt is refused
        // and throws.
        Assert.Throws<SocketException>(() => new TcpClient("127.0.0.1", port).Dispose());
        Assert.Equal(0, connected.GetStream().Read(new byte[1], 0, 1)); // the stop closed the application's connection

        Assert.True(_client.StartTcpDataStream(TcpIp, TcpPort));
        Assert.True(_client.GetTcpDataStreamStatus(TcpIp, TcpPort, out up) && up);
        AssertTcpEcho(port);
    }

    [Fact]
    public void TcpTunnel_AddedAgainAfterRemoval_KeepsItsLocalPort()
    {
        Assert.True(_client.AddTcpDataStream(TcpIp, TcpPort, out var port));
        AssertTcpEcho(port);
        Assert.True(_client.RemoveTcpDataStream(TcpIp, TcpPort, true));
        // The status query returns false for a tunnel the client no longer knows.
        Assert.False(_client.GetTcpDataStreamStatus(TcpIp, TcpPort, out _));

        Assert.True(_client.AddTcpDataStream(TcpIp, TcpPort, out var again));
        // The re-added tunnel gets back the local port it had before removal.
        Assert.Equal(port, again);
        AssertTcpEcho(again);
    }

    [Fact]
    public async Task TcpTunnel_ComesBackOnItsPortAfterALostLink()
    {
        var web = Cloud.Device("HTTP"); // nothing listens at this device
        string ip = (string)web["ip"];
        int devicePort = (int)web["port"];
        Assert.True(_client.AddTcpDataStream(ip, devicePort, out var port));
        using (var app = new TcpClient("127.0.0.1", port))
            app.GetStream().Write(new byte[] { 1 }, 0, 1); // the Core cannot reach the device and ends the tunnel call
        // The first wait ends when the status query fails because the tunnel is gone, and the
        // second when it is listed again and up.
        Assert.True(await Cloud.Eventually(() => !_client.GetTcpDataStreamStatus(ip, devicePort, out _)), "the tunnel was not dropped");
        Assert.True(await Cloud.Eventually(() => _client.GetTcpDataStreamStatus(ip, devicePort, out var up) && up), "the tunnel did not come back");
        Assert.True(_client.GetTcpDataStreamLocalPort(ip, devicePort, out var again));
        Assert.Equal(port, again);
    }

    [Fact]
    public void UdpTunnel_CarriesDatagramsBothWays_AndReportsItself()
    {
        Assert.True(_client.AddUdpDataStream(UdpIp, UdpPort, out var port));
        AssertUdpEcho(port);
        Assert.True(_client.GetUdpDataStreamStatus(UdpIp, UdpPort, out var up) && up);
        Assert.True(_client.GetUdpDataStreamActive(UdpIp, UdpPort, out var active) && active);
        Assert.True(_client.GetUdpDataStreamLocalPort(UdpIp, UdpPort, out var reported));
        Assert.Equal(port, reported);
    }

    [Fact]
    public void UdpTunnel_StopsAndStartsAgain()
    {
        Assert.True(_client.AddUdpDataStream(UdpIp, UdpPort, out var port));
        Assert.True(_client.StopUdpDataStream(UdpIp, UdpPort));
        Assert.True(_client.GetUdpDataStreamStatus(UdpIp, UdpPort, out var up) && !up);

        // ExclusiveAddressUse on a socket bound to all interfaces at the tunnel's port stops the
        // client from binding that port again, so Start must fail; once the using block closes the
        // socket, the next Start succeeds.
        using (var taken = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp) { ExclusiveAddressUse = true })
        {
            taken.Bind(new IPEndPoint(IPAddress.Any, port)); // another application took the local port meanwhile
            Assert.False(_client.StartUdpDataStream(UdpIp, UdpPort));
        }
        Assert.True(_client.StartUdpDataStream(UdpIp, UdpPort));
        Assert.True(_client.GetUdpDataStreamStatus(UdpIp, UdpPort, out up) && up);
        AssertUdpEcho(port);
    }

    [Fact]
    public void UdpTunnel_AddedAgainAfterRemoval_KeepsItsLocalPort()
    {
        // Holds the default local port (60000), which a new UDP tunnel would otherwise take again.
        UdpClient taken = null;
        // If the port is already in use, the exception is swallowed and taken stays null; a using
        // declaration over null disposes nothing.
        try { taken = new UdpClient(L4ToGrpcClient.cDEFAULT_PORT_MELDAREL_DEVICES); } catch (SocketException) { /* taken already */ }
        using var holder = taken;
        Assert.True(_client.AddUdpDataStream(UdpIp, UdpPort, out var port));
        AssertUdpEcho(port);
        Assert.True(_client.RemoveUdpDataStream(UdpIp, UdpPort, true));
        Assert.False(_client.GetUdpDataStreamStatus(UdpIp, UdpPort, out _));

        Assert.True(_client.AddUdpDataStream(UdpIp, UdpPort, out var again));
        Assert.Equal(port, again);
        AssertUdpEcho(again);
    }

    private static void AssertTcpEcho(int localPort)
    {
        using var app = new TcpClient("127.0.0.1", localPort);
        Exchange(app);
    }

    private static void Exchange(TcpClient app)
    {
        var stream = app.GetStream();
        // The 10 s timeout makes a stalled tunnel fail the test with an exception instead of
        // hanging.
        stream.ReadTimeout = 10000;
        // The GUID makes each payload unique, so leftover bytes from an earlier exchange cannot
        // pass for the echo.
        var sent = Encoding.ASCII.GetBytes("panel status?" + Guid.NewGuid());
        stream.Write(sent, 0, sent.Length);
        var back = new byte[sent.Length];
        // TCP may return the echo in pieces, so reads continue until the whole length has arrived;
        // a read of 0 means the tunnel closed early.
        for (int got = 0, n; got < back.Length; got += n)
            Assert.True((n = stream.Read(back, got, back.Length - got)) > 0, "the tunnel closed");
        Assert.Equal(sent, back);
    }

    /// <summary>UDP may lose a datagram (a restarted tunnel's old loop can take one), so up to three are sent.</summary>
    private static void AssertUdpEcho(int localPort)
    {
        // Port 0 lets the system pick a free loopback port for the test application.
        using var app = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0));
        // A receive with no reply within 4 s throws SocketException.
        app.Client.ReceiveTimeout = 4000;
        var sent = Encoding.ASCII.GetBytes("amplifier status?" + Guid.NewGuid());
        for (int attempt = 1; ; attempt++)
        {
            app.Send(sent, sent.Length, new IPEndPoint(IPAddress.Loopback, localPort));
            IPEndPoint from = null;
            // On attempts 1 and 2 a timeout is swallowed and the datagram is sent again; on
            // attempt 3 the exception escapes and fails the test, so the check takes at most about
            // 12 s.
            try { Assert.Equal(sent, app.Receive(ref from)); return; }
            catch (SocketException) when (attempt < 3) { }
        }
    }
}
