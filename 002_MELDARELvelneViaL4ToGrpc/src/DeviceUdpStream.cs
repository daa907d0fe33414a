/*
 * Bridges one local UDP socket to a two-way gRPC call of L4DataStream messages for a single device
 * address and port. Start takes a call that is already open and launches three loops: one writes a
 * keepalive every five seconds, one reads device replies and sends each payload as a datagram to
 * the app endpoint named in the message, and one reads local datagrams and writes them to the
 * call, tagged with their sender. Both writing loops share a semaphore, so only one write is in
 * flight at a time. All loops share one cancellation token, the two stream flags and a consecutive
 * RPC error counter. A monitor polls every 500 ms and cancels the whole session once any loop ends
 * or the stream is marked down. Stop and Dispose cancel the session, wait briefly for the monitor
 * and close the socket.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using Grpc.Core;


namespace MELDAREL.velneVia.L4ToGrpc
{
    /// <summary>
    /// Owns its UdpClient, its cancellation source and the write semaphore. The duplex call passed
    /// to Start is also disposed by this class, either on the next Start or on Dispose, so the
    /// caller must not keep using it after handing it over.
    /// </summary>
    public class DeviceUdpStream : IDisposable
    {
        // Constants
        private const int MAX_UDP_BUFFER_SIZE = 16777216;              // 16MB

        // Instance variables
        private readonly int _localPort;
        private readonly string _deviceAddr;
        /// <summary>
        /// The device port is kept as text. It is copied into Devport of every outgoing message and
        /// into log lines, and is never parsed here.
        /// </summary>
        private readonly string _devicePort;
        private UdpClient _udpClient = null;                        // Cliente UDP para recibir datos del dispositivo
        /// <summary>
        /// Stays null until Start stores a call. Both writing loops check it for null before they
        /// write.
        /// </summary>
        private AsyncDuplexStreamingCall<Core.L4DataStream, Core.L4DataStream> _dataStream = null;   // Referencia externa
        /// <summary>
        /// There is one source per session, and Start replaces it. The three loops and the monitor
        /// all watch its token, so a single Cancel stops every one of them together.
        /// </summary>
        private CancellationTokenSource _tasksCancelSrc = null;
        private CancellationToken _tasksCancelTkn;
        private Task _taskUdpStreamDataSend = null;
        private Task _taskUdpStreamDataReceive = null;
        private Task _taskUdpClientDataReceive = null;
        /// <summary>
        /// Start stores the monitor task so that Start and Stop can wait up to 1000 ms for it to
        /// finish before they drop the session.
        /// </summary>
        private Task _taskMonitor = null;                           // <-- Task Monitor para detectar tasks que mueren
        /// <summary>
        /// Any loop that gives up on the call clears this flag, and every message read from the
        /// device sets it again. While it is false the two writers skip writing, and the monitor
        /// treats false as a reason to shut the whole session down.
        /// </summary>
        private volatile bool _udpDataStreamUp = false;         // <-- El indicador de Stream está operativo
        /// <summary>
        /// Start sets this flag; Stop and the monitor clear it. StreamDataReceive and the monitor
        /// exit their loops once it is false.
        /// </summary>
        public volatile bool _activeStream = false;             // <-- El indicador de Stream actualmente activo (en uso)
        /// <summary>
        /// Shared by StreamDataSend and StreamDataReceive. Only Start and a successful keepalive
        /// write reset it. Example: 6 Unavailable errors in the send loop plus 4 Unavailable or
        /// Internal errors in the receive loop, with no good keepalive in between, reach 10, and
        /// whichever loop hits 10 closes the stream.
        /// </summary>
        private int _consecutiveRpcErrors = 0;                  // Contador de errores RPC consecutivos
        private const int MAX_CONSECUTIVE_RPC_ERRORS = 10;      // Máximo de errores antes de cerrar stream

        // PROPIEDADES PÚBLICAS
        public string DeviceAddr { get { return _deviceAddr; } }
        public string DevicePort { get { return _devicePort; } }
        public int LocalPort { get { return _localPort; } }
        public bool DataStreamUp { get { return _udpDataStreamUp; } }

        // PROPIEDAD PARA ACCESO SEGURO (Solo lectura de metadatos)
        public Classes.DeviceL4StreamInfo StreamInfo
        {
            // Builds a new snapshot on every read, so a copy kept by a caller does not follow
            // later changes to the stream flag.
            get { return new Classes.DeviceL4StreamInfo(_deviceAddr, _devicePort, _localPort, _udpDataStreamUp); }
        }

        // PROPIEDAD INDICADORA DE STREAM ACTIVO (EN USO)
        public bool ActiveStream { get { return _activeStream; } }

        // Contructors
        public DeviceUdpStream(string deviceAddress, string devicePort)
            : this(deviceAddress, devicePort, 0) { }

        // Semáforo para sincronizar escrituras al stream (gRPC requiere escrituras secuenciales)
        private readonly SemaphoreSlim _streamWriteSemaphore = new SemaphoreSlim(1, 1);

        /// <summary>
        /// Binds the socket at once, so the local port is fixed before Start. If a nonzero
        /// requested port is already bound elsewhere, the port falls back to 0 and the OS picks
        /// one. The real bound port is then read back into _localPort. Example: port 5000 is busy,
        /// so the socket binds to 0, the OS picks a free port, and LocalPort reports that port
        /// rather than 5000.
        /// </summary>
        public DeviceUdpStream(string deviceAddress, string devicePort, int localPort)
        {
            _dataStream = null;                                     // Inicializar referencia externa
            
            // Llenar instancia de configuración para facilitar referencia
            _deviceAddr = deviceAddress;
            _devicePort = devicePort;

            // Limpieza del puerto local
            if (localPort != 0 && IsUdpPortInUse(localPort)) { localPort = 0; }

            // Inicializar cliente UDP
            _udpClient = new UdpClient(localPort, AddressFamily.InterNetwork);
            // Sets both socket buffers to 262144 bytes (256 KiB). Start sets them again on the
            // same socket.
            _udpClient.Client.ReceiveBufferSize = 262144;
            _udpClient.Client.SendBufferSize = 262144;
            
            // Obtener el puerto local donde el OS ha asociado el UdpClient
            // Si localPort ya se seteó en _udpClient, entonces localPort será el mismo que _udpClient.Client.LocalEndPoint.Port
            _localPort = ((IPEndPoint)_udpClient.Client.LocalEndPoint).Port;

            // No crear el stream aquí - se recibe por referencia en Start()
        }

        // Implementar IDisposable para gestionar recursos
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only the managed branch does any work; the finalizer passes false and releases nothing.
        /// The order is cancel, then Stop, then the call, the semaphore and the cancellation
        /// source, so the loops see cancellation before the objects they use are disposed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Eliminar cualquier recurso administrado
                if (_tasksCancelSrc != null && _tasksCancelSrc.IsCancellationRequested == false) { _tasksCancelSrc.Cancel(); }
                // Stop waits for the monitor and closes the socket, leaving _udpClient null, so
                // the socket close on the next line then finds nothing to close.
                Stop();

                // Cerrar cliente UDP
                if (_udpClient != null) { _udpClient.Close(); _udpClient.Dispose(); _udpClient = null; }
                
                // Dispose de la referencia externa
                if (_dataStream != null) { _dataStream.Dispose(); _dataStream = null; }
                
                // Dispose del semáforo
                try { _streamWriteSemaphore?.Dispose(); }
                catch (Exception ex) { Utils.DebugWrLn("DeviceUdpStream _ Dispose :: Semaphore disposal exception: " + ex.Message); }
                
                if (_tasksCancelSrc != null) { _tasksCancelSrc.Dispose(); _tasksCancelSrc = null; }
            }
        }

        /// <summary>
        /// Runs Dispose(false), which does nothing here. Only an explicit Dispose releases the
        /// call, the semaphore and the cancellation source.
        /// </summary>
        ~DeviceUdpStream()
        {
            Dispose(false);
        }

        /// <summary>
        /// Returns false only when dataStream is null; every other path returns true after the
        /// loops are launched. Calling it on a running instance first tears the previous session
        /// down, then starts a new one on a new socket bound to the same local port.
        /// </summary>
        public bool Start(AsyncDuplexStreamingCall<Core.L4DataStream, Core.L4DataStream> dataStream)
        {
            bool startSuccess = true;
            
            Utils.DebugWrLn($"UDP Stream Starting: {_deviceAddr}:{_devicePort} (Local: {_localPort})");

            // 1. VALIDACIÓN DE ENTRADA
            if (dataStream == null)
            {
                Utils.DebugWrLn("DeviceUdpStream _ Start :: ERROR - dataStream is null");
                return false;
            }

            // 2. LIMPIEZA DE RECURSOS ANTERIORES (Con Timeout y Check de Estado)
            if (_tasksCancelSrc != null)
            {
                // Si no ha sido cancelado explícitamente, lo cancelamos.
                if (!_tasksCancelSrc.IsCancellationRequested)
                {
                    // Cancelling first makes the old loops and the old monitor leave their waits.
                    // Only the monitor is awaited, for at most 1000 ms. The three old loop tasks
                    // are not awaited, so one may still be finishing while the new session starts.
                    _tasksCancelSrc.Cancel();

                    // Esperamos a que el TaskMonitor termine con un TIMEOUT (Evita bloqueos infinitos)
                    if (_taskMonitor != null)
                    {
                        try
                        {
                            // Wait(1000) returns false on timeout, and the code then carries on.
                            // An AggregateException from a cancelled or faulted monitor is
                            // swallowed, because the old session is being discarded either way.
                            if (!_taskMonitor.Wait(1000)) 
                            {
                                Utils.DebugWrLn("DeviceUdpStream _ Start :: Old TaskMonitor timeout - continuing anyway");
                            }
                        }
                        catch (AggregateException) { /* Ignorar excepciones de cancelación */ }
                    }

                    // The old receive loop still waits on the socket: closing it ends that wait,
                    // so the loop cannot take a datagram meant for the new session, and a new
                    // socket is bound to the same port below.
                    _udpClient?.Close();
                    _udpClient = null;

                    // Limpiar referencias antiguas
                    _taskUdpStreamDataReceive = null;
                    _taskUdpStreamDataSend = null;
                    _taskUdpClientDataReceive = null;
                    _taskMonitor = null;
                }
                
                // Liberar el token source anterior
                _tasksCancelSrc.Dispose();
                _tasksCancelSrc = null;
            }

            // 3. PREPARAR NUEVA SESIÓN
            // Solo creamos uno nuevo si no existe (o si fue disposed arriba)
            if (_tasksCancelSrc == null)
            {
                // A new source is required because a cancelled source cannot be reset. Its token
                // is stored in _tasksCancelTkn; the monitor reads that field, and the same token
                // is passed to each loop launch below.
                _tasksCancelSrc = new CancellationTokenSource();
                _tasksCancelTkn = _tasksCancelSrc.Token;
            }

            // Limpieza de referencia antigua
            if (_dataStream != null)
            {
                // Disposing the call held from the prior session ends that call's streams for any
                // old loop still reading or writing it.
                _dataStream.Dispose();
                _dataStream = null;
            }

            // Configurar nuevos datos
            _dataStream = dataStream;
            // Both flags and the error counter are set before any loop or the monitor starts. The
            // monitor would otherwise see _udpDataStreamUp false on its first check and close the
            // new session at once, and the writers would skip their writes.
            _udpDataStreamUp = true;
            _activeStream = true;
            _consecutiveRpcErrors = 0;

            // Configurar Socket: Stop or the teardown above closed the previous one, so a restart
            // binds the same local port again.
            _udpClient ??= new UdpClient(_localPort, AddressFamily.InterNetwork);
            _udpClient.Client.ReceiveBufferSize = 262144;
            _udpClient.Client.SendBufferSize = 262144;

            // 4. LANZAMIENTO DE TAREAS
            _taskUdpStreamDataSend = Classes.HighPerformanceThreadManager.RunCriticalAsync(
                async (token) => await StreamDataSend(token).ConfigureAwait(false), 
                _tasksCancelTkn, 
                $"UDP-Send-{_deviceAddr}:{_devicePort}"
            );

            // Each loop is launched under the session token, with a name built from the device
            // address and port. The returned tasks are kept so the monitor can notice a loop that
            // ends on its own.
            _taskUdpStreamDataReceive = Classes.HighPerformanceThreadManager.RunCriticalAsync(
                async (token) => await StreamDataReceive(token).ConfigureAwait(false), 
                _tasksCancelTkn, 
                $"UDP-StreamRecv-{_deviceAddr}:{_devicePort}"
            );

            // The monitor is started only after all three tasks are stored. It tests each task
            // with ?.IsCompleted, and a task that is still null would read as running and never
            // trip the check.
            _taskUdpClientDataReceive = Classes.HighPerformanceThreadManager.RunCriticalAsync(
                async (token) => await UdpClientDataReceive(token).ConfigureAwait(false), 
                _tasksCancelTkn, 
                $"UDP-ClientRecv-{_deviceAddr}:{_devicePort}"
            );

            // 5. INICIAR MONITOR
            StartTaskMonitor();
            
            return startSuccess;
        }

        /// <summary>
        /// Returns true unless an exception escapes the steps below. It does not dispose the duplex
        /// call; Dispose or the next Start does that. It leaves _udpClient null, so the instance
        /// has no socket until the next Start binds its local port again.
        /// </summary>
        public bool Stop()
        {
            bool result = true;
            DateTime stopTime = DateTime.Now;
            
            Utils.DebugWrLn($"DeviceUdpStream _ Stop :: Deteniendo para {_deviceAddr}:{_devicePort}");

            try
            {
                // 1. Enviar señal de cancelación primero
                if (_tasksCancelSrc?.IsCancellationRequested == false) { _tasksCancelSrc.Cancel(); }

                // 2. Marcar como inactivo
                _activeStream = false;
                // Both flags are cleared before waiting, so the monitor's loop condition fails at
                // its next check even if its Delay has not yet seen the cancellation.
                _udpDataStreamUp = false;

                // 3. Esperar a que TaskMonitor termine con timeout
                if (_taskMonitor != null)
                {
                    try 
                    { 
                        // Waits at most 1000 ms. A timeout is logged and shutdown continues. An
                        // AggregateException, raised when the monitor ended through cancellation,
                        // is ignored.
                        if (!_taskMonitor.Wait(1000))
                        {
                            Utils.DebugWrLn("DeviceUdpStream _ Stop :: TaskMonitor timeout - continuing anyway");
                        }
                    }
                    catch (AggregateException) 
                    { 
                        // TaskMonitor fue cancelado - esto es normal
                    }
                }

                // 4. Cerrar socket con manejo de excepciones ligeras
                try
                {
                    // El bloque 'finally' SIEMPRE se ejecuta, incluso si hay una excepción.
                    // Sin embargo, no puede atrapar excepciones críticas de sistema (StackOverflow), lo cual es correcto.
                    if (_udpClient != null) { _udpClient.Close(); }
                }
                catch (Exception exClose) 
                { 
                    // Logueamos el error, pero la limpieza está garantizada debajo
                    Utils.DebugWrLn($"DeviceUdpStream _ Stop :: UDP Client Close Exception: {exClose.Message}"); 
                }
                finally
                {
                    // Esto se ejecuta siempre - Liberación domada de recursos
                    _udpClient = null;
                }

                // 5. Limpiar referencias
                _taskUdpStreamDataSend = null;
                // The loop tasks are only dropped, not awaited. UdpClientDataReceive, whose
                // ReceiveAsync takes no token, is released by the socket close above and then
                // exits at its cancellation check.
                _taskUdpStreamDataReceive = null;
                _taskUdpClientDataReceive = null;
                _taskMonitor = null;

                var stopDuration = DateTime.Now - stopTime;
                
            }
            catch (Exception)
            {
                // Error crítico al detener - retornamos false
                result = false;
            }

            return result;
        }


        /// <summary>
        /// Keepalive loop. It wakes about once a second and writes a message with Dummy set and
        /// empty app fields. It writes only when at least 5000 ms have passed since the last
        /// successful write, the stream is up and a call is set. lastKeepAlive starts at loop
        /// entry, so the first keepalive goes out about 5 s after Start. A failed write leaves
        /// lastKeepAlive unchanged, so the next tick tries again.
        /// </summary>
        private async Task StreamDataSend(CancellationToken cancelTkn)
        {
            DateTime startTime = DateTime.Now;
            int loopCount = 0;
            string exitReason = "Unknown";
            DateTime lastKeepAlive = DateTime.UtcNow;
            
            while (cancelTkn.IsCancellationRequested == false)
            {
                try
                {
                    loopCount++;
                    
                    // Enviar keepalive SOLO si stream está activo Y data stream está up
                    var now = DateTime.UtcNow;
                    // Elapsed time uses UtcNow on both sides, so a local clock change does not
                    // shift the 5000 ms interval.
                    var timeSinceLastKeepAlive = now.Subtract(lastKeepAlive);
                    
                    // Solo mandar keepalive si stream está operativo Y han pasado 5+ segundos
                    if (timeSinceLastKeepAlive.TotalMilliseconds >= 5000.0 && _udpDataStreamUp && _dataStream != null)
                    {
                        // Enviar mensaje keepalive con flag Dummy = true
                        var keepalive = new Core.L4DataStream
                        {
                            Dummy = true,
                            Devaddr = _deviceAddr,
                            Devport = _devicePort,
                            Appaddr = string.Empty,
                            Appport = string.Empty
                        };
                        
                        // Sincronizar escritura con semáforo
                        await _streamWriteSemaphore.WaitAsync(cancelTkn).ConfigureAwait(true);
                        // UdpClientDataReceive takes the same semaphore, because the gRPC request
                        // stream accepts only one pending write at a time. Releasing in finally
                        // keeps a failed write from blocking the other writer.
                        try
                        {
                            await _dataStream.RequestStream.WriteAsync(keepalive).ConfigureAwait(true);
                            lastKeepAlive = DateTime.UtcNow;
                            // Resets the error counter shared with StreamDataReceive. The
                            // ten-error limit therefore counts failures across both loops since
                            // the last good keepalive.
                            _consecutiveRpcErrors = 0;
                            
                            // loopCount rises once per ~1 s tick, while keepalives go out about
                            // every fifth tick (ticks 6, 11, 16 and so on). Only a send on a tick
                            // that is a multiple of 12 is logged, so the first logged send is near
                            // tick 36, about a minute in.
                            if (loopCount % 12 == 0)
                            {
                                Utils.DebugWrLn($"UDP keepalive sent to {_deviceAddr}:{_devicePort}");
                            }
                        }
                        finally
                        {
                            _streamWriteSemaphore.Release();
                        }
                    }
                    
                    // Delay entre keepalives (1 segundo para mejor responsividad)
                    await Task.Delay(1000, cancelTkn).ConfigureAwait(true);
                }
                catch (RpcException ex) when (ex.StatusCode == StatusCode.Cancelled)
                {
                    // Cancelled is treated as a normal end and leaves _udpDataStreamUp unchanged.
                    // The monitor still closes the session, because this task has now completed.
                    exitReason = "RPC Cancelled";
                    Utils.DebugWrLn($"StreamDataSend :: RPC Cancelled");
                    break;
                }
                catch (RpcException ex) when (ex.StatusCode == StatusCode.PermissionDenied)
                {
                    exitReason = "RPC Permission Denied";
                    // Clearing the flag stops UdpClientDataReceive from writing and tells the
                    // monitor to shut the session down.
                    _udpDataStreamUp = false;
                    Serilog.Log.Warning("[UDP Stream] Send permission denied for {DeviceAddr}:{DevicePort} - Closing stream: {Error}", _deviceAddr, _devicePort, ex.Message);
                    Utils.DebugWrLn($"StreamDataSend :: Permission Denied - CERRANDO STREAM: {ex.Message}");
                    break;
                }
                catch (RpcException ex) when (ex.StatusCode == StatusCode.Unauthenticated)
                {
                    exitReason = "RPC Unauthenticated";
                    _udpDataStreamUp = false;
                    Serilog.Log.Warning("[UDP Stream] Send unauthenticated for {DeviceAddr}:{DevicePort} - Closing stream: {Error}", _deviceAddr, _devicePort, ex.Message);
                    Utils.DebugWrLn($"StreamDataSend :: Unauthenticated - CERRANDO STREAM: {ex.Message}");
                    break;
                }
                catch (RpcException ex) when (ex.StatusCode == StatusCode.Unavailable || ex.StatusCode == StatusCode.DeadlineExceeded)
                {
                    // Unavailable and DeadlineExceeded count as transient. Each one raises the
                    // shared counter and retries after 1 s, and the write that takes the counter
                    // to 10 ends the loop instead.
                    _consecutiveRpcErrors++;
                    
                    if (_consecutiveRpcErrors >= MAX_CONSECUTIVE_RPC_ERRORS)
                    {
                        exitReason = $"Too many consecutive errors ({_consecutiveRpcErrors})";
                        _udpDataStreamUp = false;
                        Utils.DebugWrLn($"StreamDataSend :: TOO MANY ERRORS ({_consecutiveRpcErrors}) - CONEXIÓN MUERTA - CERRANDO: {ex.StatusCode}");
                        break;
                    }
                    
                    Utils.DebugWrLn($"StreamDataSend :: Temporary error {ex.StatusCode} ({_consecutiveRpcErrors}/{MAX_CONSECUTIVE_RPC_ERRORS}) - RETRYING: {ex.Message}");
                    await Task.Delay(1000, cancelTkn).ConfigureAwait(true);
                    continue;
                }
                catch (RpcException ex)
                {
                    // Any other status code is fatal for the send side and marks the stream down.
                    exitReason = $"RPC Exception: {ex.StatusCode}";
                    _udpDataStreamUp = false;
                    Serilog.Log.Error("[UDP Stream] Send RPC exception {StatusCode} for {DeviceAddr}:{DevicePort} - Closing stream: {Error}", ex.StatusCode, _deviceAddr, _devicePort, ex.Message);
                    Utils.DebugWrLn($"StreamDataSend :: RPC Exception {ex.StatusCode} - CERRANDO STREAM: {ex.Message}");
                    break;
                }
                catch (OperationCanceledException)
                {
                    // WaitAsync or Task.Delay raise this once the session token is cancelled. It
                    // is the usual way this loop ends on Stop or on a monitor shutdown.
                    exitReason = "OperationCanceledException";
                    Utils.DebugWrLn($"StreamDataSend :: Operation Cancelled");
                    break;
                }
                catch (ObjectDisposedException disposeEx)
                {
                    exitReason = "ObjectDisposedException";
                    Utils.DebugWrLn($"StreamDataSend :: Object Disposed: {disposeEx.Message}");
                    break;
                }
                catch (Exception ex)
                {
                    // Any other exception is logged, and the loop keeps running after a 1 s pause
                    // that is not tied to the token.
                    exitReason = $"Exception: {ex.GetType().Name}";
                    Utils.DebugWrLn($"StreamDataSend :: UNEXPECTED EXCEPTION: {ex.GetType().Name} - {ex.Message}");
                    await Task.Delay(1000);
                }
            }
            
            // Logging final de terminación
            if (cancelTkn.IsCancellationRequested && exitReason == "Unknown")
            {
                exitReason = "CancellationToken.IsCancellationRequested";
            }
            
            var totalDuration = DateTime.Now - startTime;
        }

        /// <summary>
        /// Reads device replies in order from the response stream. Each message without Dummy set
        /// is forwarded as one datagram from the bound socket to the endpoint in Appaddr and
        /// Appport. A clean end of the response stream, any exception, or an RPC code other than
        /// Unavailable or Internal ends the loop with _udpDataStreamUp false, except that a
        /// cancelled session's Cancelled or ObjectDisposedException leaves the flag to the next
        /// session. The monitor turns a false flag into a full shutdown.
        /// </summary>
        private async Task StreamDataReceive(CancellationToken cancelTkn)
        {
            DateTime startTime = DateTime.Now;
            int loopCount = 0;
            string exitReason = "Unknown";
            
            while (cancelTkn.IsCancellationRequested == false)
            {
                try
                {
                    loopCount++;
                    
                    // Verificación crítica: Choque de Streams en LB
                    // Si el stream está inactivo o el token cancelado
                    if (cancelTkn.IsCancellationRequested || !_activeStream)
                    {
                        // The check runs before each read, so a session marked inactive stops
                        // forwarding. A read that is already pending is not interrupted by it.
                        exitReason = "Cancellation or Inactive";
                        break;
                    }

                    // Leer del dispositivo remoto
                    if (await _dataStream.ResponseStream.MoveNext())
                    {
                        // Reached only when MoveNext returned true. False means the server closed
                        // the response stream, which the else branch treats as a dead stream.
                        Core.L4DataStream streamMessage = _dataStream.ResponseStream.Current;
                    
                        // ===== PROCESAMIENTO NORMAL =====
                        _udpDataStreamUp = true;

                        // Ignorar mensajes dummy
                        if (streamMessage.Dummy == true)
                        {
                            // A dummy message only refreshes _udpDataStreamUp above. It carries no
                            // app endpoint, so nothing is sent for it.
                            continue;
                        }

                        string appAddress = streamMessage.Appaddr;
                        string appPort = streamMessage.Appport;

                        // Enviar UDP a la aplicación local
                        await _udpClient.SendAsync(streamMessage.Data.ToByteArray(), streamMessage.Data.Length, new IPEndPoint(IPAddress.Parse(appAddress), int.Parse(appPort)));
                    }
                    else
                    {
                        // Fin del stream
                        exitReason = "Stream ended or no more messages";
                        _udpDataStreamUp = false;
                        break;
                    }
                }
                catch (RpcException rpcEx) when (rpcEx.StatusCode == StatusCode.Cancelled)
                {
                    // Cancelled clears _udpDataStreamUp only while this session runs: a session
                    // that Stop or the next Start cancelled leaves the flag to the one after it.
                    exitReason = "RPC Cancelled";
                    if (!cancelTkn.IsCancellationRequested) { _udpDataStreamUp = false; }
                    Utils.DebugWrLn($"StreamDataReceive :: RPC Cancelled for {_deviceAddr}:{_devicePort}");
                    break;
                }
                catch (RpcException rpcEx) when (rpcEx.StatusCode == StatusCode.PermissionDenied)
                {
                    exitReason = "RPC Permission Denied";
                    _udpDataStreamUp = false;
                    Serilog.Log.Warning("[UDP Stream] Permission denied for {DeviceAddr}:{DevicePort} - Closing stream: {Error}", _deviceAddr, _devicePort, rpcEx.Message);
                    Utils.DebugWrLn($"StreamDataReceive :: Permission Denied - CERRANDO: {rpcEx.Message}");
                    break;
                }
                catch (RpcException rpcEx) when (rpcEx.StatusCode == StatusCode.Unauthenticated)
                {
                    exitReason = "RPC Unauthenticated";
                    _udpDataStreamUp = false;
                    Serilog.Log.Warning("[UDP Stream] Unauthenticated for {DeviceAddr}:{DevicePort} - Closing stream: {Error}", _deviceAddr, _devicePort, rpcEx.Message);
                    Utils.DebugWrLn($"StreamDataReceive :: Unauthenticated - CERRANDO: {rpcEx.Message}");
                    break;
                }
                catch (RpcException rpcEx) when (rpcEx.StatusCode == StatusCode.Unavailable || rpcEx.StatusCode == StatusCode.Internal)
                {
                    // Unavailable and Internal raise the counter shared with StreamDataSend and
                    // retry after 1 s. This loop never resets the counter; only a good keepalive
                    // write or Start does.
                    _consecutiveRpcErrors++;
                    
                    if (_consecutiveRpcErrors >= MAX_CONSECUTIVE_RPC_ERRORS)
                    {
                        exitReason = $"Too many consecutive errors ({_consecutiveRpcErrors})";
                        _udpDataStreamUp = false;
                        Utils.DebugWrLn($"StreamDataReceive :: TOO MANY ERRORS ({_consecutiveRpcErrors}) - CERRANDO: {rpcEx.StatusCode}");
                        break;
                    }
                    
                    Utils.DebugWrLn($"StreamDataReceive :: Temporary error {rpcEx.StatusCode} ({_consecutiveRpcErrors}/{MAX_CONSECUTIVE_RPC_ERRORS}) - RETRYING: {rpcEx.Message}");
                    await Task.Delay(1000, cancelTkn).ConfigureAwait(true);
                    continue;
                }
                catch (RpcException rpcEx)
                {
                    // Any other status code is fatal. It is logged through Serilog as well, marks
                    // the stream down and ends the loop.
                    exitReason = $"RPC Exception: {rpcEx.StatusCode}";
                    _udpDataStreamUp = false;
                    Serilog.Log.Error("[UDP Stream] RPC exception {StatusCode} for {DeviceAddr}:{DevicePort} - Closing stream: {Error}", rpcEx.StatusCode, _deviceAddr, _devicePort, rpcEx.Message);
                    Utils.DebugWrLn($"StreamDataReceive :: RPC Exception {rpcEx.StatusCode} - CERRANDO: {rpcEx.Message}");
                    break;
                }
                catch (ObjectDisposedException disposeEx)
                {
                    exitReason = "ObjectDisposedException";
                    if (!cancelTkn.IsCancellationRequested) { _udpDataStreamUp = false; }
                    Utils.DebugWrLn($"StreamDataReceive :: Object Disposed: {disposeEx.Message}");
                    break;
                }
                catch (Exception ex)
                {
                    // Unlike StreamDataSend, an unexpected exception here ends the loop rather
                    // than retrying.
                    exitReason = $"Exception: {ex.GetType().Name}";
                    _udpDataStreamUp = false;
                    Utils.DebugWrLn($"StreamDataReceive :: UNEXPECTED EXCEPTION: {ex.GetType().Name} - {ex.Message}");
                    break;
                }
            }
            
            // Logging final de terminación
            if (cancelTkn.IsCancellationRequested && exitReason == "Unknown")
            {
                exitReason = "CancellationToken.IsCancellationRequested";
            }

            var totalDuration = DateTime.Now - startTime;
        }

        /// <summary>
        /// Receives datagrams from any local sender on the bound port and writes each one as a
        /// single L4DataStream. Each message is tagged with the sender's address and port, which
        /// StreamDataReceive later uses to send the device's reply back. Nothing is queued: a
        /// datagram that arrives while the stream is down, or whose write fails, is dropped.
        /// </summary>
        private async Task UdpClientDataReceive(CancellationToken cancelTkn)
        {
            DateTime startTime = DateTime.Now;
            int loopCount = 0;
            long totalBytesReceived = 0;
            string exitReason = "Unknown";
            
            while (cancelTkn.IsCancellationRequested == false)
            {
                try
                {
                    loopCount++;

                    if (cancelTkn.IsCancellationRequested)
                    {
                        exitReason = "Cancellation requested before receive";
                        break;
                    }

                    // ===== RECIBIR DEL DISPOSITIVO =====
                    DateTime receiveStart = DateTime.UtcNow;
                    // ReceiveAsync takes no token, so this await ends only with a datagram or a
                    // socket error. At shutdown it is released by Stop closing the socket.
                    UdpReceiveResult receiveResult = await _udpClient.ReceiveAsync();
                    var receiveTime = (DateTime.UtcNow - receiveStart).TotalMilliseconds;

                    // ===== DATOS RECIBIDOS =====
                    byte[] dataReceived = receiveResult.Buffer;
                    totalBytesReceived += dataReceived.Length;

                    // ===== ENVÍO INMEDIATO POR gRPC (ZERO BUFFERING) =====
                    var byteString = Google.Protobuf.ByteString.CopyFrom(dataReceived);
                    var grpcMessage = new Core.L4DataStream
                    {
                        Appaddr = receiveResult.RemoteEndPoint.Address.ToString(),
                        Appport = receiveResult.RemoteEndPoint.Port.ToString(),
                        Devaddr = _deviceAddr,
                        Devport = _devicePort,
                        Data = byteString,
                        Dummy = false
                    };

                    // Enviar inmediatamente vía stream directo
                    if (_udpDataStreamUp && _dataStream != null)
                    {
                        // Write errors, including a cancelled WaitAsync, are caught here and only
                        // logged. The datagram is lost but the loop keeps receiving, and neither
                        // _consecutiveRpcErrors nor the stream flags are touched.
                        try
                        {
                            // Sincronizar escritura con semáforo
                            await _streamWriteSemaphore.WaitAsync(cancelTkn).ConfigureAwait(true);
                            try 
                            {
                                await _dataStream.RequestStream.WriteAsync(grpcMessage).ConfigureAwait(true);
                            }
                            finally
                            {
                                _streamWriteSemaphore.Release();
                            }
                        }
                        catch (Exception directSendEx)
                        {
                            Utils.DebugWrLn($"ZERO BUFFER: Direct UDP send failed: {directSendEx.Message}");
                        }
                    }
                }
                catch (SocketException socketEx)
                {
                    // A socket error is logged and the loop goes on receiving. It ends only
                    // through cancellation or the disposed-object case.
                    exitReason = $"SocketException: {socketEx.SocketErrorCode}";
                    Utils.DebugWrLn($"UdpClientDataReceive :: SOCKET EXCEPTION: {socketEx.Message}");
                }
                catch (ObjectDisposedException disposeEx)
                {
                    // Ends the loop once the socket object has been disposed.
                    exitReason = $"ObjectDisposedException";
                    Utils.DebugWrLn($"UdpClientDataReceive :: Object disposed: {disposeEx.Message}");
                    break;
                }
                catch (OperationCanceledException)
                {
                    exitReason = "OperationCanceledException";
                    break;
                }
                catch (Exception ex)
                {
                    // Other exceptions are logged and the loop continues. The top-of-loop token
                    // check stops it after a shutdown.
                    exitReason = $"Exception: {ex.GetType().Name}";
                    Utils.DebugWrLn($"UdpClientDataReceive :: EXCEPTION: {ex.Message}");
                }
            }
            
            // Logging final de terminación
            if (cancelTkn.IsCancellationRequested && exitReason == "Unknown")
            {
                exitReason = "CancellationToken.IsCancellationRequested";
            }
            
            var totalDuration = DateTime.Now - startTime;
        }

        // Metodo para verificar si a un puerto UDP está sendo usado
        public static bool IsUdpPortInUse(int port)
        {
            // Probes the port by binding a temporary UdpClient to it on all IPv4 addresses and
            // releasing it at once. Any SocketException is read as in use, and any other exception
            // reaches the caller.
            try
            {
                // Crear un cliente UDP para intentar enlazarse al puerto especificado
                using (UdpClient udpClient = new UdpClient(port))
                {
                    // Si no lanza una excepción, el puerto está disponible
                    return false;
                }
            }
            catch (SocketException)
            {
                // Si ocurre una excepción de puerto en uso, retornar true
                return true;
            }
        }

        // Task Monitor para detectar cuando los tasks críticos mueren
        private void StartTaskMonitor()
        {
            // Polls every 500 ms while the session token is not cancelled and _activeStream is
            // true. On the first poll where any loop task has completed, or _udpDataStreamUp is
            // false, it cancels the shared source, clears both flags and returns. Example: the
            // server ends the response stream, so StreamDataReceive clears the flag and returns,
            // and within about 500 ms the monitor stops the keepalive and UDP loops.
            _taskMonitor = Task.Run(async () =>
            {
                var monitorStartTime = DateTime.Now;
                
                try
                {
                    int checkCount = 0;
                    while (_tasksCancelTkn.IsCancellationRequested == false && _activeStream)
                    {
                        checkCount++;
                        
                        // Verificar estado de tasks críticos
                        bool taskDeath = false;

                        // Esto evita que el Monitor intente limpiar un stream que el usuario
                        // específicamente pidió cerrar, lo que causaba el conflicto de reconexión.
                        // CASO 1: StreamDataSend terminó inesperadamente
                        if (_taskUdpStreamDataSend?.IsCompleted == true && !_tasksCancelTkn.IsCancellationRequested)
                        {
                            // The !IsCancellationRequested test keeps a loop that ended because of
                            // Stop, or because Start tore the old session down, from being
                            // reported as a failure.
                            taskDeath = true;
                            Serilog.Log.Warning("[UDP Stream] Task StreamDataSend completed unexpectedly for {DeviceAddr}:{DevicePort}", _deviceAddr, _devicePort);
                            Utils.DebugWrLn($"TaskMonitor :: StreamDataSend COMPLETÓ para {_deviceAddr}:{_devicePort}");
                        }

                        // CASO 2: StreamDataReceive terminó inesperadamente
                        if (_taskUdpStreamDataReceive?.IsCompleted == true && !_tasksCancelTkn.IsCancellationRequested)
                        {
                            taskDeath = true;
                            Serilog.Log.Warning("[UDP Stream] Task StreamDataReceive completed unexpectedly for {DeviceAddr}:{DevicePort}", _deviceAddr, _devicePort);
                            Utils.DebugWrLn($"TaskMonitor :: StreamDataReceive COMPLETÓ para {_deviceAddr}:{_devicePort}");
                        }

                        // CASO 3: UdpClientDataReceive terminó inesperadamente
                        if (_taskUdpClientDataReceive?.IsCompleted == true && !_tasksCancelTkn.IsCancellationRequested)
                        {
                            taskDeath = true;
                            Serilog.Log.Warning("[UDP Stream] Task UdpClientDataReceive completed unexpectedly for {DeviceAddr}:{DevicePort}", _deviceAddr, _devicePort);
                            Utils.DebugWrLn($"TaskMonitor :: UdpClientDataReceive COMPLETÓ para {_deviceAddr}:{_devicePort}");
                        }

                        if (taskDeath || !_udpDataStreamUp)
                        {
                            var monitorDuration = DateTime.Now - monitorStartTime;
                            // When a task has completed and the stream flag is also down, the
                            // reason reports the task failure.
                            string reason = taskDeath ? "Task failed" : "Stream down";
                            
                            // LOG AMPLIADO: Indica si se cancela por solicitud del usuario o por fallo del sistema
                            if (_tasksCancelTkn.IsCancellationRequested)
                            {
                                // Cancelación esperada: usuario cerró la conexión vía gRPC
                                Serilog.Log.Information("[UDP Stream] TaskMonitor detected cancellation (user requested) for {DeviceAddr}:{DevicePort} - Duration: {Duration:F1}s", _deviceAddr, _devicePort, monitorDuration.TotalSeconds);
                            }
                            else
                            {
                                // Fallo del sistema (Red caída, Timeout, etc)
                                Serilog.Log.Warning("[UDP Stream] TaskMonitor AUTO-CLOSING stream for {DeviceAddr}:{DevicePort} - Duration: {Duration:F1}s - Reason: {Reason} - NOT USER INITIATED", _deviceAddr, _devicePort, monitorDuration.TotalSeconds, reason);
                            }
                            Utils.DebugWrLn($"TaskMonitor :: CERRANDO STREAM UDP {_deviceAddr}:{_devicePort} - Duración: {monitorDuration.TotalSeconds:F1}s - Razón: {reason}");
                            
                            // Forzar cancelación y salida
                            if (_tasksCancelSrc.IsCancellationRequested == false)
                            {
                                // Cancelling ends the pending WaitAsync and Delay calls in the
                                // other loops. It does not release a pending UDP receive or
                                // response read, and the socket stays open until Stop or Dispose.
                                _tasksCancelSrc.Cancel();
                            }
                            
                            // Clearing _activeStream stops StreamDataReceive at its next check and
                            // makes ActiveStream report false to callers.
                            _activeStream = false;
                            _udpDataStreamUp = false;
                            
                            return;
                        }

                        // Check cada 500ms
                        await Task.Delay(500, _tasksCancelTkn);
                    }
                }
                catch (OperationCanceledException)
                {
                    // Normal - monitor cancelado
                }
                finally
                {
                    var monitorEndTime = DateTime.Now;
                    var monitorDuration = monitorEndTime - monitorStartTime;
                }
            });
        }
    }
}
