/*
 * The Core's side of one SendTcpData or SendUdpData call: a relay between the call's L4DataStream
 * messages and real sockets to the devices.
 *
 * Each application endpoint (appaddr:appport, the local socket of the program's tunnel) gets its
 * own socket to the device at devaddr:devport, opened by its first message with data; the data
 * of each message is written to that socket, and every chunk the device sends back returns as a
 * message carrying the same appaddr/appport/devaddr/devport. Only loopback addresses are dialled
 * (DeviceNetwork.DialAddress), including the Core's own SSH port (127.0.0.1:22122).
 *
 * TCP, as DeviceTcpStream handles it:
 *  - dummy messages (keep-alives, sent every 5 s per application connection while it is open)
 *    forward nothing; they keep the device connection alive, and the first one of an endpoint
 *    that has sent no data yet opens the device connection, so a device that speaks first
 *    (a banner) is heard;
 *  - when the device closes its side, one message with empty data goes back: DeviceTcpStream
 *    takes that as "remote connection closed"; a device that cannot be reached ends the call
 *    with Unavailable;
 *  - DeviceTcpStream sends nothing when the application closes its socket: its keep-alives stop,
 *    and a device connection that hears nothing for TcpIdle is closed. An empty non-dummy
 *    message closes it at once;
 *  - data from an endpoint whose device connection was closed opens a new one.
 * UDP, as DeviceUdpStream handles it: dummies carry no application endpoint and are dropped; one
 * UdpClient per application endpoint, dropped after UdpIdle without a message from it.
 *
 * Both: the relay itself sends a dummy (no addresses, no data) every KeepAlive. Both streams
 * drop it, but DeviceTcpStream reads replies with a 30 s timeout whose cancellation ends the whole
 * call under Grpc.Net.Client, so a tunnel without replies for 30 s would be torn down and rebuilt.
 *
 * Everything is closed when the call ends (either side, or the session is released).
 */
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Threading.Channels;
using Core;
using Google.Protobuf;
using Grpc.Core;

namespace CloudStandIn;

public sealed class DeviceRelay(bool tcp, Func<string, IPAddress?> dialAddress, string name)
{
    private static readonly TimeSpan TcpIdle = TimeSpan.FromSeconds(30);
    private static readonly TimeSpan UdpIdle = TimeSpan.FromSeconds(120);
    private static readonly TimeSpan ConnectTimeout = TimeSpan.FromSeconds(5);
    private static readonly TimeSpan KeepAlive = TimeSpan.FromSeconds(5);

    private sealed class Link(string key, L4DataStream head, CancellationTokenSource cts)
    {
        public string Key { get; } = key;
        /// <summary>The addresses of every reply (no data).</summary>
        public L4DataStream Head { get; } = head;
        public CancellationTokenSource Cts { get; } = cts;
        public TcpClient? Tcp;
        public NetworkStream? Stream;
        public UdpClient? Udp;
        public long LastSeenTicks = DateTime.UtcNow.Ticks;
        public int Closed;

        public void Touch() => Interlocked.Exchange(ref LastSeenTicks, DateTime.UtcNow.Ticks);
        public TimeSpan Idle => DateTime.UtcNow - new DateTime(Interlocked.Read(ref LastSeenTicks), DateTimeKind.Utc);
    }

    /// <summary>Only messages from the program touch a link: a device that keeps sending to an application that has gone does not keep it.</summary>
    private readonly ConcurrentDictionary<string, Link> _links = new();
    /// <summary>Endpoints that had a device connection (or tried one); their dummies open no new one.</summary>
    private readonly HashSet<string> _seen = [];
    /// <summary>Replies to the program, written to the call by one writer; bounded, so a slow reader slows the device reads.</summary>
    private readonly Channel<L4DataStream> _replies = Channel.CreateBounded<L4DataStream>(64);
    private CancellationToken _stop;

    private string Kind => tcp ? "TCP" : "UDP";

    public async Task RunAsync(IAsyncStreamReader<L4DataStream> requests, IServerStreamWriter<L4DataStream> responses, CancellationToken callEnd)
    {
        using var stop = CancellationTokenSource.CreateLinkedTokenSource(callEnd);
        _stop = stop.Token;
        var writer = WriteRepliesAsync(responses, stop);
        var sweeper = SweepAsync();
        try
        {
            while (await requests.MoveNext(_stop))
                await HandleAsync(requests.Current);
        }
        catch (RpcException e) when (e.StatusCode == StatusCode.Unavailable && !_stop.IsCancellationRequested)
        {
            throw;
        }
        catch (Exception e) when (e is OperationCanceledException or IOException or RpcException or InvalidOperationException)
        {
            // The call ended.
        }
        catch (Exception e)
        {
            Console.WriteLine($"[Core] {name} {Kind} relay failed: {e}");
        }
        finally
        {
            stop.Cancel();
            foreach (var link in _links.Values)
                Close(link, "call ended");
            await Task.WhenAll(writer, sweeper);
        }
    }

    private async Task HandleAsync(L4DataStream message)
    {
        if (message.Dummy && !tcp)
            return;
        var key = message.Appaddr + ":" + message.Appport;
        _links.TryGetValue(key, out var link);
        link?.Touch();

        if (message.Dummy)
        {
            if (link == null && _seen.Add(key))
                await OpenAsync(key, message);
            return;
        }
        if (tcp && message.Data.IsEmpty)
        {
            if (link != null)
                Close(link, "closed by the application");
            return;
        }

        _seen.Add(key);
        link ??= await OpenAsync(key, message);
        if (link == null)
            return;
        try
        {
            if (tcp)
                await link.Stream!.WriteAsync(message.Data.Memory, link.Cts.Token);
            else
                await link.Udp!.SendAsync(message.Data.Memory, link.Cts.Token);
        }
        catch (Exception e) when (!link.Cts.IsCancellationRequested)
        {
            if (tcp)
                await DeviceGoneAsync(link, "write failed: " + e.Message);
            else
                Console.WriteLine($"[Core] {name} UDP {key} -> {link.Head.Devaddr}:{link.Head.Devport}: send failed: {e.Message}");
        }
        catch (Exception)
        {
            // Closed meanwhile.
        }
    }

    private async Task<Link?> OpenAsync(string key, L4DataStream message)
    {
        var head = new L4DataStream { Appaddr = message.Appaddr, Appport = message.Appport, Devaddr = message.Devaddr, Devport = message.Devport };
        var target = $"{message.Devaddr}:{message.Devport}";
        var address = dialAddress(message.Devaddr);
        if (address == null || !int.TryParse(message.Devport, out var port) || port is < 1 or > 65535)
        {
            Console.WriteLine($"[Core] {name} {Kind} {key}: refused device {target} (not a loopback address and port)");
            await SendClosedAsync(head);
            return null;
        }

        var link = new Link(key, head, CancellationTokenSource.CreateLinkedTokenSource(_stop));
        try
        {
            if (tcp)
            {
                link.Tcp = new TcpClient(AddressFamily.InterNetwork) { NoDelay = true };
                using var timeout = CancellationTokenSource.CreateLinkedTokenSource(_stop);
                timeout.CancelAfter(ConnectTimeout);
                await link.Tcp.ConnectAsync(address, port, timeout.Token);
                link.Stream = link.Tcp.GetStream();
            }
            else
            {
                link.Udp = new UdpClient(AddressFamily.InterNetwork);
                link.Udp.Connect(address, port);
            }
        }
        catch (Exception e)
        {
            link.Tcp?.Dispose();
            link.Udp?.Dispose();
            link.Cts.Dispose();
            if (_stop.IsCancellationRequested)
                return null;
            Console.WriteLine($"[Core] {name} {Kind} {key}: cannot reach device {target} ({address}:{port}): {e.Message}");
            // A TCP device that cannot be reached ends the whole tunnel call, as a lost device
            // link does on a Core; the program rebuilds the tunnel.
            if (tcp)
                throw new RpcException(new Status(StatusCode.Unavailable, $"device {target} unreachable"));
            await SendClosedAsync(head);
            return null;
        }

        _links[key] = link;
        Console.WriteLine($"[Core] {name} {Kind} {key} -> device {target}" + (address.ToString() != message.Devaddr ? $" (at {address})" : "") + " opened");
        _ = tcp ? PumpTcpAsync(link) : PumpUdpAsync(link);
        return link;
    }

    private async Task PumpTcpAsync(Link link)
    {
        var buffer = new byte[16 * 1024];
        string reason = "closed by the device";
        try
        {
            int n;
            while ((n = await link.Stream!.ReadAsync(buffer, link.Cts.Token)) > 0)
            {
                await _replies.Writer.WriteAsync(Reply(link, buffer, n), link.Cts.Token);
            }
        }
        catch (Exception e)
        {
            if (link.Cts.IsCancellationRequested)
                return;
            reason = "read failed: " + e.Message;
        }
        await DeviceGoneAsync(link, reason);
    }

    private async Task PumpUdpAsync(Link link)
    {
        while (!link.Cts.IsCancellationRequested)
        {
            try
            {
                var datagram = await link.Udp!.ReceiveAsync(link.Cts.Token);
                await _replies.Writer.WriteAsync(Reply(link, datagram.Buffer, datagram.Buffer.Length), link.Cts.Token);
            }
            catch (SocketException) when (!link.Cts.IsCancellationRequested)
            {
                // Port unreachable from an earlier datagram: nothing listens there (yet).
            }
            catch (Exception)
            {
                return;
            }
        }
    }

    private static L4DataStream Reply(Link link, byte[] buffer, int count)
    {
        var reply = link.Head.Clone();
        reply.Data = ByteString.CopyFrom(buffer, 0, count);
        return reply;
    }

    /// <summary>The device ended a TCP connection: tell the program with an empty message, then close.</summary>
    private async Task DeviceGoneAsync(Link link, string reason)
    {
        if (!Close(link, reason))
            return;
        await SendClosedAsync(link.Head);
    }

    private async Task SendClosedAsync(L4DataStream head)
    {
        if (!tcp)
            return;
        try { await _replies.Writer.WriteAsync(head.Clone(), _stop); }
        catch (OperationCanceledException) { }
        catch (ChannelClosedException) { }
    }

    /// <summary>Closes the device socket of the link once; true for the call that closed it.</summary>
    private bool Close(Link link, string reason)
    {
        if (Interlocked.Exchange(ref link.Closed, 1) != 0)
            return false;
        _links.TryRemove(new KeyValuePair<string, Link>(link.Key, link));
        link.Cts.Cancel();
        link.Tcp?.Dispose();
        link.Udp?.Dispose();
        Console.WriteLine($"[Core] {name} {Kind} {link.Key} -> device {link.Head.Devaddr}:{link.Head.Devport} {reason}");
        return true;
    }

    /// <summary>Every KeepAlive: a dummy to the program, and closes the device sockets idle too long.</summary>
    private async Task SweepAsync()
    {
        var idle = tcp ? TcpIdle : UdpIdle;
        try
        {
            while (true)
            {
                await Task.Delay(KeepAlive, _stop);
                await _replies.Writer.WriteAsync(new L4DataStream { Dummy = true }, _stop);
                foreach (var link in _links.Values.Where(l => l.Idle > idle))
                    Close(link, $"idle for {idle.TotalSeconds:0} s");
            }
        }
        catch (OperationCanceledException) { }
    }

    private async Task WriteRepliesAsync(IServerStreamWriter<L4DataStream> responses, CancellationTokenSource stop)
    {
        try
        {
            await foreach (var reply in _replies.Reader.ReadAllAsync(stop.Token))
                await responses.WriteAsync(reply);
        }
        catch (Exception)
        {
            // The call ended.
        }
        finally
        {
            stop.Cancel();
        }
    }
}
