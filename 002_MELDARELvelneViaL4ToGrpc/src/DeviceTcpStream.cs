/*
 * Relays loopback TCP connections from local applications to one remote device over a shared
 * duplex gRPC call that carries L4DataStream messages in both directions. The constructor binds a
 * loopback listener. Start installs a call, launches the stream receive loop and an idle send
 * loop, and begins accepting clients after a short delay. Each accepted client is keyed by its
 * "address:port" and gets three tasks: a keep-alive sender, a socket reader that wraps bytes into
 * messages, and a monitor whose cleanup removes the client from every per-client dictionary. All
 * writes to the request stream go through one semaphore, and replies from the device are routed
 * back by the same key; Stop and Dispose tear the session down, and Start may be called again with
 * a new call.
 */
using Core;
using Google.Protobuf;
using Grpc.Core;
using MELDAREL.velneVia.L4ToGrpc.Classes;
using Serilog;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;

namespace MELDAREL.velneVia.L4ToGrpc
{
    /// <summary>
    /// Owns one listener and one gRPC call at a time for a single device. The device address and
    /// port are fixed at construction and written into every outgoing message.
    /// </summary>
    class DeviceTcpStream : IDisposable
    {
        /// <summary>
        /// Threshold in seconds that StreamTcpSendDummy uses to decide when a keep-alive is due for
        /// a client.
        /// </summary>
        private const int TCP_DUMMY_SEND_PERIOD = 5;        // 5s between keep-alive messages
        private const int TCP_ZOMBIE_CLEANUP_PERIOD = 60;   // 60s
        /// <summary>
        /// The monitor in HandleClientRequest ends a client whose _lastActivity entry is older than
        /// this many seconds. Both TcpClientDataReceive and StreamTcpSendDummy refresh that entry.
        /// </summary>
        private const int TCP_IDLE_TIMEOUT = 300;           // 300s (5 minutes) without activity
        private const int MAX_BUFFER_SIZE = 16 * 1024 * 1024; // 16MB

        /// <summary>
        /// Port actually bound, which may differ from the requested one. Start reassigns it when it
        /// has to create a fresh listener after Stop.
        /// </summary>
        private int _localPort;
        private readonly string _deviceAddr;
        private readonly string _devicePort;
        private TcpListener _tcpListener;
        /// <summary>
        /// Single duplex call shared by every client of this instance. Its request stream is
        /// written only while holding _streamWriteSemaphore.
        /// </summary>
        private AsyncDuplexStreamingCall<L4DataStream, L4DataStream> _dataStream;
        /// <summary>
        /// Session-wide cancellation. Each client's own source is linked to _tasksCancelTkn, so
        /// cancelling this source also ends every client's tasks.
        /// </summary>
        private CancellationTokenSource _tasksCancelSrc;
        private CancellationToken _tasksCancelTkn;
        private Task _taskStreamTcpDataSend;
        private Task _taskStreamTcpDataReceive;
        /// <summary>
        /// Together with _isStopping, makes WaitForTcpClients stop re-arming itself. Start clears
        /// both, so a stopped instance can be started again.
        /// </summary>
        private volatile bool _isDisposed = false;
        private volatile bool _isStopping = false;
        /// <summary>
        /// Clients are keyed by the local application's "address:port". The same key is used in
        /// every per-client dictionary and is rebuilt from Appaddr/Appport on inbound messages to
        /// find the socket a reply belongs to.
        /// </summary>
        private readonly ConcurrentDictionary<string, TcpClient> _tcpClients = new ConcurrentDictionary<string, TcpClient>();
        /// <summary>
        /// Cleared by Stop and by RPC failures. While it is false the sending paths skip their
        /// writes and the receive loop exits.
        /// </summary>
        private volatile bool _tcpDataStreamUp;
        private DateTime _lastSend;
        /// <summary>
        /// Per-client time of the last write to the request stream. The keep-alive loop reads it to
        /// decide when a keep-alive is due, and a missing entry ends that loop.
        /// </summary>
        private ConcurrentDictionary<string, DateTime> _lastSends;
        private ConcurrentDictionary<string, DateTime> _lastActivity; // Track activity for zombie cleanup
        /// <summary>
        /// Holds a client's keep-alive, reader and monitor tasks so cleanup can wait briefly for
        /// them.
        /// </summary>
        private ConcurrentDictionary<string, List<Task>> _clientTasks; // Track all client tasks
        private ConcurrentDictionary<string, CancellationTokenSource> _clientCancelSources; // Track individual client cancellation

        /// <summary>
        /// Raised from the receive loop after an RPC failure, carrying this instance's device
        /// address, device port and local port. By then Stop has already torn the session down.
        /// </summary>
        public event EventHandler<DeviceTcpStreamConfig> ConnectionException;
        protected virtual void OnConnectionException(DeviceTcpStreamConfig e)
        {
            if (ConnectionException != null)
            {
                ConnectionException(this, e);
            }

        }

        public string DeviceAddr { get { return _deviceAddr; } }
        public string DevicePort { get { return _devicePort; } }
        public int LocalPort { get { return _localPort; } }

        public bool DataStreamUp { get { return _tcpDataStreamUp; } }
        /// <summary>
        /// Builds a new snapshot on each read, so an object already returned does not follow later
        /// changes to the stream state.
        /// </summary>
        public DeviceL4StreamInfo StreamInfo { get { return new DeviceL4StreamInfo(_deviceAddr,
                                                                       _devicePort,
                                                                       _localPort, _tcpDataStreamUp); } }
        public bool ActiveStream { get { return _activeStream; } }
        /// <summary>
        /// Public field behind ActiveStream; Start sets it and Stop clears it.
        /// </summary>
        public volatile bool _activeStream;

        /// <summary>
        /// Port 0 lets the operating system choose a free loopback port.
        /// </summary>
        public DeviceTcpStream(AsyncDuplexStreamingCall<L4DataStream, L4DataStream> dataStream, string deviceAddress, string devicePort) : this(dataStream, deviceAddress, devicePort, 0) { }

        /// <summary>
        /// Serializes writes to _dataStream.RequestStream across the reader and keep-alive tasks of
        /// all clients, since a gRPC request stream accepts only one pending write at a time.
        /// </summary>
        private readonly SemaphoreSlim _streamWriteSemaphore = new SemaphoreSlim(1, 1);

        /// <summary>
        /// Binds the listener immediately, so a port is held and LocalPort is known before Start.
        /// Connections are only accepted once Start has run.
        /// </summary>
        public DeviceTcpStream(AsyncDuplexStreamingCall<L4DataStream, L4DataStream> dataStream, string deviceAddress, string devicePort, int localPort)
        {
            _dataStream = dataStream;
            _deviceAddr = deviceAddress;
            _devicePort = devicePort;
            // IsTcpPortInUse probes on all interfaces while this listener binds loopback only.
            // Example: requesting 5000 while another process holds it makes the listener bind an
            // OS-chosen port, and LocalPort then reports that port instead of the constructor
            // failing.
            if ((localPort != 0) && IsTcpPortInUse(localPort))
            {   // Local port maybe shall be different from requested port.
                localPort = 0; //LocalPort 0 requests automatic port assignment.
            }
            IPEndPoint tcpEndpoint = new IPEndPoint(IPAddress.Loopback, localPort);
            _tcpListener = new TcpListener(tcpEndpoint);
            _tcpListener.Start();
            // Read back after Start because, with port 0, the real port is only known once the
            // socket is bound.
            _localPort = ((IPEndPoint)_tcpListener.LocalEndpoint).Port;

        }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Only the disposing path releases anything; a call with false, as the finalizer makes,
    /// returns without touching managed objects.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
        if (disposing)
        {
            // Set before Stop so that a pending WaitForTcpClients retry sees it and does not
            // reschedule itself.
            _isDisposed = true;

            // Cancel all tasks first
            if (_tasksCancelSrc != null && !_tasksCancelSrc.IsCancellationRequested)
            {
                _tasksCancelSrc.Cancel();
            }

            // Force cleanup of all client connections
            Stop();

            // Dispose cancellation token source
            _tasksCancelSrc?.Dispose();
            // Nulled so that a later Start builds a fresh source instead of touching a disposed
            // one.
            _tasksCancelSrc = null;

            // Clean up all client resources
            var clientKeys = _tcpClients.Keys.ToList();
            // Stop has just cleared _tcpClients, so this snapshot normally finds nothing left.
            foreach (var clientKey in clientKeys)
            {
                try
                {
                    CleanupClientResourcesAsync(clientKey);
                }
                catch (Exception)
                {
                }
            }

            // Clear all collections
            _tcpClients.Clear();
            _clientTasks?.Clear();
            _clientCancelSources?.Clear();

                // Clean up TCP listener
                try
                {
                    // Stop has usually already set _tcpListener to null, in which case the
                    // null-conditional operators skip both calls.
                    _tcpListener?.Stop();
                    _tcpListener?.Server?.Dispose();
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ Dispose :: TcpListener Dispose Exception: " + ex.Message);
                }
                finally
                {
                    _tcpListener = null;
                }

                // Clean up data stream
                _dataStream?.Dispose();
                // Start installs a new call when the instance is started again.
                _dataStream = null;

                // Clean up semaphore
                try
                {
                    // Start does not recreate the semaphore, so after Dispose any send would fail
                    // with ObjectDisposedException; Start is meant only for instances that have
                    // not been disposed.
                    _streamWriteSemaphore?.Dispose();
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ Dispose :: Semaphore disposal exception: " + ex.Message);
                }

            }
        }

        ~DeviceTcpStream()
        {
            // Dispose(false) does no work here, so finalization alone releases none of this
            // instance's resources.
            Dispose(false);
        }

        /// <summary>
        /// Begins a streaming session on the given call. It cancels and discards any previous
        /// session token, replaces the per-client dictionaries and takes ownership of dataStream,
        /// disposing the call held before. It then launches the two stream loops and schedules the
        /// accept loop. Returns false only for a null call, otherwise true.
        /// </summary>
        public bool Start(AsyncDuplexStreamingCall<L4DataStream, L4DataStream> dataStream)
        {
            bool res = true;

            // Validate dataStream parameter
            if (dataStream == null)
            {
                Utils.DebugWrLn("DeviceTcpStream _ Start :: ERROR - dataStream is null");
                return false;
            }

            // Before starting new streaming we must cleanup previous streaming tasks..
            if (_tasksCancelSrc != null)
            {
                // If Stop already cancelled the old source, the old task references are simply
                // overwritten further down.
                if (!_tasksCancelSrc.IsCancellationRequested)
                {
                    _tasksCancelSrc.Cancel();
                    _taskStreamTcpDataReceive = null;
                    _taskStreamTcpDataSend = null;
                }
                _tasksCancelSrc.Dispose();
                _tasksCancelSrc = null;
            }

            //...and create an new cancelation token.
            if (_tasksCancelSrc == null)
            {
                // The cached token is what every task and every linked client source observes, so
                // it must be refreshed together with the source.
                _tasksCancelSrc = new CancellationTokenSource();
                _tasksCancelTkn = _tasksCancelSrc.Token;
            }

            // Re-initialize collections for new streaming session
            _lastActivity = new ConcurrentDictionary<string, DateTime>();
            _clientTasks = new ConcurrentDictionary<string, List<Task>>();
            _clientCancelSources = new ConcurrentDictionary<string, CancellationTokenSource>();


            // The instance owns the call: a previous call is disposed before the new one is
            // stored.
            if (_dataStream != null) { _dataStream.Dispose(); _dataStream = null; }
            _dataStream = dataStream;

            // Reset state for new streaming session
            _isDisposed = false;
            _isStopping = false;
            // Must be true before the loops start, because the receive loop exits at once while it
            // is false.
            _tcpDataStreamUp = true;
            _activeStream = true;

            // Ensure TCP listener is available
            if (_tcpListener == null)
            {
                // After Stop the listener is null, so a restart binds the same loopback port
                // again and LocalPort stays what it was.
                _tcpListener = new TcpListener(new IPEndPoint(IPAddress.Loopback, _localPort));
                _tcpListener.Start();
            }

            // System-level optimizations for streaming
            _tcpListener.Server.ReceiveBufferSize = 256 * 1024;  // Large buffer to prevent TCP blocking
            // These apply to the listening socket; HandleClientRequest sets the same sizes again
            // on every accepted socket.
            _tcpListener.Server.SendBufferSize = 256 * 1024;     // Large buffer for streaming
            _tcpListener.Server.NoDelay = true;                  // Disable Nagle's algorithm for low latency

            // Use HighPerformanceThreadManager for the streaming threads
            _taskStreamTcpDataSend = HighPerformanceThreadManager.RunCriticalAsync(
                async (token) => await StreamTcpDataSend(token).ConfigureAwait(false), 
                _tasksCancelTkn, 
                $"TCP-Send-{_deviceAddr}:{_devicePort}"
            );
            
            // Reads the device's replies and writes each one to the matching local socket.
            _taskStreamTcpDataReceive = HighPerformanceThreadManager.RunCriticalAsync(
                async (token) => await StreamTcpDataReceive(token).ConfigureAwait(false), 
                _tasksCancelTkn, 
                $"TCP-Recv-{_deviceAddr}:{_devicePort}"
            );

            _lastSend = DateTime.UtcNow;
            // Created here rather than with the other dictionaries. It must exist before accepting
            // starts, because OnClientConnected closes new clients while it is null.
            _lastSends = new ConcurrentDictionary<string, DateTime>();

            // Delay TCP client listening until streaming is fully established
            Task.Delay(100).ContinueWith(_ => WaitForTcpClients());

            // res keeps its initial value, so any non-null call yields true.
            return res;
        }

        /// <summary>
        /// Ends the session: marks the stream down, cancels all tasks, closes the listener, cleans
        /// up each client, clears the dictionaries and disposes the call. Returns true when there
        /// was no session or when teardown finished, and false only if an exception escapes the
        /// inner handlers. It can run more than once, because the cancelled source stays non-null;
        /// later calls find the listener and call already null.
        /// </summary>
        public bool Stop()
        {
            bool result = true;

            try
            {
                // Nothing has been started yet, so there is nothing to tear down.
                if (_tasksCancelSrc == null) { return true; }

                // Set stopping flag, mark the stream as down and inactive
                _isStopping = true;
                // Clearing this makes the receive loop and every client's send path stop using the
                // call.
                _tcpDataStreamUp = false;
                _activeStream = false;

                // Cancel all background tasks
                _tasksCancelSrc.Cancel();

                // Skip task waiting - tasks will terminate naturally
                // Attempting to wait on tasks can cause deadlocks and thread leaks
                try
                {
                    var tasksToWait = new List<Task>();
                    if (_taskStreamTcpDataSend != null) tasksToWait.Add(_taskStreamTcpDataSend);
                    if (_taskStreamTcpDataReceive != null) tasksToWait.Add(_taskStreamTcpDataReceive);
                    // DO NOT wait on tasks - let them terminate naturally
                }
                catch (AggregateException)
                {
                    // Expected during cancellation - tasks may throw OperationCanceledException
                }

                // Stop listening for new TCP client connections
                try
                {
                    if (_tcpListener != null)
                    {
                        // Stopping the listener also completes the pending BeginAcceptTcpClient.
                        // Its callback then finds _tcpListener null or gets
                        // ObjectDisposedException, and the follow-up WaitForTcpClients returns
                        // because _isStopping is set.
                        _tcpListener.Stop();
                    }
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ Stop :: TCP Listener Stop Exception: " + ex.Message);
                }
                finally
                {
                    // A later Start sees null here and binds a new listener.
                    _tcpListener = null;
                }

            // Clean up all TCP client connections
            var clientKeys = _tcpClients.Keys.ToList();
            // Iterates over a snapshot of the keys so the dictionary can change while the loop
            // runs. Each cleanup is waited for (it bounds its own wait at 100 ms), so it closes
            // the client's socket before the collections below are cleared.
            foreach (var clientKey in clientKeys)
            {
                try
                {
                    CleanupClientResourcesAsync(clientKey).Wait();
                }
                catch (Exception ex)
                {
                        Utils.DebugWrLn("DeviceTcpStream _ Stop :: Client cleanup exception for " + clientKey + ": " + ex.Message);
                }
            }

            // Clear all collections completely
            _tcpClients.Clear();
            _lastActivity?.Clear();
            _clientTasks?.Clear();
            _clientCancelSources?.Clear();
            _lastSends?.Clear();

                // Clean shutdown of gRPC data stream - this affects both inbound and outbound communication
                try
                {
                    // Disposing the call also cancels it if it is still running, which ends reads
                    // and writes still pending on it.
                    if (_dataStream != null)
                    {
                        _dataStream.Dispose();
                    }
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ Stop :: DataStream Dispose Exception: " + ex.Message);
                }
                finally
                {
                    _dataStream = null;
                }

                // Reset streaming state
                try
                {
                    // Normally not taken, because the source was already cancelled above.
                    if (_tasksCancelSrc != null && !_tasksCancelSrc.IsCancellationRequested)
                    {
                        _tasksCancelSrc.Cancel();
                    }
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ Stop :: CancellationTokenSource Cancel Exception: " + ex.Message);
                }
}
catch (Exception ex)
{
    Utils.DebugWrLn("DeviceTcpStream _ Stop :: EXCEPTION: " + ex.Message);
    result = false;
}

return result;
        }



        /// <summary>
        /// Arms one asynchronous accept. OnClientConnected calls back into this method from its
        /// finally block, so one accept is outstanding at a time while the listener is bound. It
        /// retries after 200 ms if the listener exists but is not bound, and after 500 ms on other
        /// errors. It stops on dispose, on stop, on a null listener or on ObjectDisposedException.
        /// </summary>
        private void WaitForTcpClients()
        {
            try
            {
                // Checked first so that retries scheduled before Stop or Dispose end here instead
                // of touching a released listener.
                if (_isDisposed || _isStopping)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ WaitForTcpClients :: Stream is disposed or stopping, stopping retries");
                    return;
                }
                
                // Check if TCP listener is ready for new connections
                if (_tcpListener != null && _tcpListener.Server != null && _tcpListener.Server.IsBound)
                {
                    Utils.DebugWrLn($"DeviceTcpStream _ WaitForTcpClients :: Listening on port {_localPort}");
                    // OnClientConnected runs when a client arrives and also when the listener is
                    // stopped while the accept is pending.
                    _tcpListener.BeginAcceptTcpClient(OnClientConnected, null);
                }
                else if (_tcpListener != null && !_isDisposed && !_isStopping)
                {
                    // Schedule retry with a small delay if listener is temporarily unavailable
                    Utils.DebugWrLn("DeviceTcpStream _ WaitForTcpClients :: TcpListener not ready, retrying in 200ms");
                    Task.Delay(200).ContinueWith(_ => WaitForTcpClients());
                }
                else
                {
                    // TcpListener is null - stop retrying as we're being disposed
                    Utils.DebugWrLn("DeviceTcpStream _ WaitForTcpClients :: TcpListener is null or disposed/stopping, stopping retries");
                }
            }
            catch (ObjectDisposedException)
            {
                // TCP listener disposed during stream restart - expected race condition
                Utils.DebugWrLn("DeviceTcpStream _ WaitForTcpClients :: TcpListener is disposed, stopping retries");
            }
            catch (Exception ex)
            {
                Utils.DebugWrLn("DeviceTcpStream _ WaitForTcpClients :: EXCEPTION: " + ex.Message);
                // Retry on other exceptions if we're not being disposed
                if (!(ex is ObjectDisposedException) && !_isDisposed && !_isStopping)
                {
                    Task.Delay(500).ContinueWith(_ => WaitForTcpClients()); // Longer delay for other exceptions
                }
            }
        }

        /// <summary>
        /// Completes the accept and registers the client under its "address:port" key with fresh
        /// send and activity timestamps, then hands it to HandleClientRequest. A key already in
        /// use, or dictionaries not yet created, make it close the new socket. The finally block
        /// always re-arms the accept, and WaitForTcpClients decides whether to continue.
        /// </summary>
        private void OnClientConnected(IAsyncResult asyncResult)
        {
            TcpClient clientSocket = null;
            try
            {
                // Ensure _tcpListener is still valid (not disposed)
                if (_tcpListener == null || _tcpListener.Server == null)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ OnClientConnected :: _tcpListener is null or disposed, skipping connection");
                    return;
                }
                
                // Throws ObjectDisposedException when the accept was completed by stopping the
                // listener.
                clientSocket = _tcpListener.EndAcceptTcpClient(asyncResult);
                if (clientSocket != null && clientSocket.Client != null && clientSocket.Client.RemoteEndPoint != null)
                {
                    Utils.DebugWrLn($"DeviceTcpStream _ OnClientConnected :: Received connection request from: {clientSocket.Client.RemoteEndPoint}");
                    string remoteAppAddr = ((IPEndPoint)clientSocket.Client.RemoteEndPoint).Address.ToString();
                    string remoteAppPort = ((IPEndPoint)clientSocket.Client.RemoteEndPoint).Port.ToString();
                    string clientKey = remoteAppAddr + ":" + remoteAppPort;

                    // Log connection at Information level for diagnostic visibility
                    Serilog.Log.Information("[Client] TCP client connected: App {ClientIp}:{ClientPort} -> Device {DeviceIp}:{DevicePort}",
                        remoteAppAddr, remoteAppPort, _deviceAddr, _devicePort);

                    // The count shown includes this new client before it is added.
                    Utils.DebugWrLn("TCP Client Connected: {0} (Active: {1})", clientKey, _tcpClients?.Count + 1 ?? 0);

                    // Null safety check and proper initialization
                    if (_tcpClients != null && _lastSends != null && _lastActivity != null)
                    {
                        // Use atomic operation to verify identity before adding
                        if (_tcpClients.TryAdd(clientKey, clientSocket))
                        {
                            // Track client creation time for zombie cleanup
                            DateTime now = DateTime.UtcNow;
                            // Both timestamps start at accept time, so the keep-alive and idle
                            // timers count from the moment of connection.
                            _lastSends.TryAdd(clientKey, now);
                            _lastActivity.TryAdd(clientKey, now);

                            // Start handling the new client connection
                            HandleClientRequest(clientSocket, remoteAppAddr, remoteAppPort);
                        }
                        else
                        {
                            Utils.DebugWrLn("DeviceTcpStream _ OnClientConnected :: Failed to add client " + clientKey + " to collection");
                            clientSocket.Close();
                        }
                    }
                    else
                    {
                        Utils.DebugWrLn("DeviceTcpStream _ OnClientConnected :: Collections are null, closing client");
                        clientSocket.Close();
                    }
                }
                else
                {
                    Utils.DebugWrLn("DeviceTcpStream _ OnClientConnected :: Can't obtain valid clientSocket for new connection request");
                }
            }
            catch (ObjectDisposedException ex)
            {
                Utils.DebugWrLn("DeviceTcpStream _ OnClientConnected :: ObjectDisposedException - TCP listener was disposed during reconnection: " + ex.Message);
                // Close client socket if accepted before disposal
                try { clientSocket?.Close(); } catch { }
            }
            catch (Exception ex)
            {
                Utils.DebugWrLn("DeviceTcpStream _ OnClientConnected :: EXCEPTION: " + ex.Message);
                // Close client socket on any error
                try { clientSocket?.Close(); } catch { }
            }
            finally
            {
                // Continue listening for additional clients (robust error handling)
                WaitForTcpClients();
            }
        }

        /// <summary>
        /// Tunes the accepted socket and creates a cancellation source linked to the session token.
        /// It then starts three tasks for this client: the keep-alive sender, the socket reader and
        /// the connection monitor. Cancelling the client source stops the first two, and the
        /// monitor's finally block is where cleanup runs for a connection it ends.
        /// </summary>
        private void HandleClientRequest(TcpClient clientSocket, string appAddr, string appPort)
        {
            string clientKey = appAddr + ":" + appPort;

            // Configure TCP socket for high performance streaming
            clientSocket.ReceiveBufferSize = 256 * 1024;  // 256KB for high-frequency data
            clientSocket.SendBufferSize = 256 * 1024;     // 256KB for high-frequency data
            clientSocket.NoDelay = true;                   // Disable Nagle's algorithm for low latency

            // Enable TCP keep-alive and set timeouts
            clientSocket.ReceiveTimeout = 120000;  // 2 minute timeout - prevents infinite hangs
            clientSocket.SendTimeout = 120000;     // 2 minute send timeout
            // Turns on operating-system TCP keep-alive probes for this socket with the system's
            // default timing.
            clientSocket.Client.SetSocketOption(SocketOptionLevel.Socket,
                                               SocketOptionName.KeepAlive, true);

            // Additional TCP-level socket options
            try
            {
                clientSocket.Client.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.TypeOfService, 10);
                clientSocket.Client.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.BlockSource, 2);
                clientSocket.Client.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.DontRoute, 0x03);
            }
            catch (Exception)
            {
                // Some socket options might not be supported on all Windows versions - that's OK
            }

            // Further socket options
            try
            {
                clientSocket.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontRoute, false);
                clientSocket.Client.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.NoDelay, true);
            }
            catch (Exception)
            {
                // Not critical
            }

            // Create individual cancellation source for this client for proper cleanup
            var clientCancelSrc = CancellationTokenSource.CreateLinkedTokenSource(_tasksCancelTkn);
            _clientCancelSources.TryAdd(clientKey, clientCancelSrc);

            // Create task list for this client
            var clientTaskList = new List<Task>();
            // The same list object is waited on by CleanupClientResourcesAsync, so every task
            // added below takes part in that wait.
            _clientTasks.TryAdd(clientKey, clientTaskList);

            // Use HighPerformanceThreadManager for the client streaming threads
            Task taskDummySend = HighPerformanceThreadManager.RunCriticalAsync(
                async (token) => await StreamTcpSendDummy(appAddr, appPort, token).ConfigureAwait(false), 
                clientCancelSrc.Token, 
                $"TCP-Dummy-{clientKey}"
            );
            clientTaskList.Add(taskDummySend);
            
            // Reads from the local socket and forwards each chunk to the device over the shared
            // call.
            Task taskTcpClientRec = HighPerformanceThreadManager.RunCriticalAsync(
                async (token) => await TcpClientDataReceive(clientSocket, appAddr, appPort, token).ConfigureAwait(false), 
                clientCancelSrc.Token, 
                $"TCP-ClientRecv-{clientKey}"
            );
            clientTaskList.Add(taskTcpClientRec);
            
            // Connection monitoring task on the thread pool
            var monitorTask = Task.Run(async () =>
            {
                Thread.CurrentThread.Priority = ThreadPriority.Normal;
                try
                {
                    Thread.CurrentThread.Name = $"TCP-Monitor-{clientKey}";
                }
                catch (InvalidOperationException)
                {
                    // Pooled thread already carries a name
                }
                try
                {

                    int checkCount = 0;
                    // Ends on its own when Stop or a new Start cancels the linked token, or when
                    // the delay below throws because of that cancel.
                    while (!clientCancelSrc.Token.IsCancellationRequested)
                    {
                        checkCount++;
                        bool shouldTerminate = false;
                        string terminateReason = "";

                        // Check if socket is disconnected
                        if (!clientSocket.Connected || clientSocket.Client == null)
                        {
                            shouldTerminate = true;
                            terminateReason = "Socket disconnected";
                        }
                        // Check for idle timeout (5 minutes with no data activity)
                        else if (_lastActivity != null && _lastActivity.TryGetValue(clientKey, out DateTime lastActivity))
                        {
                            // Example: 301 seconds since the last activity is above the 300-second
                            // limit and ends the connection, while 299 seconds lets it continue.
                            double idleSeconds = (DateTime.UtcNow - lastActivity).TotalSeconds;
                            if (idleSeconds > TCP_IDLE_TIMEOUT) // 300 seconds = 5 minutes
                            {
                                shouldTerminate = true;
                                terminateReason = $"Idle timeout ({idleSeconds:F0}s)";
                            }
                        }
                        // Check for zombie connections every 100 checks (10 seconds)
                        else if (checkCount % 100 == 0)
                        {
                            // Poll to detect half-open connections
                            try
                            {
                                // Non-blocking poll
                                if (clientSocket.Client.Poll(0, SelectMode.SelectRead))
                                {
                                    // Available data or EOF
                                    if (clientSocket.Available == 0)
                                    {
                                        // A socket that reports readable with no bytes available
                                        // means the peer has sent its close, so only this side is
                                        // still open.
                                        shouldTerminate = true;
                                        terminateReason = "Half-open connection detected";
                                    }
                                }
                            }
                            catch
                            {
                                // A poll that throws is taken as a dead socket.
                                shouldTerminate = true;
                                terminateReason = "Socket poll exception";
                            }
                        }

                        if (shouldTerminate)
                        {
                            Utils.DebugWrLn($"TCP Client Disconnected: {clientKey} (Active: {_tcpClients.Count - 1}) - Reason: {terminateReason}");
                            // Cancelling the client source stops the keep-alive and reader tasks
                            // through their tokens before cleanup runs in the finally block.
                            clientCancelSrc.Cancel();
                            break;
                        }

                        // Check frequency 100ms
                        await Task.Delay(100, clientCancelSrc.Token);
                    }
                }
                catch (OperationCanceledException)
                {
                    // Normal cancellation
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn("ConnectionMonitor exception for " + clientKey + ": " + ex.Message);
                }
                finally
                {
                // Complete cleanup when connection is lost
                await CleanupClientResourcesAsync(clientKey).ConfigureAwait(false);
                }
            });
            // Adding the monitor last means cleanup, when run by the monitor itself, waits on a
            // list that includes its own task.
            clientTaskList.Add(monitorTask);
        }

        /// <summary>
        /// Releases everything tied to one key. It waits up to 100 ms for the client's tasks,
        /// cancels and disposes the client source, closes the socket and drops the timestamps. Each
        /// step uses TryRemove, so a second call for the same key, or a key already gone, does
        /// nothing. When called from the monitor, the monitor's own task is among those awaited, so
        /// the wait always ends at the 100 ms timeout.
        /// </summary>
        private async Task CleanupClientResourcesAsync(string clientKey)
        {
            try
            {
                // Remove from task collection and wait for all to complete
                if (_clientTasks.TryRemove(clientKey, out List<Task> tasks))
                {
                    try
                    {
                        // Use Task.WhenAny with timeout instead of blocking WhenAll
                        var allTasksCompleted = Task.WhenAll(tasks);
                        // Bounds the wait: after 100 ms cleanup goes on even if tasks are still
                        // running, and those tasks then see the cancel that follows.
                        var timeoutTask = Task.Delay(100); // 100ms timeout
                        var completedTask = await Task.WhenAny(allTasksCompleted, timeoutTask).ConfigureAwait(false);

                        if (completedTask == timeoutTask)
                        {
                            // Timeout occurred, force cleanup
                            throw new TimeoutException("Tasks did not complete within timeout");
                        }
                    }
                    catch (TimeoutException)
                    {
                        Utils.DebugWrLn("Tasks timeout for client " + clientKey + " - forcing cleanup");
                    }
                    catch (Exception ex)
                    {
                        Utils.DebugWrLn("Task cleanup exception for " + clientKey + ": " + ex.Message);
                    }
                }

                // Cancel and dispose client-specific cancellation source
                if (_clientCancelSources.TryRemove(clientKey, out CancellationTokenSource cancelSrc))
                {
                    try
                    {
                        // The source may already be cancelled by the monitor. Cancelling before
                        // disposing lets any task of this client that is still running observe the
                        // cancel.
                        if (!cancelSrc.IsCancellationRequested)
                        {
                            cancelSrc.Cancel();
                        }
                        cancelSrc.Dispose();
                    }
                    catch (Exception ex)
                    {
                        Utils.DebugWrLn("CancelSrc disposal exception for " + clientKey + ": " + ex.Message);
                    }
                }

                // Remove TcpClient and dispose
                if (_tcpClients.TryRemove(clientKey, out TcpClient client))
                {
                    // Log disconnection at Information level
                    Serilog.Log.Information("[Client] TCP client disconnected: App {ClientKey}, Device {DeviceIp}:{DevicePort}",
                        clientKey, _deviceAddr, _devicePort);

                    try
                    {
                        client?.Close();
                        client?.Dispose();
                    }
                    catch (Exception ex)
                    {
                        Utils.DebugWrLn("TcpClient disposal exception for " + clientKey + ": " + ex.Message);
                    }
                }

                // Remove timestamp tracking
                _lastSends.TryRemove(clientKey, out _);
                // _lastActivity may be null after a Stop from another thread, hence the
                // null-conditional call.
                _lastActivity?.TryRemove(clientKey, out _);

            }
            catch (Exception ex)
            {
                Utils.DebugWrLn("CleanupClientResourcesAsync exception for " + clientKey + ": " + ex.Message);
            }
        }

        /// <summary>
        /// Polls every 100 ms and, once a keep-alive is due, writes a Dummy message with the client
        /// and device addresses and no data, then refreshes both timestamps. It ends when the
        /// client is missing from the dictionaries, when its socket reports disconnected, or when
        /// the token is cancelled. RPC errors other than Cancelled mark the stream down and retry
        /// after one second.
        /// </summary>
        private async Task StreamTcpSendDummy(string appAddr, string appPort, CancellationToken cancelTkn)
        {
            string cliKey = appAddr + ":" + appPort;

            while (!cancelTkn.IsCancellationRequested)
            {
                try
                {
                    // Check if client still exists in dictionary
                    if (!_tcpClients.ContainsKey(cliKey))
                    {
                        break;
                    }

                    // Get client socket
                    TcpClient tcpClient;
if (!_tcpClients.TryGetValue(cliKey, out tcpClient) || !tcpClient.Connected)
                    {
                        break;
                    }

                    // Check if keepalive is needed
                    DateTime lastSend;
                    // A missing send timestamp means cleanup has already run for this key.
                    if (!_lastSends.TryGetValue(cliKey, out lastSend))
                    {
                        break;
                    }
                    
                    double timeSinceLastSend = DateTime.UtcNow.Subtract(lastSend).TotalSeconds;
                    
                    if (timeSinceLastSend >= TCP_DUMMY_SEND_PERIOD)
                    {
                        // Check again before sending
                        if (cancelTkn.IsCancellationRequested)
                        {
                            break;
                        }

                        // Create dummy keepalive message
                        var dummyMessage = new L4DataStream
                        {
                            Appaddr = appAddr,
                            Appport = appPort,
                            Devaddr = _deviceAddr,
                            Devport = _devicePort,
                            Dummy = true  // Mark as keepalive
                        };

                        // Serialized dummy send on the shared request stream
                        if (_tcpDataStreamUp && _dataStream != null)
                        {
                            try
                            {
                                // Waits on the semaphore with the client token, so a cancelled
                                // client does not stay blocked behind a busy stream; the write
                                // itself is given no token.
                                await _streamWriteSemaphore.WaitAsync(cancelTkn).ConfigureAwait(true);
                                try
                                {
                                        await _dataStream.RequestStream.WriteAsync(dummyMessage).ConfigureAwait(true);
                                    }
                                finally
                                {
                                    // Released in finally so a failed write does not block every
                                    // other client's sends.
                                    _streamWriteSemaphore.Release();
                                }
                            }
                            catch (Exception ex)
                            {
                                // A failed write is only logged. The timestamps below are still
                                // refreshed, so the next attempt comes a full period later.
                                Utils.DebugWrLn("ZERO BUFFER: Direct dummy send failed for " + cliKey + ": " + ex.Message);
                            }
                        }

                        // Simple last send update
                        DateTime now = DateTime.UtcNow;
                        _lastSends.AddOrUpdate(cliKey, now, (key, oldValue) => now);
                        _lastActivity?.AddOrUpdate(cliKey, now, (key, oldValue) => now);

                        // Skips the 100 ms delay; the next pass finds the fresh timestamp and
                        // falls through to the delay.
                        continue;
                    }

                    // Delay with cancellation
                    await Task.Delay(100, cancelTkn).ConfigureAwait(false);
                    
                }
                catch (RpcException ex) when (ex.StatusCode == StatusCode.Cancelled)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ StreamTcpSendDummy :: RPC Cancelled");
                    break;
                }
                catch (RpcException ex) when (ex.StatusCode == StatusCode.PermissionDenied)
                {
                    // Marks the shared stream down, which also stops every other client's sends
                    // until a new Start sets it again.
                    _tcpDataStreamUp = false;
                    Utils.DebugWrLn("DeviceTcpStream _ StreamTcpSendDummy :: Permission Denied: " + ex.Message);
                    await Task.Delay(1000, cancelTkn).ConfigureAwait(true); // Longer delay for errors
                }
                catch (RpcException ex) when (ex.StatusCode == StatusCode.Unauthenticated)
                {
                    _tcpDataStreamUp = false;
                    Utils.DebugWrLn("DeviceTcpStream _ StreamTcpSendDummy :: Unauthenticated: " + ex.Message);
                    await Task.Delay(1000, cancelTkn).ConfigureAwait(true);
                }
                catch (RpcException ex)
                {
                    _tcpDataStreamUp = false;
                    Utils.DebugWrLn("DeviceTcpStream _ StreamTcpSendDummy (RPC) <" + ex.StatusCode.ToString() + "> :: RPC EXCEPTION: " + ex.Message);
                    await Task.Delay(1000, cancelTkn).ConfigureAwait(true);
                }
                catch (OperationCanceledException)
                {
                    // Raised by the delays and the semaphore wait once the client token is
                    // cancelled.
                    break;
                }
                catch (ObjectDisposedException ex)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ StreamTcpSendDummy :: Object Disposed: " + ex.Message);
                    // Raised when the call or semaphore was disposed by Stop or Dispose while this
                    // loop was still running.
                    break;
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ StreamTcpSendDummy :: UNEXPECTED EXCEPTION: " + ex.GetType().Name + " - " + ex.Message);
                    
                    // Delay that respects cancellation
                    try
                    {
                        await Task.Delay(1000, cancelTkn).ConfigureAwait(true);
                    }
                    catch (OperationCanceledException)
                    {
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Only waits in one-second steps until the session token is cancelled. The delay then
        /// throws OperationCanceledException, which the general catch logs before the loop ends.
        /// </summary>
        private async Task StreamTcpDataSend(CancellationToken cancelTkn)
        {
            while (!cancelTkn.IsCancellationRequested)
            {
                try
                {
                    await Task.Delay(1000, cancelTkn).ConfigureAwait(true);
                }
                catch (RpcException ex)
                {
                    _tcpDataStreamUp = false;
                    Stop();
                    Utils.DebugWrLn("DeviceTcpStream _ StreamTcpDataSend (RPC) <" + ex.StatusCode.ToString() + "> :: RPC EXCEPTION: " + ex.Message);
                    break;
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ StreamTcpDataSend :: EXCEPTION: " + ex.Message);
                    break;
                }
            }
        }

        /// <summary>
        /// Writes the data directly to the TCP client stream, falling back to a byte array copy on failure
        /// </summary>
        private async Task DirectTcpWriteZeroCopy(TcpClient client, ByteString dataByteString, CancellationToken cancelToken)
        {
            // Get stream once with minimal overhead
            var stream = client.GetStream();
            // ByteString.WriteTo writes synchronously, so this call holds the thread until the
            // socket accepts the bytes; only the flush is awaited.
            try
            {
                    // Write the ByteString straight to the stream
                    dataByteString.WriteTo(stream);

                await stream.FlushAsync(cancelToken).ConfigureAwait(false);
            }
            catch (Exception)
            {
                // Fallback to buffered copy only if the direct write fails
                byte[] dataBytes = dataByteString.ToByteArray(); // Only used in error case
                await stream.WriteAsync(dataBytes, 0, dataBytes.Length, cancelToken).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Reads messages from the response stream and writes each one's Data to the local socket
        /// whose key matches Appaddr:Appport. Messages for unknown or disconnected clients are
        /// dropped. Each MoveNext has a 30-second linked timeout, and a timeout just retries the
        /// read. An RpcException stops the session and raises ConnectionException; end of stream, a
        /// down stream or any other exception ends the loop.
        /// </summary>
        private async Task StreamTcpDataReceive(CancellationToken cancelTkn)
        {
            while (!cancelTkn.IsCancellationRequested)
            {
                try
                {
                    // Stop and the RPC handlers clear _tcpDataStreamUp, which ends this loop on
                    // its next pass.
                    if (!_tcpDataStreamUp || _dataStream == null) { break; }
                    
                    // Add timeout to MoveNext to prevent infinite hangs
                    bool hasNext;
                    using (CancellationTokenSource timeoutCts = CancellationTokenSource.CreateLinkedTokenSource(cancelTkn))
                    {
                        // Example: if no reply arrives within 30 s, only timeoutCts fires, the
                        // filter below sees the session token still live, and the loop goes on to
                        // the next MoveNext.
                        timeoutCts.CancelAfter(TimeSpan.FromSeconds(30)); // 30 second timeout for stream
                        try
                        {
                            hasNext = await _dataStream.ResponseStream.MoveNext(timeoutCts.Token).ConfigureAwait(true);
                        }
                        catch (OperationCanceledException) when (!cancelTkn.IsCancellationRequested)
                        {
                            // Timeout occurred - continue loop to retry
                            continue;
                        }
                    }
                    
                    if (hasNext)
                    {
                        L4DataStream message = _dataStream.ResponseStream.Current;
                        ByteString dataByteString = message.Data;
                        // Same key format that OnClientConnected builds, so a reply reaches the
                        // socket that the matching request came from.
                        string cliKey = message.Appaddr + ":" + message.Appport;

                        if (_tcpClients.TryGetValue(cliKey, out TcpClient tcpClient) &&
                            tcpClient.Connected)
                        {
                            // Write the received data directly to the TCP client

                            await DirectTcpWriteZeroCopy(tcpClient, dataByteString, cancelTkn).ConfigureAwait(false);

                                    // A message with empty Data writes nothing to the socket and
                                    // is only logged as the device closing its side.
                                    if (dataByteString.Length == 0)
                                    {
                                        // This is normal end of TCP connection...
                                        Utils.DebugWrLn("DeviceTcpStream _ StreamTcpDataReceive :: Remote TCP connection closed");
                                    }
                                    // Normal - data written successfully
                        }
                        else
                        {
                            // Client not found or not connected - normal during shutdown
                        }
                    }
                    else
                    {
                        // MoveNext returning false means the server finished the call, and this
                        // loop then ends without stopping the session.
                        Utils.DebugWrLn("DeviceTcpStream _ StreamTcpDataReceive :: Stream closed by server");
                        break;
                    }
                }
                catch (RpcException ex) when (!cancelTkn.IsCancellationRequested)
                {
                    // A call cancelled by Stop is not a lost connection: it ends the loop through
                    // the catch below. Stop runs on this loop's own thread and cancels the token
                    // the loop checks, so the while condition ends the loop after the event is
                    // raised.
                    _tcpDataStreamUp = false;
                    Stop();
                    // Raised after Stop, so subscribers see the session already torn down;
                    // LocalPort here is the port the stopped listener used.
                    OnConnectionException(new DeviceTcpStreamConfig(_deviceAddr, Int32.Parse(_devicePort), _localPort));
                    Utils.DebugWrLn("DeviceTcpStream _ StreamTcpDataReceive (RPC) <" + ex.StatusCode.ToString() + "> :: RPC EXCEPTION: " + ex.Message);
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ StreamTcpDataReceive :: EXCEPTION: " + ex.Message);
                    break;
                }
            }
        }

        /// <summary>
        /// Reads from the local socket into a buffer rented from TransparentBufferManager with a
        /// requested size of 8192. Each chunk is wrapped in an L4DataStream and written under the
        /// semaphore. End of stream closes the socket; resets, aborts, cancellation and any other
        /// exception end the loop. The buffer is returned in finally whatever the exit path.
        /// </summary>
        private async Task TcpClientDataReceive(TcpClient clientSocket, string appAddr, string appPort, CancellationToken cancelTkn)
        {
            string cliKey = appAddr + ":" + appPort;

            // Rent the receive buffer
            byte[] buffer = TransparentBufferManager.RentOptimal(8192, isTcpOperation: false);
            byte[] originalBuffer = buffer; // Keep reference to original buffer

            try
            {
            while (!cancelTkn.IsCancellationRequested)
            {
                try
                {
                    // Check connection status before attempting read
                    if (!clientSocket.Connected || clientSocket.Client == null)
                    {
                        Utils.DebugWrLn("DeviceTcpStream _ TcpClientDataReceive :: Client " + cliKey + " disconnected - Terminating immediately");
                        break;
                    }

                    // Reads at most buffer.Length bytes, and a read can return fewer. Each chunk
                    // is forwarded as it arrives, with no framing added.
                    int bytesRead = await clientSocket.GetStream().ReadAsync(buffer, 0, buffer.Length, cancelTkn).ConfigureAwait(true);
                    
                    // Zero bytes means the application closed its side. Closing the socket here
                    // makes the monitor see a disconnected client and run cleanup.
                    if (bytesRead == 0)
                    {
                        Utils.DebugWrLn("DeviceTcpStream _ TcpClientDataReceive :: 0 bytes read, Did client close tcp connection?");
                        clientSocket.Close();
                        break;
                    }

                    // Pure streaming - no accumulation to prevent buffer overflow on weak connections
                    ByteString dataByteString = ByteString.CopyFrom(buffer, 0, bytesRead);
                    
                    // ByteString.CopyFrom above copied the bytes, so the next read may overwrite
                    // buffer while this message is still queued.
                    L4DataStream grpcMessage = new L4DataStream
                    {
                        Appaddr = appAddr,
                        Appport = appPort,
                        Devaddr = _deviceAddr,
                        Devport = _devicePort,
                        Data = dataByteString,
                        Dummy = false
                    };

                    // One timestamp serves both activity and last send, so a data write also
                    // postpones the next keep-alive for this client.
                    DateTime now = DateTime.UtcNow;

                    // Track data activity for zombie cleanup
                    if (_lastActivity?.TryGetValue(cliKey, out DateTime oldActivity) ?? false)
                    {
                        // TryUpdate succeeds only if the value is still oldActivity. A concurrent
                        // update from the keep-alive loop makes it fail and leaves that loop's
                        // equally recent time.
                        _lastActivity.TryUpdate(cliKey, now, oldActivity);
                    }
                    else
                    {
                        // Re-creates the entry if cleanup removed it while a read was pending.
                        _lastActivity?.TryAdd(cliKey, now);
                    }

                    // Serialized send on the shared request stream
                    if (_tcpDataStreamUp && _dataStream != null)
                    {
                        try
                        {
                            // A cancellation during this wait is caught by the inner handler
                            // below, and the while condition then ends the loop.
                            await _streamWriteSemaphore.WaitAsync(cancelTkn).ConfigureAwait(true);
                            try
                            {
                                    await _dataStream.RequestStream.WriteAsync(grpcMessage).ConfigureAwait(true);

                                // Update last send timestamp
                                _lastSends.AddOrUpdate(cliKey, now, (key, oldValue) => now);

                                    // A continue inside try still runs the finally, so the
                                    // semaphore is released before the next read.
                                    continue;
                                }
                            finally
                            {
                                _streamWriteSemaphore.Release();
                            }
                        }
                        catch (Exception ex)
                        {
                            // Logged only; the loop goes on to read the next chunk.
                            Utils.DebugWrLn("ZERO BUFFER: Direct send failed for " + cliKey + ": " + ex.Message);
                            continue;
                        }
                    }
                }
                catch (OperationCanceledException)
                {
                    // Raised by ReadAsync once the client token is cancelled by the monitor, Stop
                    // or a new Start.
                    break;
                }
                catch (SocketException sockEx) when (sockEx.SocketErrorCode == SocketError.ConnectionReset)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ TcpClientDataReceive :: Connection reset: " + sockEx.Message);
                    // Leaving the loop lets the finally return the buffer, and the monitor notices
                    // the dead socket and cleans up.
                    break; // Exit immediately - device has actually closed the connection
                }
                catch (SocketException sockEx) when (sockEx.SocketErrorCode == SocketError.ConnectionAborted)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ TcpClientDataReceive :: Connection aborted: " + sockEx.Message);
                    break; // Exit immediately - device has actually closed the connection
                }
                catch (IOException ioEx) when (ioEx.InnerException is SocketException innerSocketEx && 
                    (innerSocketEx.SocketErrorCode == SocketError.ConnectionReset || 
                     innerSocketEx.SocketErrorCode == SocketError.ConnectionAborted))
                {
                    Utils.DebugWrLn("DeviceTcpStream _ TcpClientDataReceive :: Connection reset/aborted (IO): " + ioEx.Message);
                    break; // Exit immediately - device has actually closed the connection
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn("DeviceTcpStream _ TcpClientDataReceive :: EXCEPTION: " + ex.Message);
                    break; // Exit on any exception
                }
            }
            } // End main try block
            finally
            {
                // Return the TCP buffer
                try
                {
                    // Returns the array this method rented, after the loop has stopped using it.
                    TransparentBufferManager.Return(originalBuffer, isTcpOperation: false);
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn($"TcpClientDataReceive buffer cleanup error: {ex.Message}");
                }
            }
        }

        /// <summary>
        /// Probes a port by binding a listener on all interfaces and stopping it at once. A
        /// SocketException from Start, for whatever bind reason, reports true. Port 0 always binds,
        /// so it reports false. The result can be out of date as soon as it is returned, since the
        /// probe listener is released before the caller binds.
        /// </summary>
        public static bool IsTcpPortInUse(int port)
        {
            bool isInUse = false;
            TcpListener tcpListener = null;
            try
            {
                tcpListener = new TcpListener(IPAddress.Any, port);
                tcpListener.Start();
                tcpListener.Stop();
            }
            catch (SocketException)
            {
                // Any bind failure counts as in use, not only an address conflict.
                isInUse = true;
            }
            finally
            {
                if (tcpListener != null && tcpListener.Server != null)
                {
                    try
                    {
                        tcpListener.Stop();
                        tcpListener.Server.Close();
                        tcpListener.Server.Dispose();
                    }
                    catch { }
                }
            }
            return isInUse;
        }


        

    }
}
