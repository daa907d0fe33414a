// One request over its own TCP connection speaking HTTP/2 without TLS (h2c with prior knowledge,
// RFC 9113), always on stream 1. The request body is sent while the response is read (full duplex),
// within the server's flow-control windows; the response body is handed out as DATA arrives and the
// receive window is reopened as the reader consumes it. The connection closes once both directions
// have ended, or at once (after RST_STREAM CANCEL) when the exchange is aborted.
using System.Collections.Generic;
using System.IO;
using System.Net.Http.Headers;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace System.Net.Http
{
    internal sealed class Http2Connection
    {
        private const int StreamId = 1;
        private const int ReceiveWindow = 4 * 1024 * 1024;  // announced for the stream and the connection
        private const int MaxFrameSize = 16384;             // our SETTINGS_MAX_FRAME_SIZE (the default)
        private const int DefaultWindow = 65535;

        private const byte Data = 0, Headers = 1, RstStream = 3, Settings = 4, PushPromise = 5,
                           Ping = 6, GoAway = 7, WindowUpdate = 8, Continuation = 9;
        private const byte FlagEndStream = 1, FlagAck = 1, FlagEndHeaders = 4, FlagPadded = 8, FlagPriority = 0x20;
        private const int NoError = 0, Cancel = 8;

        // Grpc.Net.Client on .NET Framework reads the trailers from this request property.
        private const string TrailersKey = "__ResponseTrailers";

        private static readonly byte[] Preface = Encoding.ASCII.GetBytes("PRI * HTTP/2.0\r\n\r\nSM\r\n\r\n");

        private readonly WinHttpHandler _handler;
        private readonly object _sync = new object();
        private readonly SemaphoreSlim _writeLock = new SemaphoreSlim(1, 1);
        private readonly HpackDecoder _hpack = new HpackDecoder();
        private readonly TaskCompletionSource<HttpResponseMessage> _responseTcs =
            new TaskCompletionSource<HttpResponseMessage>(TaskCreationOptions.RunContinuationsAsynchronously);
        private readonly ResponseTrailers _trailers = new ResponseTrailers();
        private readonly Queue<ArraySegment<byte>> _received = new Queue<ArraySegment<byte>>();

        private Socket _socket;
        private NetworkStream _stream;
        private HttpRequestMessage _request;
        private CancellationTokenRegistration _cancelRegistration;

        // Everything below is guarded by _sync, except the header-block fields, used by the read loop only.
        private long _connectionSendWindow = DefaultWindow, _streamSendWindow = DefaultWindow;
        private int _peerInitialWindow = DefaultWindow, _peerMaxFrameSize = MaxFrameSize;
        private TaskCompletionSource<bool> _windowWaiter, _dataWaiter;
        private ArraySegment<byte> _current;
        private int _unacknowledged;  // bytes consumed since the last WINDOW_UPDATE
        private bool _headersReceived, _responseEnded, _requestEnded, _closed;
        private Exception _error;     // why the exchange failed, if it did before the response ended

        private MemoryStream _headerBlock;
        private int _headerBlockStream;
        private bool _headerBlockEndsStream;

        public Http2Connection(WinHttpHandler handler)
        {
            _handler = handler;
        }

        public async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            _request = request;
            request.Properties[TrailersKey] = _trailers;
            Timer headersTimer = null;
            try
            {
                await ConnectAsync(request.RequestUri, cancellationToken).ConfigureAwait(false);
                // Cancelling the token aborts the exchange at any time, also after the headers arrived.
                CancellationTokenRegistration registration = cancellationToken.Register(
                    s => ((Http2Connection)s).Abort(new OperationCanceledException(cancellationToken), true), this);
                bool closed;
                lock (_sync)
                {
                    _cancelRegistration = registration;
                    closed = _closed;
                }
                if (closed)
                    registration.Dispose(); // CloseAsync ran before the registration was stored

                var start = new MemoryStream();
                start.Write(Preface, 0, Preface.Length);
                var settings = new byte[12];
                settings[1] = 2;                                     // SETTINGS_ENABLE_PUSH = 0
                settings[7] = 4; WriteInt32(settings, 8, ReceiveWindow); // SETTINGS_INITIAL_WINDOW_SIZE
                AppendFrame(start, Settings, 0, 0, settings, 0, settings.Length);
                var increment = new byte[4];
                WriteInt32(increment, 0, ReceiveWindow - DefaultWindow);
                AppendFrame(start, WindowUpdate, 0, 0, increment, 0, 4);
                byte[] block = EncodeRequestHeaders(request);
                for (int offset = 0; offset == 0 || offset < block.Length; offset += MaxFrameSize)
                {
                    int n = Math.Min(MaxFrameSize, block.Length - offset);
                    byte flags = (byte)((offset + n == block.Length ? FlagEndHeaders : 0)
                                        | (offset == 0 && request.Content == null ? FlagEndStream : 0));
                    AppendFrame(start, offset == 0 ? Headers : Continuation, flags, StreamId, block, offset, n);
                }
                if (request.Content == null)
                {
                    lock (_sync)
                        _requestEnded = true;
                }
                await WriteAsync(start.GetBuffer(), 0, (int)start.Length).ConfigureAwait(false);

                _ = ReadLoopAsync();
                if (request.Content != null)
                    _ = SendBodyAsync(request.Content);

                TimeSpan timeout = _handler.ReceiveHeadersTimeout;
                if (timeout > TimeSpan.Zero && timeout.TotalMilliseconds < int.MaxValue)
                {
                    headersTimer = new Timer(s => ((Http2Connection)s).OnHeadersTimeout(), this, timeout, Timeout.InfiniteTimeSpan);
                }
                return await _responseTcs.Task.ConfigureAwait(false);
            }
            catch (Exception e)
            {
                Abort(e, true);
                _ = _responseTcs.Task.Exception; // observed here; nobody awaits it any more
                if (cancellationToken.IsCancellationRequested)
                    throw new TaskCanceledException("The request was canceled.", e);
                if (e is HttpRequestException)
                    throw;
                throw new HttpRequestException("An error occurred while sending the request: " + e.Message, e);
            }
            finally
            {
                headersTimer?.Dispose();
            }
        }

        private void OnHeadersTimeout()
        {
            lock (_sync)
            {
                if (_headersReceived)
                    return; // the timer fired just as the headers arrived
            }
            Abort(new IOException("Timed out waiting for the response headers."), true);
        }

        /// <summary>
        /// Connects over plain TCP to the first resolved address that accepts, whatever the URI
        /// scheme. This stub never sets up TLS, so an https request still goes out unencrypted.
        /// WinHttpHandler, by contrast, runs requests through WinHTTP and negotiates TLS for https
        /// URIs.
        /// </summary>
        private async Task ConnectAsync(Uri uri, CancellationToken cancellationToken)
        {
            string host = uri.DnsSafeHost;
            int port = uri.Port;
            Exception failure = null;
            IPAddress[] addresses;
            try
            {
                addresses = IPAddress.TryParse(host, out IPAddress literal)
                    ? new[] { literal }
                    : await Dns.GetHostAddressesAsync(host).ConfigureAwait(false);
            }
            catch (SocketException e)
            {
                throw new HttpRequestException($"Could not resolve {host}: {e.Message}", e);
            }

            foreach (IPAddress address in addresses)
            {
                cancellationToken.ThrowIfCancellationRequested();
                var socket = new Socket(address.AddressFamily, SocketType.Stream, ProtocolType.Tcp) { NoDelay = true };
                try
                {
                    using (cancellationToken.Register(s => ((Socket)s).Close(), socket))
                    {
                        await Task.Factory.FromAsync<IPAddress, int>(socket.BeginConnect, socket.EndConnect, address, port, null)
                            .ConfigureAwait(false);
                    }
                    cancellationToken.ThrowIfCancellationRequested();
                    if (_handler.TcpKeepAliveEnabled)
                        EnableKeepAlive(socket);
                    lock (_sync)
                    {
                        if (!_closed) // not aborted meanwhile (handler disposed)
                        {
                            _socket = socket;
                            _stream = new NetworkStream(socket, true);
                            return;
                        }
                    }
                    throw Failure();
                }
                catch (Exception e)
                {
                    socket.Close();
                    cancellationToken.ThrowIfCancellationRequested();
                    if (_closed)
                        throw;
                    failure = e;
                }
            }
            // The inner SocketException makes Grpc.Net.Client report StatusCode.Unavailable.
            failure = failure ?? new SocketException((int)SocketError.HostNotFound);
            throw new HttpRequestException($"Could not connect to {host}:{port}: {failure.Message}", failure);
        }

        // Best effort: SIO_KEEPALIVE_VALS is {on, idle time ms, interval ms}.
        private void EnableKeepAlive(Socket socket)
        {
            try
            {
                socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, true);
                var values = new byte[12];
                BitConverter.GetBytes(1u).CopyTo(values, 0);
                BitConverter.GetBytes((uint)Math.Max(1, Math.Min(_handler.TcpKeepAliveTime.TotalMilliseconds, int.MaxValue))).CopyTo(values, 4);
                BitConverter.GetBytes((uint)Math.Max(1, Math.Min(_handler.TcpKeepAliveInterval.TotalMilliseconds, int.MaxValue))).CopyTo(values, 8);
                socket.IOControl(IOControlCode.KeepAliveValues, values, null);
            }
            catch (Exception)
            {
                // Keep-alive timing is not available everywhere; plain SO_KEEPALIVE (if set) remains.
            }
        }

        private static byte[] EncodeRequestHeaders(HttpRequestMessage request)
        {
            var block = new MemoryStream();
            Uri uri = request.RequestUri;
            HpackEncoder.WriteLiteral(block, ":method", request.Method.Method);
            HpackEncoder.WriteLiteral(block, ":scheme", uri.Scheme);
            HpackEncoder.WriteLiteral(block, ":authority", uri.Authority);
            HpackEncoder.WriteLiteral(block, ":path", uri.PathAndQuery);
            EncodeHeaders(block, request.Headers);
            if (request.Content != null)
                EncodeHeaders(block, request.Content.Headers);
            return block.ToArray();
        }

        private static void EncodeHeaders(MemoryStream block, HttpHeaders headers)
        {
            foreach (KeyValuePair<string, IEnumerable<string>> header in headers)
            {
                string name = header.Key.ToLowerInvariant();
                switch (name)
                {
                    // Connection-specific headers are not allowed in HTTP/2; the length is implied by END_STREAM.
                    case "connection": case "keep-alive": case "proxy-connection": case "transfer-encoding":
                    case "upgrade": case "host": case "content-length":
                        continue;
                }
                string value = string.Join(name == "user-agent" ? " " : ", ", header.Value);
                if (name == "te" && value != "trailers")
                    continue;
                HpackEncoder.WriteLiteral(block, name, value);
            }
        }

        // ---- sending -----------------------------------------------------------------------------

        private async Task SendBodyAsync(HttpContent content)
        {
            try
            {
                await content.CopyToAsync(new RequestStream(this)).ConfigureAwait(false);
                lock (_sync)
                {
                    if (_requestEnded || _closed)
                        return;
                }
                await WriteFrameAsync(Data, FlagEndStream, StreamId, new byte[0], 0, 0).ConfigureAwait(false);
                lock (_sync)
                    _requestEnded = true;
                TryFinish();
            }
            catch (Exception e)
            {
                // The content failed (or the call was cancelled): the request cannot complete.
                Abort(e, true);
            }
        }

        // Writes body bytes as DATA frames, each within the peer's frame size and both send windows.
        private async Task SendDataAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken)
        {
            while (count > 0)
            {
                int n = 0;
                Task wait = null;
                lock (_sync)
                {
                    if (_requestEnded)
                        return; // the server reset the stream with NO_ERROR after its response: it wants no more body
                    if (_closed)
                        throw Failure();
                    long window = Math.Min(_connectionSendWindow, _streamSendWindow);
                    if (window <= 0)
                    {
                        _windowWaiter = _windowWaiter ?? NewWaiter();
                        wait = _windowWaiter.Task;
                    }
                    else
                    {
                        n = (int)Math.Min(Math.Min(window, _peerMaxFrameSize), count);
                        _connectionSendWindow -= n;
                        _streamSendWindow -= n;
                    }
                }
                if (wait != null)
                {
                    await WaitAsync(wait, cancellationToken).ConfigureAwait(false);
                    continue;
                }
                await WriteFrameAsync(Data, 0, StreamId, buffer, offset, n).ConfigureAwait(false);
                offset += n;
                count -= n;
            }
        }

        private Task WriteFrameAsync(byte type, byte flags, int streamId, byte[] payload, int offset, int count)
        {
            var frame = new MemoryStream(9 + count);
            AppendFrame(frame, type, flags, streamId, payload, offset, count);
            return WriteAsync(frame.GetBuffer(), 0, (int)frame.Length);
        }

        private async Task WriteAsync(byte[] buffer, int offset, int count)
        {
            await _writeLock.WaitAsync().ConfigureAwait(false);
            try
            {
                await _stream.WriteAsync(buffer, offset, count).ConfigureAwait(false);
            }
            finally
            {
                _writeLock.Release();
            }
        }

        private static void AppendFrame(MemoryStream frame, byte type, byte flags, int streamId, byte[] payload, int offset, int count)
        {
            frame.WriteByte((byte)(count >> 16));
            frame.WriteByte((byte)(count >> 8));
            frame.WriteByte((byte)count);
            frame.WriteByte(type);
            frame.WriteByte(flags);
            var id = new byte[4];
            WriteInt32(id, 0, streamId);
            frame.Write(id, 0, 4);
            frame.Write(payload, offset, count);
        }

        // ---- receiving ---------------------------------------------------------------------------

        private async Task ReadLoopAsync()
        {
            var header = new byte[9];
            try
            {
                while (true)
                {
                    await ReadExactAsync(header, 9).ConfigureAwait(false);
                    int length = (header[0] << 16) | (header[1] << 8) | header[2];
                    if (length > MaxFrameSize)
                        throw new IOException("HTTP/2 frame larger than SETTINGS_MAX_FRAME_SIZE.");
                    var payload = new byte[length];
                    await ReadExactAsync(payload, length).ConfigureAwait(false);
                    await OnFrameAsync(header[3], header[4], ReadInt31(header, 5), payload).ConfigureAwait(false);
                }
            }
            catch (Exception e)
            {
                // A no-op when the connection was closed on purpose.
                Abort(e as IOException ?? new IOException("HTTP/2 connection failed: " + e.Message, e), false);
            }
        }

        private async Task ReadExactAsync(byte[] buffer, int count)
        {
            for (int read = 0; read < count;)
            {
                int n = await _stream.ReadAsync(buffer, read, count - read).ConfigureAwait(false);
                if (n == 0)
                    throw new IOException("The server closed the HTTP/2 connection.");
                read += n;
            }
        }

        private async Task OnFrameAsync(byte type, byte flags, int streamId, byte[] payload)
        {
            switch (type)
            {
                case Data:
                    if (streamId == StreamId)
                        OnData(flags, payload);
                    break;

                case Headers:
                    int start = 0, end = payload.Length;
                    if ((flags & FlagPadded) != 0)
                    {
                        start = 1;
                        end -= payload[0];
                    }
                    if ((flags & FlagPriority) != 0)
                        start += 5;
                    if (end < start)
                        throw new IOException("Malformed HTTP/2 HEADERS frame.");
                    _headerBlock = new MemoryStream();
                    _headerBlock.Write(payload, start, end - start);
                    _headerBlockStream = streamId;
                    _headerBlockEndsStream = (flags & FlagEndStream) != 0;
                    if ((flags & FlagEndHeaders) != 0)
                        OnHeaderBlock();
                    break;

                case Continuation:
                    if (_headerBlock == null)
                        throw new IOException("Unexpected HTTP/2 CONTINUATION frame.");
                    _headerBlock.Write(payload, 0, payload.Length);
                    if ((flags & FlagEndHeaders) != 0)
                        OnHeaderBlock();
                    break;

                case RstStream:
                    if (streamId != StreamId)
                        break;
                    int code = ReadInt31(payload, 0);
                    bool benign;
                    lock (_sync)
                    {
                        // After a complete response, NO_ERROR only tells us to stop sending the body.
                        benign = _responseEnded && code == NoError;
                        if (benign)
                        {
                            _requestEnded = true;
                            Signal(ref _windowWaiter);
                        }
                    }
                    if (!benign)
                        throw new IOException($"The server reset the HTTP/2 stream (error code {code}).");
                    TryFinish();
                    break;

                case Settings:
                    if ((flags & FlagAck) != 0)
                        break;
                    lock (_sync)
                    {
                        for (int i = 0; i + 6 <= payload.Length; i += 6)
                        {
                            int id = (payload[i] << 8) | payload[i + 1];
                            int value = ReadInt31(payload, i + 2);
                            if (id == 4) // SETTINGS_INITIAL_WINDOW_SIZE changes the open stream's window by the difference
                            {
                                _streamSendWindow += value - _peerInitialWindow;
                                _peerInitialWindow = value;
                            }
                            else if (id == 5) // SETTINGS_MAX_FRAME_SIZE
                            {
                                _peerMaxFrameSize = value;
                            }
                        }
                        Signal(ref _windowWaiter);
                    }
                    await WriteFrameAsync(Settings, FlagAck, 0, payload, 0, 0).ConfigureAwait(false);
                    break;

                case Ping:
                    if ((flags & FlagAck) == 0)
                        await WriteFrameAsync(Ping, FlagAck, 0, payload, 0, payload.Length).ConfigureAwait(false);
                    break;

                case GoAway:
                    // A GOAWAY that still covers stream 1 lets it finish; the server then closes the connection.
                    if (ReadInt31(payload, 0) < StreamId)
                        throw new IOException($"The server closed the HTTP/2 connection (GOAWAY, error code {ReadInt31(payload, 4)}).");
                    break;

                case WindowUpdate:
                    int increment = ReadInt31(payload, 0);
                    lock (_sync)
                    {
                        if (streamId == 0)
                            _connectionSendWindow += increment;
                        else if (streamId == StreamId)
                            _streamSendWindow += increment;
                        Signal(ref _windowWaiter);
                    }
                    break;

                case PushPromise:
                    throw new IOException("Unexpected HTTP/2 PUSH_PROMISE (push is disabled).");

                // PRIORITY and unknown frame types are ignored.
            }
        }

        private void OnData(byte flags, byte[] payload)
        {
            int start = 0, end = payload.Length;
            if ((flags & FlagPadded) != 0)
            {
                start = 1;
                end -= payload.Length > 0 ? payload[0] : 0;
                if (end < start)
                    throw new IOException("Malformed HTTP/2 DATA frame.");
            }
            bool endStream = (flags & FlagEndStream) != 0;
            lock (_sync)
            {
                if (!_headersReceived || _responseEnded || _closed)
                    return;
                if (end > start)
                    _received.Enqueue(new ArraySegment<byte>(payload, start, end - start));
                _unacknowledged += payload.Length - (end - start); // padding counts against the window but is never read
                _responseEnded = endStream;
                Signal(ref _dataWaiter);
            }
            if (endStream)
                TryFinish();
        }

        private void OnHeaderBlock()
        {
            // Every block is decoded, whatever its stream, to keep the HPACK table in step with the server.
            List<KeyValuePair<string, string>> fields = _hpack.Decode(_headerBlock.GetBuffer(), 0, (int)_headerBlock.Length);
            _headerBlock = null;
            if (_headerBlockStream != StreamId)
                return;
            bool endStream = _headerBlockEndsStream;

            bool first;
            lock (_sync)
                first = !_headersReceived;
            if (first)
            {
                int status = 0;
                foreach (var field in fields)
                {
                    if (field.Key == ":status")
                        int.TryParse(field.Value, out status);
                }
                if (status < 100)
                    throw new IOException("HTTP/2 response without a valid :status.");
                if (status < 200 && !endStream)
                    return; // an interim (1xx) response; the final headers follow

                var content = new ResponseContent(new ResponseStream(this));
                var response = new HttpResponseMessage((HttpStatusCode)status)
                {
                    Version = new Version(2, 0),
                    RequestMessage = _request,
                    Content = content,
                };
                foreach (var field in fields)
                {
                    // For a trailers-only response grpc-status stays here, where Grpc.Net.Client looks first.
                    if (!field.Key.StartsWith(":", StringComparison.Ordinal)
                        && !response.Headers.TryAddWithoutValidation(field.Key, field.Value))
                        content.Headers.TryAddWithoutValidation(field.Key, field.Value);
                }
                lock (_sync)
                {
                    _headersReceived = true;
                    _responseEnded = endStream;
                }
                _responseTcs.TrySetResult(response);
            }
            else
            {
                // Trailers: filled in before the end of the body becomes visible to the reader.
                foreach (var field in fields)
                {
                    if (!field.Key.StartsWith(":", StringComparison.Ordinal))
                        _trailers.TryAddWithoutValidation(field.Key, field.Value);
                }
                lock (_sync)
                {
                    _responseEnded = true;
                    Signal(ref _dataWaiter);
                }
            }
            if (endStream)
                TryFinish();
        }

        private async Task<int> ReadAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken)
        {
            if (count == 0)
                return 0;
            while (true)
            {
                int n = 0, update = 0;
                Task wait = null;
                lock (_sync)
                {
                    if (_error != null)
                        throw Failure();
                    if (_current.Count == 0 && _received.Count > 0)
                        _current = _received.Dequeue();
                    if (_current.Count > 0)
                    {
                        n = Math.Min(count, _current.Count);
                        Buffer.BlockCopy(_current.Array, _current.Offset, buffer, offset, n);
                        _current = new ArraySegment<byte>(_current.Array, _current.Offset + n, _current.Count - n);
                        _unacknowledged += n;
                        if (_unacknowledged >= ReceiveWindow / 4 && !_responseEnded && !_closed)
                        {
                            update = _unacknowledged;
                            _unacknowledged = 0;
                        }
                    }
                    else if (_responseEnded)
                    {
                        return 0;
                    }
                    else
                    {
                        _dataWaiter = _dataWaiter ?? NewWaiter();
                        wait = _dataWaiter.Task;
                    }
                }
                if (wait != null)
                {
                    await WaitAsync(wait, cancellationToken).ConfigureAwait(false);
                    continue;
                }
                if (update > 0)
                    await SendWindowUpdateAsync(update).ConfigureAwait(false);
                return n;
            }
        }

        // Reopens the stream and connection receive windows by the bytes the reader has consumed.
        private async Task SendWindowUpdateAsync(int increment)
        {
            var value = new byte[4];
            WriteInt32(value, 0, increment);
            var frames = new MemoryStream();
            AppendFrame(frames, WindowUpdate, 0, 0, value, 0, 4);
            AppendFrame(frames, WindowUpdate, 0, StreamId, value, 0, 4);
            try
            {
                await WriteAsync(frames.GetBuffer(), 0, (int)frames.Length).ConfigureAwait(false);
            }
            catch (Exception)
            {
                // The connection is going away; the reader sees why on its next read.
            }
        }

        // ---- ending ------------------------------------------------------------------------------

        // Waits for a window or data signal; cancelling the token aborts the whole exchange.
        private async Task WaitAsync(Task wait, CancellationToken cancellationToken)
        {
            if (!cancellationToken.CanBeCanceled)
            {
                await wait.ConfigureAwait(false);
                return;
            }
            using (cancellationToken.Register(s => ((Http2Connection)s).Abort(new OperationCanceledException(cancellationToken), true), this))
                await wait.ConfigureAwait(false);
            cancellationToken.ThrowIfCancellationRequested();
        }

        /// <summary>Ends the exchange: fails pending and later reads and writes with <paramref name="error"/>
        /// (unless the response had already ended), sends RST_STREAM CANCEL if asked and the stream is still
        /// open, and closes the connection.</summary>
        internal void Abort(Exception error, bool reset)
        {
            error = error ?? new IOException("The HTTP/2 request was aborted.");
            bool sendReset;
            lock (_sync)
            {
                if (_closed)
                    return;
                _closed = true;
                if (!_responseEnded)
                    _error = error;
                sendReset = reset && _stream != null && !(_responseEnded && _requestEnded);
                Signal(ref _dataWaiter);
                Signal(ref _windowWaiter);
            }
            _responseTcs.TrySetException(error);
            _ = CloseAsync(sendReset);
        }

        // Closes the connection once the response has ended and the request body is complete.
        private void TryFinish()
        {
            lock (_sync)
            {
                if (_closed || !_responseEnded || !_requestEnded)
                    return;
                _closed = true;
            }
            _ = CloseAsync(false);
        }

        private async Task CloseAsync(bool sendReset)
        {
            try
            {
                // Best effort, and never stuck behind a blocked write.
                if (sendReset && await _writeLock.WaitAsync(1000).ConfigureAwait(false))
                {
                    try
                    {
                        var code = new byte[4];
                        WriteInt32(code, 0, Cancel);
                        var frame = new MemoryStream();
                        AppendFrame(frame, RstStream, 0, StreamId, code, 0, 4);
                        await _stream.WriteAsync(frame.GetBuffer(), 0, (int)frame.Length).ConfigureAwait(false);
                    }
                    finally
                    {
                        _writeLock.Release();
                    }
                }
            }
            catch (Exception)
            {
                // The connection may already be broken.
            }
            try
            {
                _socket?.Shutdown(SocketShutdown.Both);
            }
            catch (Exception)
            {
            }
            _socket?.Close();
            CancellationTokenRegistration registration;
            lock (_sync)
            {
                registration = _cancelRegistration;
                _cancelRegistration = default;
            }
            registration.Dispose();
            _handler.Remove(this);
        }

        private Exception Failure()
        {
            Exception error = _error;
            if (error is OperationCanceledException canceled)
                return new OperationCanceledException(canceled.Message, canceled, canceled.CancellationToken);
            if (error == null)
                return new IOException("The HTTP/2 connection is closed.");
            return new IOException(error.Message, error);
        }

        private static TaskCompletionSource<bool> NewWaiter() =>
            new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);

        private static void Signal(ref TaskCompletionSource<bool> waiter)
        {
            waiter?.TrySetResult(true);
            waiter = null;
        }

        private static int ReadInt31(byte[] b, int offset) =>
            ((b[offset] & 0x7f) << 24) | (b[offset + 1] << 16) | (b[offset + 2] << 8) | b[offset + 3];

        private static void WriteInt32(byte[] b, int offset, int value)
        {
            b[offset] = (byte)(value >> 24);
            b[offset + 1] = (byte)(value >> 16);
            b[offset + 2] = (byte)(value >> 8);
            b[offset + 3] = (byte)value;
        }

        // ---- the objects handed to HttpClient / Grpc.Net.Client ---------------------------------

        private sealed class ResponseTrailers : HttpHeaders
        {
        }

        private sealed class ResponseContent : HttpContent
        {
            private readonly ResponseStream _stream;

            public ResponseContent(ResponseStream stream)
            {
                _stream = stream;
            }

            protected override Task<Stream> CreateContentReadStreamAsync() => Task.FromResult<Stream>(_stream);

            protected override Task SerializeToStreamAsync(Stream stream, TransportContext context) => _stream.CopyToAsync(stream);

            protected override bool TryComputeLength(out long length)
            {
                length = 0;
                return false;
            }

            protected override void Dispose(bool disposing)
            {
                if (disposing)
                    _stream.Dispose();
                base.Dispose(disposing);
            }
        }

        // The response body; disposing it before the end resets the stream.
        private sealed class ResponseStream : Stream
        {
            private readonly Http2Connection _connection;

            public ResponseStream(Http2Connection connection)
            {
                _connection = connection;
            }

            public override bool CanRead => true;
            public override bool CanSeek => false;
            public override bool CanWrite => false;
            public override long Length => throw new NotSupportedException();
            public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }

            public override Task<int> ReadAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken) =>
                _connection.ReadAsync(buffer, offset, count, cancellationToken);

            public override int Read(byte[] buffer, int offset, int count) =>
                _connection.ReadAsync(buffer, offset, count, CancellationToken.None).GetAwaiter().GetResult();

            public override void Flush() { }
            public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
            public override void SetLength(long value) => throw new NotSupportedException();
            public override void Write(byte[] buffer, int offset, int count) => throw new NotSupportedException();

            protected override void Dispose(bool disposing)
            {
                if (disposing)
                    _connection.Abort(null, true);
                base.Dispose(disposing);
            }
        }

        // What the request HttpContent serializes into; every write goes out as DATA frames.
        private sealed class RequestStream : Stream
        {
            private readonly Http2Connection _connection;

            public RequestStream(Http2Connection connection)
            {
                _connection = connection;
            }

            public override bool CanRead => false;
            public override bool CanSeek => false;
            public override bool CanWrite => true;
            public override long Length => throw new NotSupportedException();
            public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }

            public override Task WriteAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken) =>
                _connection.SendDataAsync(buffer, offset, count, cancellationToken);

            public override void Write(byte[] buffer, int offset, int count) =>
                _connection.SendDataAsync(buffer, offset, count, CancellationToken.None).GetAwaiter().GetResult();

            // Frames are written straight to the socket, so there is nothing to flush.
            public override void Flush() { }
            public override Task FlushAsync(CancellationToken cancellationToken) => Task.CompletedTask;

            public override int Read(byte[] buffer, int offset, int count) => throw new NotSupportedException();
            public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
            public override void SetLength(long value) => throw new NotSupportedException();
        }
    }
}
