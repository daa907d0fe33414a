/*
 * Signs a user in through the FireBaseClient database and obtains a Core endpoint URL and session
 * token. It then polls that URL until it answers over HTTP/2 and opens one gRPC channel that
 * carries login, token renewal, device discovery and the per-device UDP and TCP tunnel calls.
 * ConnectToCoreService drives that sequence, and its finally block calls DisconnectFromCoreService
 * whenever the client is not left connected; DisconnectFromCoreService releases the endpoint,
 * cancels the discovery loops, disposes every tunnel and shuts the channel down. The bearer header
 * in _userInfo.token goes with every call, and a timer rewrites it in place at half of each token
 * lifetime. Tunnels are kept in two dictionaries keyed by "ip:port", and recycle maps remember
 * freed local ports so a reconnected tunnel can bind the same number again.
 */
using Core;
using FireBaseClient;
using Grpc.Core;
using Grpc.Net.Client;
using Grpc.Net.Client.Configuration;
using MELDAREL.velneVia.L4ToGrpc.Classes;
using Serilog;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;

namespace MELDAREL.velneVia.L4ToGrpc
{
    /// <summary>
    /// The channel, its WinHttpHandler, the service client and _userInfo are static, so every
    /// instance reads and replaces the same objects; one instance connecting or disconnecting
    /// changes what the others use. Tunnels, timers, cancellation sources and the drain socket
    /// belong to each instance.
    /// </summary>
    public class L4ToGrpcClient : IDisposable
    {
        #region Public Constants 

        /// <summary>
        /// Evaluated once when the type initializes, from the enum member names, so each constant
        /// is a member name in lower case here and in upper case below; a member named Udp gives
        /// "udp" and "UDP".
        /// </summary>
        public static readonly string cPROT_L4_UDP_LOWER = tProtocol.Udp.ToString().ToLower();
        public static readonly string cPROT_L4_TCP_LOWER = tProtocol.Tcp.ToString().ToLower();
        public static readonly string cPROT_L4_HTTP_LOWER = tProtocol.Http.ToString().ToLower();
        public static readonly string cPROT_L4_HTTPS_LOWER = tProtocol.Https.ToString().ToLower();

        public static readonly string cPROT_L4_UDP_UPPER = tProtocol.Udp.ToString().ToUpper();
        public static readonly string cPROT_L4_TCP_UPPER = tProtocol.Tcp.ToString().ToUpper();
        public static readonly string cPROT_L4_HTTP_UPPER = tProtocol.Http.ToString().ToUpper();
        public static readonly string cPROT_L4_HTTPS_UPPER = tProtocol.Https.ToString().ToUpper();

        /// <summary>
        /// Third choice for the local port of a new UDP tunnel, after a port shared with a running
        /// TCP tunnel and a recycled port; IsDefaultPortOfMeldarelDevicesFree decides whether it may
        /// be taken.
        /// </summary>
        public static readonly int cDEFAULT_PORT_MELDAREL_DEVICES = 60000;
        /// <summary>
        /// ConnectToCoreService compares the Core version with this value through CompareVersions:
        /// at or above it the gRPC user name is the user id instead of the email, and below it a
        /// demo profile is refused.
        /// </summary>
        public static readonly string cCORE_VERSION_FOR_UID_LOGIN = "1.2.0.0";
        #endregion

        /// <summary>
        /// Local port tried for tunnels to remote port 22 or 22122 when neither a shared nor a
        /// recycled port applies.
        /// </summary>
        private const int PREFERRED_SSH_LOCAL_PORT = 22022;
        /// <summary>
        /// With 15 attempts, a 5000 ms limit per probe and 2001 to 3999 ms between attempts,
        /// WaitForEndpointUrlReadyAsync can wait roughly 15 × 5 s plus 14 × 4 s, about 131 s,
        /// before giving up.
        /// </summary>
        private const int cENDPOINT_URL_CHECK_MAX_ATTEMPTS = 15;
        private const int cENDPOINT_URL_CHECK_DELAY_MS = 3000;
        /// <summary>
        /// Besides its role as the jitter bound, RetryConnectionWithBackoff uses this value as
        /// milliseconds per second when it turns InitialBackoffSeconds into a delay.
        /// </summary>
        private const int cENDPOINT_URL_CHECK_JITTER_MS = 1000;
        /// <summary>
        /// Besides capping each readiness probe, this value sets the pause before a failed
        /// discover-connect stream is reopened and how long OnConnectionException keeps its
        /// reconnection guard.
        /// </summary>
        private const int cENDPOINT_URL_CHECK_REQUEST_TIMEOUT_MS = 5000;

        /// <summary>
        /// System.Random does not support concurrent use, and this instance is static and shared by
        /// all clients, so GetEndpointUrlRetryDelayMs draws from it only while holding this lock.
        /// </summary>
        private static readonly object _endpointUrlCheckRandomLock = new();
        private static readonly Random _endpointUrlCheckRandom = new();

        #region Constructors
        public L4ToGrpcClient()
        {
            // Initialize robust logging configuration
            LoggingConfiguration.Initialize();
            
            // Validate production settings first
            var (isValid, issues) = ProductionSettings.Instance.ValidateForProduction();
            // An invalid configuration prints every issue and throws, so no instance is created; a
            // valid one with issues prints them below as warnings and goes on.
            if (!isValid)
            {
                Utils.DebugWrLn($"⚠️ Configuration is not valid for production:", []);
                
                foreach (var issue in issues)
                {
                    Utils.DebugWrLn($"  {issue}", []);
                }
                
                throw new InvalidOperationException("Invalid configuration for production. Check logs for details.");
            }

            if (issues.Length > 0)
            {
                Utils.DebugWrLn($"⚠️ Configuration warnings:", []);
                foreach (var issue in issues)
                {
                    Utils.DebugWrLn($"  {issue}", []);
                }
            }

            // Check Windows version compatibility
            if (!Utils.IsWindows11OrGreater())
            {
                // Before Windows 11 the constructor throws NotSupportedException after this
                // message, so the client cannot be created there at all.
                Utils.DebugWrLn($"WARNING: Unsupported operating system. This application requires Windows 11 or higher. Detected system: {Utils.GetWindowsVersionInfo()}", []);
                throw new NotSupportedException("EVAC Cloud Connect requires Windows 11 or higher. Bidirectional gRPC streaming is not compatible with previous versions of Windows due to WinHttp limitations.");
            }

            var productionSettings = ProductionSettings.Instance;
            
            HighPerformanceThreadManager.OptimizeProcessForNetworking();
            
            _drainSocket?.Close();
            _drainSocket?.Dispose();
            // Binding to port 0 lets the OS choose a free IPv4 UDP port, and the open socket holds
            // that number for the life of the client. DisconnectFromCoreService closes it, while
            // _drainUdpPort is readonly and keeps the number it read here.
            _drainSocket = new UdpClient(0, AddressFamily.InterNetwork);
            
            // Configure drain socket with production settings
            _drainSocket.Client.ReceiveBufferSize = productionSettings.Limits.DefaultBufferSizeBytes;
            _drainSocket.Client.SendBufferSize = productionSettings.Limits.DefaultBufferSizeBytes;

            // The port is read from the bound endpoint because it is only known after the bind;
            // GetUdpDataStreamLocalPort returns it as its default out value.
            _drainUdpPort = ((IPEndPoint)(_drainSocket.Client.LocalEndPoint)).Port;
        }

        #region IDisposable Support
        /// <summary>
        /// Dispose(true) calls DisconnectFromCoreService without awaiting the returned task, so
        /// Dispose can return while the endpoint release and the channel shutdown are still
        /// running.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only the explicit path disconnects; the finalizer passes false, so an instance that is
        /// collected without Dispose neither releases its endpoint nor shuts its channel down.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                DisconnectFromCoreService();
            }
        }

        ~L4ToGrpcClient()
        {
            Dispose(false);
        }
        #endregion
        #endregion

        #region Public Events 
        /// <summary>
        /// Raised once for each device in every message of the discovery stream, on the thread-pool
        /// thread running DiscoverPlusDeviceTask, so handlers that touch UI must marshal
        /// themselves.
        /// </summary>
        public delegate void DeviceDiscoveredEvent(object sender, DiscoveredPlusDevice dd);
        public event DeviceDiscoveredEvent DeviceDiscovered;
        protected virtual void OnDeviceDiscovered(DiscoveredPlusDevice dd)
        {
            DeviceDiscovered?.Invoke(this, dd);
        }

        public delegate void DeviceConnectDiscoveredEvent(object sender, DiscoveredPlusDevice dd);
        public event DeviceConnectDiscoveredEvent DeviceConnectDiscovered;
        protected virtual void OnDeviceConnectDiscovered(DiscoveredPlusDevice dd)
        {
            DeviceConnectDiscovered?.Invoke(this, dd);
        }

        /// <summary>
        /// Raised with the complete device list of each message of the discover-connect stream,
        /// from the background task started by StartDiscoverDeviceConnect.
        /// </summary>
        public delegate void DeviceConnectDiscoveredAllEvent(object sender, IEnumerable<DiscoveredPlusDevice> dd);
        public event DeviceConnectDiscoveredAllEvent DeviceConnectDiscoveredAll;
        protected virtual void OnDeviceConnectDiscoveredAll(IEnumerable<DiscoveredPlusDevice> dd)
        {
            DeviceConnectDiscoveredAll?.Invoke(this, dd);
        }
        #endregion

        /// <summary>
        /// Result of ConnectToCoreService and its helpers: velneVia values come from the database
        /// sign-in and endpoint steps, gRpc values from channel parameters, login and the
        /// RpcException mapping in FGetGrpcConnectionError, ConnectionError from cancellation or an
        /// endpoint that never answered, and UnknownError from any other exception.
        /// </summary>
        public enum TConnectionResult
        {
            UnknownError,
            ConnectionOk,
            ConnectionError,
            velneViaParamsError,
            velneViaAccessError,
            velneViaAuthError,
            velneViaConnectionError,
            velneViaError,
            gRpcParamsError,
            gRpcConnectionError,
            gRpcAuthError,
            gRpcError,
            gRpcPermissionError,
            gRPCUnimplemented,
            ProfileNotCompatibleWithDeviceVersion,
        }

        /// <summary>
        /// Credentials and session data sent with the gRPC calls. It is a struct kept in a static
        /// field, so the code changes it by assigning fields through _userInfo directly; a local
        /// copy would change only the copy. token is one Metadata object passed to every call, so
        /// entries rewritten in it reach calls made afterwards. LogInToService sends valSession,
        /// not pass, as the password.
        /// </summary>
        private struct TClientInformation
        {
            public string user;             // User name
            public string pass;             // User password
            public string uid;              // selected User id
            public tAppLevel appLevel;      // App level
            public Metadata token;          // User token for authentication and authorization
            public string refreshToken;     // Refresh token to renew session
            public int expiresIn;           // Time in seconds (int) to expire the user session
            public FireBaseClient.UserProfile profile; // User profile
            public string valSession;
            public TClientInformation(string usr, string userId, string p, tAppLevel apLvl, string rToken = "", int expires = 0, FireBaseClient.UserProfile pro = FireBaseClient.UserProfile.estandard, string vSession = "")
            {
                user = usr;
                pass = p;
                uid = userId;
                appLevel = apLvl;
                token = [];
                refreshToken = rToken;
                expiresIn = expires;
                profile = pro;
                valSession = vSession;
            }
        }
        /// <summary>
        /// Shared by all instances; InitUserInfo replaces the whole struct, ClearUserInfo empties
        /// it field by field, and LogInToService and RenewSession_Elapsed fill in the token data.
        /// </summary>
        private static TClientInformation _userInfo = new(); // Client user information for authentication and authorization

        /// <summary>
        /// Fires at half of the token lifetime to renew the bearer header; ConnectGrpcChannel
        /// creates it after each successful login and DisconnectFromCoreService stops and disposes
        /// it.
        /// </summary>
        private System.Timers.Timer _tmrRenewSessionToken;              // Timer to renew missing token

        /// <summary>
        /// Built by ConnectGrpcChannel over _httpClientHandler; _client and _authClient both send
        /// through it, so shutting it down ends every discovery loop and tunnel call at once.
        /// </summary>
        private static GrpcChannel _channel;                            // gRPC channel
        private static WinHttpHandler _httpClientHandler;               // WinHttpHandler for Windows 11 style
        private static L4ToGrpcService.L4ToGrpcServiceClient _client;   // gRPC client
        private AuthService.AuthServiceClient _authClient;              // gRPC Auth client

        /// <summary>
        /// Created in ConnectGrpcChannel and cancelled by DisconnectFromCoreService; its token goes
        /// to login, renewal, identify, change-IP and factory-reset calls so they stop when the
        /// client disconnects.
        /// </summary>
        private CancellationTokenSource _tasksCancelSrc = null;               // Task CancellationTokenSource
        private CancellationToken _tasksCancelTkn = CancellationToken.None;   // Task CancellationToken

        // Discover devices task control.
        private CancellationTokenSource _discoverDeviceTaskCancelSrc = null;               // Task CancellationTokenSource
        /// <summary>
        /// Each discovery loop has its own source so StopDiscoverDevices or
        /// StopDiscoverDeviceConnect can end one loop alone. A source that exists and is cancelled
        /// marks a stopped loop; the start methods dispose it and create a new one.
        /// </summary>
        private CancellationToken _discoverDeviceTaskCancelTkn = CancellationToken.None;   // Task CancellationToken

        // Discover device connect task control.
        private CancellationTokenSource _discoverDeviceConnectTaskCancelSrc = null;               // Task CancellationTokenSource
        private CancellationToken _discoverDeviceConnectTaskCancelTkn = CancellationToken.None;   // Task CancellationToken

        // velneVia connection and authentication data
        private string _user;               // user_uid in firebase
        /// <summary>
        /// Keeps the email even when _user holds the user id, because DisconnectFromCoreService
        /// signs in to the database again with _user_email and _pass before it can release the
        /// endpoint.
        /// </summary>
        private string _user_email;         // user email for firebase
        private string _pass;               // pass for firebase and for gRPC service
        /// <summary>
        /// Session token returned with the endpoint; it becomes valSession and thus the gRPC
        /// password, is the fallback for releaseEndPoint, and appears as the p parameter of CoreUrl
        /// and EvacControlUrl.
        /// </summary>
        private string _sessionToken;       // Session Token for firebase
        private string _coreSerialNumber;     // Serial number of the core node to connect
        private string _coreName;
        private string _coreModel;
        /// <summary>
        /// getEndPoint and releaseEndPoint address the Core by this value, not by the serial
        /// number.
        /// </summary>
        private string _coreId;             // connection Id of the core node (MAC address for WIFI or Lan connection)

        private UdpClient _drainSocket;     // drain socket: reserves the local UDP port exposed as DrainUdpPort
        private readonly int _drainUdpPort;                 // local port of the drain socket

        #region Public Properties
        /// <summary>
        /// The three flags below are set true together only after a full connect in
        /// ConnectToCoreService. Login, discovery loops and renewal clear them one by one from the
        /// RPC status: PermissionDenied clears _authorized, Unauthenticated also clears
        /// _authenticated, and other failures clear _connected.
        /// </summary>
        private bool _connected = false;
        public bool Connected => _connected;

        private string _coreUrl = "";
        private bool _authenticated = false;
        /// <summary>
        /// True from a successful getEndPoint until DisconnectFromCoreService, and the only
        /// condition under which DisconnectFromCoreService calls releaseEndPoint.
        /// </summary>
        private bool _velneViaConnectionOk = false;
        private bool _authorized = false;
        public bool Authenticated => _authenticated;
        public bool VelneViaConnected => _velneViaConnectionOk;
        public int DrainUdpPort => _drainUdpPort;
        public string CoreName => _coreName;
        /// <summary>
        /// Gets the Firebase user identifier (user_uid) used for velneVia connection.
        /// </summary>
        public string CoreUser => _user;
        /// <summary>
        /// Gets the email address of the user used for Firebase connection.
        /// </summary>
        public string CoreUserEmail => _user_email;
        public string CoreSerialNumber => _coreSerialNumber;
        public string CoreModel => _coreModel;

        /// <summary>
        /// Empty while not connected; otherwise the endpoint URL followed by
        /// /?u=&lt;user&gt;&amp;p=&lt;session token&gt;, so the session token travels in the query
        /// string. EvacControlUrl puts /control before the same query.
        /// </summary>
        public string CoreUrl => _connected ? $"{_coreUrl}/?u={_user}&p={_sessionToken}" : string.Empty;
        public string EvacControlUrl => _connected ? $"{_coreUrl}/control/?u={_user}&p={_sessionToken}" : string.Empty;
        public int DeviceUdpStreamCount => _deviceUdpStreams?.Count ?? 0;
        public int DeviceTcpStreamCount => _deviceTcpStreams?.Count ?? 0;

        /// <summary>
        /// Each entry comes from the stream's own DeviceAddr and DevicePort in "ip:port" form, in
        /// the enumeration order of the concurrent dictionary, which follows no sort order.
        /// </summary>
        public List<string> DeviceUdpStreamsIpPortList => _deviceUdpStreams?.Values?.Select(stream => FbGetRemoteIpPortKey(stream.DeviceAddr, stream.DevicePort))?.ToList();
        public List<string> DeviceTcpStreamsIpPortList => _deviceTcpStreams?.Values?.Select(stream => FbGetRemoteIpPortKey(stream.DeviceAddr, stream.DevicePort))?.ToList();

        public List<DeviceL4StreamInfo> RemoteDeviceUdpInfoList => _deviceUdpStreams?.Values?.Select(stream => stream.StreamInfo)?.ToList();
        public List<DeviceL4StreamInfo> RemoteDeviceTcpInfoList => _deviceTcpStreams?.Values?.Select(stream => stream.StreamInfo)?.ToList();

        public bool AuthorizedUser => _authorized;

        #endregion

        #region Firebase Controls

        /// <summary>
        /// Uses its own short-lived database connection, signed in with the email and the license
        /// as credentials, and leaves the connection state of this client untouched.
        /// </summary>
        public async Task<List<FireBaseClient.System>> RemoteFirebaseGetSystemsAsync(string userEmail, string license)
        {
            FireBaseRealTimeDataBase db = new();
            try
            {
                await db.LoginAsyncUser(userEmail, license).ConfigureAwait(true);

                var systems = await db.GetSystemsAsync().ConfigureAwait(true);

                return systems;
            }
            finally
            {
                db.Dispose();
            }
        }

        #endregion

        #region Connection Management
        
        /// <summary>
        /// Establishes a connection to the Core service for authentication and authorization.
        /// </summary>
        /// <remarks>This method initializes the connection to the Core service using the provided user
        /// credentials and core serial number. It performs necessary cleanup of existing
        /// connections when the attempt fails. The method returns a result indicating the success  or
        /// failure of the connection attempt, including error handling for invalid input,  authentication issues,
        /// or network problems. Ensure all required parameters are provided  and valid before calling this method.<br/>
        /// <br/>
        /// Core version for userUid login is 1.2.0.0 or greater.</remarks>
        /// <param name="user">The username of the account used to authenticate with the Core service. Must be a non-empty string.</param>
        /// <param name="pass">The password associated with the specified username. Must be a non-empty string.</param>
        /// <param name="userUid">Uid of the account user. Used for user login process.<br/>
        /// <br/>
        /// If null or empty, the uid of the logged-in account is used. 
        /// </param>
        /// <param name="coreSN">The serial number of the Core device to connect to. Must be a non-empty string.</param>
        /// <param name="coreId">The unique identifier of the Core device. Must be a non-empty string.</param>
        /// <param name="coreVer">Software version of the Core device.
        /// Must be 1.2.0.0 or greater to use the userUid login process.</param>
        /// <param name="appLevel">The application level client requesting the connection.</param>
        /// <returns>A <see cref="TConnectionResult"/> value indicating the result of the connection attempt. Possible values include
        /// success, parameter errors, or various connection/authentication errors.</returns>
        public async Task<TConnectionResult> ConnectToCoreService(string user, string pass, string userUid, string coreSN, string coreId, string coreVer, tAppLevel appLevel, CancellationToken cancellationToken = default)
        {
            // The result starts as ConnectionOk and is overwritten by each failing step; whatever
            // value it holds when no exception occurs is what the caller receives.
            TConnectionResult r = TConnectionResult.ConnectionOk;
            var cpv = CompareVersions(coreVer, cCORE_VERSION_FOR_UID_LOGIN);                                       // coreVer >= cCORE_VERSION
            var useUserUidForConnection = (cpv == 1 || cpv == 0);
            var userId = string.Empty;
            try
            {
                // A blank argument returns velneViaParamsError, yet the finally block still runs
                // DisconnectFromCoreService because _connected is false. A null argument throws
                // inside Trim and ends in the general catch as UnknownError.
                if (user.Trim() == string.Empty) { return TConnectionResult.velneViaParamsError; }
                if (pass.Trim() == string.Empty) { return TConnectionResult.velneViaParamsError; }
                if (coreSN.Trim() == string.Empty) { return TConnectionResult.velneViaParamsError; }
                if (coreId.Trim() == string.Empty) { return TConnectionResult.velneViaParamsError; }

                cancellationToken.ThrowIfCancellationRequested();

                using (var db = new FireBaseRealTimeDataBase())
                {
                    // Cleared before sign-in so a failed attempt keeps no old session token, and
                    // the disconnect that follows a failure skips releaseEndPoint because
                    // _velneViaConnectionOk is false.
                    _velneViaConnectionOk = false;
                    _sessionToken = string.Empty;

                    if (await db.LoginAsyncUser(user, pass))
                    {
                        cancellationToken.ThrowIfCancellationRequested();

                        // A null or empty userUid selects the account that just signed in; any
                        // other value selects that user instead. SelectedUserUid is set before
                        // GetUserProfile runs, and userId is later passed to the gRPC login.
                        if (userUid == null || userUid == "")
                        {
                            userId = db.UserUid;
                        }
                        else
                        {
                            userId = userUid;
                        }

                        db.SelectedUserUid = userId;

                        var profType = await db.GetUserProfile().ConfigureAwait(true);

                        if (profType == UserProfile.edemo && cpv == 2) // <
                        {
                            return TConnectionResult.ProfileNotCompatibleWithDeviceVersion;
                        }

                        cancellationToken.ThrowIfCancellationRequested();

                        // On success the client counts as holding the endpoint:
                        // _velneViaConnectionOk becomes true, so any later disconnect, including the
                        // one in finally, calls releaseEndPoint for coreId.
                        var respEP = await db.getEndPoint(coreId);

                        if (respEP.result.success)
                        {
                            cancellationToken.ThrowIfCancellationRequested();

                            _velneViaConnectionOk = true;
                            _coreUrl = respEP.result.url;
                            _sessionToken = respEP.result.token;

                            _user_email = user;
                            _user = useUserUidForConnection ? userId : user;
                            _pass = pass;
                            _coreSerialNumber = coreSN;
                            _coreId = coreId;

                            // The flags stay false until the gRPC login succeeds, so a failure in
                            // any later step leaves _connected false and the finally block tears
                            // everything down.
                            _connected = false;
                            _authenticated = false;
                            _authorized = false;

                            InitUserInfo(appLevel, _user, _pass);

                            // The URL may not answer at once after it is handed out; this polls it
                            // up to 15 times and returns ConnectionError if it never answers with
                            // 200, in which case no channel is built.
                            r = await WaitForEndpointUrlReadyAsync(respEP.result.url, cancellationToken).ConfigureAwait(true);
                            if (r == TConnectionResult.ConnectionOk)
                            {
                                cancellationToken.ThrowIfCancellationRequested();

                                // The retry policy stored in the database becomes the channel's
                                // automatic retry configuration in ConnectGrpcChannel.
                                var grpcRetPol = await db.GetGrpcRetryPolicy();

                                cancellationToken.ThrowIfCancellationRequested();

                                // _user is the id or email chosen above, while userId always holds
                                // the selected id; both end up in the AuthenticationRequest,
                                // together with _sessionToken as its password.
                                r = await ConnectGrpcChannel(respEP.result.url, _user, _pass, _sessionToken, userId, grpcRetPol, appLevel, cancellationToken).ConfigureAwait(true);
                                if (r == TConnectionResult.ConnectionOk)
                                {
                                    string maskedUser = MaskEmail(user);
                                    Log.Information("[Connection] Device connected: Serial {SerialNumber}, User {MaskedUser}", _coreSerialNumber, maskedUser);

                                    _connected = true;
                                    _authenticated = true;
                                    _authorized = true;
                                    _coreUrl = respEP.result.url;
                                }
                                else
                                {
                                    _connected = false;
                                    _authenticated = false;
                                    _authorized = false;
                                }
                            }
                            else
                            {
                                _connected = false;
                                _authenticated = false;
                                _authorized = false;
                            }
                        }
                        else
                        {
                            r = TConnectionResult.velneViaAccessError;
                        }
                    }
                    else
                    {
                        r = TConnectionResult.velneViaAuthError;
                    }
                }
            }
            catch (RpcException rpcEx)
            {
                // FGetGrpcConnectionError maps PermissionDenied, Unimplemented and Unauthenticated
                // to their own results and every other status to gRpcConnectionError.
                r = FGetGrpcConnectionError(rpcEx.StatusCode);
                
                // Suppress expected network errors (user has no internet)
                if (rpcEx.StatusCode != StatusCode.Unavailable &&
                    rpcEx.StatusCode != StatusCode.DeadlineExceeded &&
                    rpcEx.StatusCode != StatusCode.Cancelled)
                {
                    Log.Error("[Connection] RPC exception: Status {StatusCode}", rpcEx.StatusCode);
                    Utils.DebugWrLn($"ConnectToCoreService (RPC) <{rpcEx.StatusCode}> :: RPC EXCEPTION: {rpcEx.Message}", []);
                }
                
                _connected = false;

                // Don't throw - allow disconnect in finally to execute
            }
            catch (TaskCanceledException tcEx)
            {
                // TaskCanceledException derives from OperationCanceledException, so it has to be
                // caught first; both report ConnectionError, which also covers a cancelled token
                // seen between steps or during a readiness delay.
                Utils.DebugWrLn($"ConnectToCoreService :: Connection cancelled: {tcEx.Message}", []);
                r = TConnectionResult.ConnectionError;
                _connected = false;
            }
            catch (OperationCanceledException ocEx)
            {
                Utils.DebugWrLn($"ConnectToCoreService :: Operation cancelled: {ocEx.Message}", []);
                r = TConnectionResult.ConnectionError;
                _connected = false;
            }
            catch (HttpRequestException httpEx)
            {
                // Network failures raised by the database sign-in or endpoint requests become
                // velneViaConnectionError, kept apart from the gRPC errors above.
                Log.Error(httpEx, "[Network] Connection failed: Network error");
                Utils.DebugWrLn($"ConnectToCoreService :: Network error: {httpEx.Message}", []);
                r = TConnectionResult.velneViaConnectionError;
                _connected = false;
            }
            catch (SocketException sockEx)
            {
                Log.Error(sockEx, "[Network] Socket connection error: Code {ErrorCode}", sockEx.ErrorCode);
                Utils.DebugWrLn($"ConnectToCoreService :: Socket error: {sockEx.Message}", []);
                r = TConnectionResult.velneViaConnectionError;
                _connected = false;
            }
            catch (Exception ex)
            {
                // Any other exception, such as a NullReferenceException from a null argument,
                // gives UnknownError and clears all three flags.
                Log.Error(ex, "[Connection] Unexpected exception: Type {ExceptionType}", ex.GetType().Name);
                Utils.DebugWrLn($"ConnectToCoreService :: UNEXPECTED EXCEPTION: {ex.GetType().Name} - {ex.Message}", []);
                r = TConnectionResult.UnknownError;
                _connected = false;
                _authenticated = false;
                _authorized = false;
            }
            finally
            {
                // Ensure complete cleanup on any connection failure
                if (!_connected)
                {
                    // Runs on every exit that left _connected false, including the early parameter
                    // returns and ProfileNotCompatibleWithDeviceVersion, so a failed call also
                    // closes the drain socket, disposes tunnels, timer and channel, and clears the
                    // stored credentials.
                    await DisconnectFromCoreService().ConfigureAwait(true);
                }
            }

            return r;
        }

        /// <summary>
        /// Disconnects from the core service, performing necessary cleanup and resource release. This method attempts to release any active endpoint connections, 
        /// clears stored credentials, and resets internal state to ensure a clean disconnection from the core service.
        /// </summary>
        /// <returns>Always false.</returns>
        public async Task<bool> DisconnectFromCoreService()
        {
            // Each step below runs even when the previous one failed, and the order matters:
            // endpoint release while credentials still exist, then timer and socket, then
            // credentials, then cancellation of the loops, then tunnels, then channel and handler.
            bool r = false;

            // Releasing needs a fresh database sign-in with the stored email and password, so this
            // block has to run before ClearUserInfo and the field resets below wipe them.
            if (_velneViaConnectionOk)
            {
                try
                {
                    // For velneVia -------------------------------------------
                    using var timeoutCts = new CancellationTokenSource(TimeSpan.FromMilliseconds(2000));

                    using var db = new FireBaseRealTimeDataBase();
                    if (await db.LoginAsyncUser(_user_email, _pass).ConfigureAwait(false))
                    {
                        // The session stored in _userInfo comes first; the token from getEndPoint
                        // is the fallback for when the gRPC setup never reached
                        // UpdateUserInfo_ValSession. After a normal connect both hold the same
                        // value, since ConnectToCoreService passes _sessionToken as valSession.
                        var valSession = string.IsNullOrEmpty(_userInfo.valSession) ? 
                                                              _sessionToken         : 
                                                              _userInfo.valSession;

                        // A refused release and a failed sign-in only log a warning; disconnection
                        // goes on either way.
                        if (await db.releaseEndPoint(_coreId, valSession).ConfigureAwait(false))
                        { Log.Information("[Connection] Device disconnected"); }                        
                        else
                        { Log.Warning("[Connection] Disconnect warning"); }                        
                    }
                    else
                    { Log.Warning("[Connection] Disconnect warning"); }                    

                    // ------------------------------------------------------ 
                }
                catch (TaskCanceledException tcEx)
                {
                    Utils.DebugWrLn($"DisconnectFromCoreService :: Disconnection cancelled: {tcEx.Message}", []);
                }
                catch (OperationCanceledException ocEx)
                {
                    Utils.DebugWrLn($"DisconnectFromCoreService :: Disconnection operation cancelled: {ocEx.Message}", []);
                }
                catch (TimeoutException toEx)
                {
                    Utils.DebugWrLn($"DisconnectFromCoreService :: Timeout during disconnection: {toEx.Message}", []);
                }
                catch (Exception ex)
                {
                    Log.Error(ex, "[Connection] Disconnect failed: Unexpected error");
                    Utils.DebugWrLn($"DisconnectFromCoreService :: UNEXPECTED EXCEPTION: {ex.GetType().Name} - {ex.Message}", []);
                }

                // Cleared whether or not the release worked, so a second disconnect never tries to
                // release the same endpoint again.
                _velneViaConnectionOk = false;
            }
            
            // The renewal timer goes first so RenewSession_Elapsed does not fire while the
            // credentials it uses are being cleared.
            _tmrRenewSessionToken?.Stop();
            _tmrRenewSessionToken?.Dispose();
            _tmrRenewSessionToken = null;

            if (_drainSocket != null)
            { _drainSocket.Close(); _drainSocket.Dispose(); _drainSocket = null; }

            _coreSerialNumber = string.Empty;
            _coreName = string.Empty;
            _coreModel = string.Empty;
            _coreUrl = string.Empty;
            _user = string.Empty;
            _user_email = string.Empty;
            _pass = string.Empty;
            _sessionToken = string.Empty;
            // ClearUserInfo sets the token metadata to null, so ValidateConnectionState refuses
            // new TCP tunnels until the next connect builds new user info.
            ClearUserInfo();

            // Cancel the task token source to force exit.
            // Notice that methods using _tasksCancelTkn can take long to exit.
            if (_discoverDeviceTaskCancelSrc != null)
                if (!_discoverDeviceTaskCancelSrc.IsCancellationRequested) { _discoverDeviceTaskCancelSrc.Cancel(); }

            if (_discoverDeviceConnectTaskCancelSrc != null)
                if (!_discoverDeviceConnectTaskCancelSrc.IsCancellationRequested) { _discoverDeviceConnectTaskCancelSrc.Cancel(); }

            // The shared task source is cancelled after the two discovery sources, so every loop
            // and every pending unary call is told to stop before the tunnels and the channel
            // beneath them are disposed.
            if (_tasksCancelSrc != null)
                if (!_tasksCancelSrc.IsCancellationRequested) { _tasksCancelSrc.Cancel(); }
                
            // Dispose all streams before clearing collections
            if (_deviceUdpStreams != null)
            {
                foreach (var stream in _deviceUdpStreams.Values)
                {
                    stream.Dispose();
                }
                _deviceUdpStreams.Clear();
            }

            if (_deviceTcpStreams != null)
            {
                foreach (var stream in _deviceTcpStreams.Values)
                {
                    stream.Dispose();
                }
                _deviceTcpStreams.Clear();
            }

            // Disposed only after all three sources are cancelled and the tunnels are gone; the
            // start methods read a null source as a loop that is not running.
            _discoverDeviceTaskCancelSrc?.Dispose();
            _discoverDeviceTaskCancelSrc = null;

            _discoverDeviceConnectTaskCancelSrc?.Dispose();
            _discoverDeviceConnectTaskCancelSrc = null;

            _tasksCancelSrc?.Dispose();
            _tasksCancelSrc = null;

            // Shutdown channel (this also shuts down HTTP/2 connections)
            if (_channel != null)
            {
                try
                {
                    using var timeoutCts = new CancellationTokenSource(TimeSpan.FromMilliseconds(1000));
                    await _channel.ShutdownAsync().ConfigureAwait(false);
                }
                catch (OperationCanceledException)
                {
                    Utils.DebugWrLn($"DisconnectFromCoreService :: gRPC channel shutdown timeout", []);
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn($"DisconnectFromCoreService :: gRPC channel shutdown error: {ex.Message}", []);
                }
                finally
                {
                    // Disposed and set to null even when shutdown throws, so the next
                    // ConnectGrpcChannel always starts from a new channel.
                    _channel?.Dispose();
                    _channel = null;
                }
            }

            // Dispose WinHttpHandler
            if (_httpClientHandler != null)
            {
                // The handler is disposed only after the channel that sends through it has been
                // shut down and disposed.
                try
                {
                    _httpClientHandler.Dispose();
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn($"WinHttpHandler dispose exception: {ex.Message}", []);
                }
                _httpClientHandler = null;
            }

            // Cleared last, after everything the connected state pointed to has been released.
            _connected = false;
            _authenticated = false;
            _authorized = false;
            return r;
        }

        /// <summary>
        /// Returns ConnectionOk at the first probe that sees status 200 and ConnectionError when
        /// the URL is blank or all 15 probes fail. A probe never throws, but a cancelled token
        /// makes Task.Delay throw out of this method instead of returning a result.
        /// </summary>
        private async Task<TConnectionResult> WaitForEndpointUrlReadyAsync(string url, CancellationToken cancellationToken = default)
        {
            if (string.IsNullOrWhiteSpace(url))
            { return TConnectionResult.ConnectionError; }

            for (var attempt = 1; attempt <= cENDPOINT_URL_CHECK_MAX_ATTEMPTS; attempt++)
            {
                var isReachable = await IsEndpointUrlReachableAsync(url, cancellationToken).ConfigureAwait(false);
                if (isReachable)
                {
                    Log.Information("[Connection] Endpoint URL ready on attempt {Attempt}/{MaxAttempts}", attempt, cENDPOINT_URL_CHECK_MAX_ATTEMPTS);
                    Utils.DebugWrLn($"WaitForEndpointUrlReadyAsync :: URL reachable on attempt {attempt}/{cENDPOINT_URL_CHECK_MAX_ATTEMPTS}", []);
                    return TConnectionResult.ConnectionOk;
                }

                Utils.DebugWrLn($"WaitForEndpointUrlReadyAsync :: Attempt {attempt}/{cENDPOINT_URL_CHECK_MAX_ATTEMPTS} failed", []);

                // No delay follows the last attempt, so a final failure returns right after its
                // probe.
                if (attempt < cENDPOINT_URL_CHECK_MAX_ATTEMPTS)
                {
                    await Task.Delay(GetEndpointUrlRetryDelayMs(), cancellationToken).ConfigureAwait(false);
                }
            }

            Log.Warning("[Connection] Endpoint URL not ready after {MaxAttempts} attempts", cENDPOINT_URL_CHECK_MAX_ATTEMPTS);
            return TConnectionResult.ConnectionError;
        }

        /// <summary>
        /// Sends one HTTP/2 GET through a WinHttpHandler of its own, disposed together with the
        /// HttpClient, so the probes share no connection with the gRPC channel. Only status 200
        /// counts as reachable; any other status, a timeout or any exception returns false.
        /// </summary>
        private async Task<bool> IsEndpointUrlReachableAsync(string url, CancellationToken cancellationToken)
        {
            try
            {
                // The linked source fires either when the caller cancels or after 5000 ms,
                // whichever happens first.
                using var cts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken);
                cts.CancelAfter(cENDPOINT_URL_CHECK_REQUEST_TIMEOUT_MS);

                var handler = new WinHttpHandler
                {
                    ServerCertificateValidationCallback = SslCertificateValidator.ValidateServerCertificate,
                    EnableMultipleHttp2Connections = true,
                    ReceiveHeadersTimeout = TimeSpan.FromMilliseconds(cENDPOINT_URL_CHECK_REQUEST_TIMEOUT_MS),         
                };

                using var client = new HttpClient(handler, disposeHandler: true);
                using var req = new HttpRequestMessage(HttpMethod.Get, url);
                req.Version = new Version(2, 0);

                // ResponseHeadersRead completes once the status line and headers arrive, so the
                // body is never read.
                using var res = await client.SendAsync(req, HttpCompletionOption.ResponseHeadersRead, cts.Token).ConfigureAwait(false);

                return res.StatusCode == HttpStatusCode.OK;
            }
            catch (HttpRequestException ex)
            {
                Utils.DebugWrLn($"IsEndpointUrlReachableAsync :: {ex.GetType().Name}: {ex.Message}", []);
                return false;
            }
            catch (TaskCanceledException ex)
            {
                // Cancellation by the caller also ends up here as false;
                // WaitForEndpointUrlReadyAsync notices it at its next Task.Delay, or returns
                // ConnectionError if it was the last attempt.
                Utils.DebugWrLn($"IsEndpointUrlReachableAsync :: {ex.GetType().Name}: {ex.Message}", []);
                return false;
            }
            catch (OperationCanceledException ex)
            {
                Utils.DebugWrLn($"IsEndpointUrlReachableAsync :: {ex.GetType().Name}: {ex.Message}", []);
                return false;
            }
            catch (Exception ex)
            {
                Utils.DebugWrLn($"IsEndpointUrlReachableAsync :: {ex.GetType().Name}: {ex.Message}", []);
                return false;
            }
        }

        /// <summary>
        /// Next(-999, 1000) yields -999 through 999 because its upper bound is exclusive, so the
        /// delay lies between 2001 and 3999 ms; a draw of -250 gives 2750 ms. The jitter spreads
        /// retries from several clients apart.
        /// </summary>
        private static int GetEndpointUrlRetryDelayMs()
        {
            int jitterMs;
            lock (_endpointUrlCheckRandomLock)
            {
                jitterMs = _endpointUrlCheckRandom.Next(-999, cENDPOINT_URL_CHECK_JITTER_MS); 
            }

            // Math.Max keeps the delay from going below zero; with these constants the sum is at
            // least 2001.
            return Math.Max(0, cENDPOINT_URL_CHECK_DELAY_MS + jitterMs);
        }

        /// <summary>
        /// Builds the handler, the channel and both clients, then logs in; only a successful login
        /// starts the renewal timer. Blank parameters return gRpcParamsError before anything is
        /// created, and a null one throws in Trim to the caller. The caller's token is only checked
        /// between steps; the login itself is bound to _tasksCancelTkn.
        /// </summary>
        private async Task<TConnectionResult> ConnectGrpcChannel( string url, 
                                                                  string user, 
                                                                  string pass, 
                                                                  string valSession, 
                                                                  string userId, 
                                                                  GrpcRetryPolicy grpcRetPol, 
                                                                  tAppLevel appLevel, 
                                                                  CancellationToken cancellationToken = default)
        {
            if (url.Trim() == string.Empty) { return TConnectionResult.gRpcParamsError; }
            if (user.Trim() == string.Empty) { return TConnectionResult.gRpcParamsError; }
            if (pass.Trim() == string.Empty) { return TConnectionResult.gRpcParamsError; }
            if (valSession.Trim() == string.Empty) { return TConnectionResult.gRpcParamsError; }
            if (userId.Trim() == string.Empty) { return TConnectionResult.gRpcParamsError; }

            cancellationToken.ThrowIfCancellationRequested();

            // A new task source per connection, so calls made with _tasksCancelTkn from here on
            // belong to this connection and stop when it is torn down.
            _tasksCancelSrc = new CancellationTokenSource();
            _tasksCancelTkn = _tasksCancelSrc.Token;

            // A channel and handler left from an earlier connection are disposed before the new
            // ones take their place.
            _channel?.Dispose();
            _httpClientHandler?.Dispose();

            // Receive and send timeouts of 30 minutes and a headers timeout of 5 minutes let
            // streaming calls stay quiet that long without WinHttp failing them; TCP keep-alive
            // probes start after 10 s idle and repeat every 5 s, so a dead path shows up while a
            // stream is silent.
            _httpClientHandler = new WinHttpHandler
            {
                ServerCertificateValidationCallback = SslCertificateValidator.ValidateServerCertificate,
                EnableMultipleHttp2Connections = true,
                ReceiveDataTimeout = TimeSpan.FromMinutes(30),
                ReceiveHeadersTimeout = TimeSpan.FromMinutes(5),
                SendTimeout = TimeSpan.FromMinutes(30),
                TcpKeepAliveEnabled = true,
                TcpKeepAliveTime = new TimeSpan(0,0,10),
                TcpKeepAliveInterval = new TimeSpan(0, 0, 5)
            };

            _httpClientHandler.Properties.Add("Timeout", new TimeSpan(24, 0, 0));

            // One default method config applies the database retry policy to every method; only
            // Unavailable is retried, and the backoff values are read as seconds.
            var methodConfig = new MethodConfig
            {
                Names = { MethodName.Default },
                RetryPolicy = new RetryPolicy
                {
                    MaxAttempts = grpcRetPol.maxAttempts,
                    InitialBackoff = TimeSpan.FromSeconds(grpcRetPol.initialBackoff),
                    MaxBackoff = TimeSpan.FromSeconds(grpcRetPol.maxBackoff),
                    BackoffMultiplier = grpcRetPol.backoffMultiplier,
                    RetryableStatusCodes = { StatusCode.Unavailable }
                }
            };

            // The channel-level MaxRetryAttempts of 5 caps the policy's MaxAttempts, so a database
            // value of 8 still means at most 5 attempts. A retried call buffers up to 8 MB, all
            // calls together up to 32 MB, and single messages up to 32 MB may go each way.
            _channel = GrpcChannel.ForAddress(url, new GrpcChannelOptions
            {
                HttpHandler = _httpClientHandler,
                MaxReceiveMessageSize = 32 * 1024 * 1024, // 32MB for high throughput                            
                MaxSendMessageSize = 32 * 1024 * 1024,    // 32MB for high throughput
                MaxRetryBufferPerCallSize = 8 * 1024 * 1024, // 8MB retry buffer per call
                MaxRetryBufferSize = 32 * 1024 * 1024,   // 32MB total retry buffer
                MaxRetryAttempts = 5,      
                ServiceConfig = new ServiceConfig { MethodConfigs = { methodConfig } }
            });

            // Both clients are thin wrappers over the same channel, so they share its connections
            // and are invalid once it is shut down.
            _client = new(_channel);
            _authClient = new(_channel);

            // InitUserInfo resets uid and valSession, so UpdateUserInfo_ValSession has to come
            // after it; it writes only because InitUserInfo has just stored a non-empty user.
            InitUserInfo(appLevel, user, pass);
            UpdateUserInfo_ValSession(valSession, userId);

            cancellationToken.ThrowIfCancellationRequested();

            // On success LogInToService has filled the bearer header, refresh token, lifetime,
            // profile, CoreName and CoreModel; on failure the caller tears the partial channel
            // down through its disconnect path.
            var ok = await LogInToService().ConfigureAwait(true);

            cancellationToken.ThrowIfCancellationRequested();

            if (ok == TConnectionResult.ConnectionOk)
            {
                // The old timer is detached before it is disposed, so its handler cannot fire
                // against the new session.
                if (_tmrRenewSessionToken != null)
                {
                    _tmrRenewSessionToken.Stop();
                    _tmrRenewSessionToken.Elapsed -= RenewSession_Elapsed;
                    _tmrRenewSessionToken.Dispose();
                    _tmrRenewSessionToken = null;
                }

                _tmrRenewSessionToken = new System.Timers.Timer();
                // expiresIn seconds × 500 ms is half of the token lifetime: an expiresIn of 3600
                // gives 1,800,000 ms, so renewal runs after 30 minutes.
                _tmrRenewSessionToken.Interval = _userInfo.expiresIn * 500;
                _tmrRenewSessionToken.Elapsed += RenewSession_Elapsed;
                _tmrRenewSessionToken.Start();
            }

            return ok;
        }

        /// <summary>
        /// Initializes the user information for client authentication and authorization.
        /// </summary>
        /// <param name="appLevel">The application level for authentication. Determines the client's access or permission level.</param>
        /// <param name="user">The username to authenticate. This value is stored as part of the user information for future operations.</param>
        /// <param name="pass">The password to authenticate. This value is stored as part of the user information for future operations.</param>
        /// <remarks>
        /// This method sets up the user information required for client authentication and authorization.  It initializes default values for
        /// token-related properties and the authorization profile. Ensure that the provided credentials  and application level are valid and appropriate
        /// for the intended use case.
        /// </remarks>
        private void InitUserInfo(tAppLevel appLevel, string user = "", string pass = "")
        {
            // The whole struct is replaced, so token becomes a new empty Metadata and the header
            // that LogInToService adds is its only entry; uid and valSession stay blank until
            // UpdateUserInfo_ValSession fills them.
            _userInfo = new TClientInformation
            {
                user = user,
                pass = pass,
                appLevel = appLevel,
                expiresIn = 0,
                token = [],
                refreshToken = string.Empty,
                profile = UserProfile.estandard,
                valSession = string.Empty,
                uid = string.Empty
            };
        }

        /// <summary>
        /// Clears all user information, resetting the session to its initial state.
        /// </summary>
        /// <remarks>
        /// This method resets all fields of the user session, including authentication tokens, refresh tokens,
        /// expiration times, and user profile information. It is typically used to log out the user or clear
        /// session data for reinitialization.
        /// </remarks>
        private void ClearUserInfo()
        {
            // Unlike InitUserInfo, appLevel is kept and token becomes null rather than empty;
            // LogInToService recreates the metadata, while ValidateConnectionState refuses tunnels
            // until then.
            _userInfo.user = string.Empty;
            _userInfo.pass = string.Empty;

            _userInfo.expiresIn = 0;
            _userInfo.token = null;
            _userInfo.refreshToken = string.Empty;

            _userInfo.profile = UserProfile.estandard;

            _userInfo.valSession = string.Empty;

            _userInfo.uid = string.Empty;
        }

        /// <summary>
        /// Has no effect when user is empty, so the id and session are stored only after
        /// InitUserInfo has set a user.
        /// </summary>
        private void UpdateUserInfo_ValSession(string valSession, string userId)
        {
            if (_userInfo.user != string.Empty)                
            {
                _userInfo.uid = userId;
                _userInfo.valSession = valSession;
            }
        }

        /// <summary>
        /// Authenticates the user with the service and establishes a session.
        /// </summary>
        /// <remarks>
        /// This method attempts to authenticate the user asynchronously using the authentication client.
        /// If authentication is successful, it updates the user's session information, such as the access
        /// token, refresh token, expiration time, and profile type. Additionally, it retrieves device information
        /// such as name and model. The method handles various exceptions, including gRPC-specific errors and
        /// general exceptions, to ensure robust error handling and provide meaningful feedback through debug
        /// messages.
        /// </remarks>
        /// <returns>A <see cref="TConnectionResult"/> value indicating the result of the authentication attempt:
        /// <list type="bullet">
        /// <item><description><see cref="TConnectionResult.ConnectionOk"/>: Authentication succeeded.</description></item>
        /// <item><description><see cref="TConnectionResult.gRpcAuthError"/>: Authentication failed, or the token is invalid or expired.</description></item>
        /// <item><description><see cref="TConnectionResult.gRpcPermissionError"/>: The user lacks permission.</description></item>
        /// <item><description><see cref="TConnectionResult.gRpcConnectionError"/>: A connection error occurred during the operation.</description></item>
        /// </list>
        /// </returns>
        private async Task<TConnectionResult> LogInToService()
        {
            TConnectionResult r;

            try
            {
                // Null after ClearUserInfo; recreated here so the header below has somewhere to
                // go.
                _userInfo.token ??= new Metadata();

                var productionSettings = ProductionSettings.Instance;

                // The request carries the stored user name, the selected uid and the endpoint
                // session token as the password. The deadline is the current UTC time plus
                // Grpc.DeadlineSeconds from production settings, and _tasksCancelTkn aborts the
                // call on disconnect.
                var reply = await _authClient.AuthenticateAsync(
                    new AuthenticationRequest { UserName = _userInfo.user, UId = _userInfo.uid, Password = _userInfo.valSession, AppLevel = _userInfo.appLevel },
                    null,
                    DateTime.UtcNow.AddSeconds(productionSettings.Grpc.DeadlineSeconds),
                    _tasksCancelTkn).ConfigureAwait(true);

                if (!reply.AutenticationFailure)
                {
                    // Metadata.Add appends rather than replaces; one header results here because
                    // InitUserInfo has just created empty metadata, whereas renewal clears before
                    // adding.
                    _userInfo.token.Add("Authorization", $"Bearer {reply.AccessToken}");
                    _userInfo.refreshToken = reply.RefreshToken;
                    _userInfo.expiresIn = reply.ExpiresInSeconds;
                    // The numeric profile type from the reply is cast straight to UserProfile
                    // without a range check.
                    _userInfo.profile = (UserProfile)reply.ProfileType;

                    _coreName = reply.InfoDevice.Name;
                    _coreModel = reply.InfoDevice.Model;

                    r = TConnectionResult.ConnectionOk;
                    Log.Information("[Authentication] Login successful: Device {DeviceName}, Model {DeviceModel}, Profile {UserProfile}", 
                        _coreName, _coreModel, _userInfo.profile);
                    Utils.DebugWrLn("LogInToService :: Successful authentication with Core Platform", []);
                }
                else
                {
                    r = TConnectionResult.gRpcAuthError;
                    Log.Warning("[Authentication] Login failed: Invalid credentials or insufficient permissions");
                    Utils.DebugWrLn("LogInToService :: Authentication failed with Core Platform", []);
                }
            }
            catch (RpcException rpcEx)
            {
                // PermissionDenied and Unauthenticated clear the matching flags and return their
                // own results; every other status, including network loss, becomes
                // gRpcConnectionError.
                if (rpcEx.StatusCode == StatusCode.PermissionDenied)
                {
                    _authorized = false;
                    r = TConnectionResult.gRpcPermissionError;
                    Log.Warning("[Authentication] Login failed: Permission denied");
                }
                else if (rpcEx.StatusCode == StatusCode.Unauthenticated)
                {
                    _authenticated = false;
                    _authorized = false;
                    r = TConnectionResult.gRpcAuthError;
                    Log.Warning("[Authentication] Login failed: Invalid or expired token");
                }
                else
                {
                    r = TConnectionResult.gRpcConnectionError;
                }

                // Suppress expected network errors (user has no internet)
                if (rpcEx.StatusCode != StatusCode.Unavailable && 
                    rpcEx.StatusCode != StatusCode.DeadlineExceeded && 
                    rpcEx.StatusCode != StatusCode.Cancelled)
                {
                    Log.Error("[Authentication] RPC exception: Status {StatusCode}", rpcEx.StatusCode);
                    Utils.DebugWrLn($"LogInToService (RPC) <{rpcEx.StatusCode}> :: RPC EXCEPTION: {rpcEx.Message}", []);
                }
            }
            catch (TaskCanceledException tcEx)
            {
                Utils.DebugWrLn($"LogInToService :: Authentication cancelled: {tcEx.Message}", []);
                r = TConnectionResult.gRpcConnectionError;
            }
            catch (OperationCanceledException ocEx)
            {
                Utils.DebugWrLn($"LogInToService :: Authentication operation cancelled: {ocEx.Message}", []);
                r = TConnectionResult.gRpcConnectionError;
            }
            catch (Exception ex)
            {
                // Any other exception, such as _authClient still being null, is also reported as
                // gRpcConnectionError.
                Utils.DebugWrLn($"LogInToService :: UNEXPECTED EXCEPTION: {ex.GetType().Name} - {ex.Message}", []);
                r = TConnectionResult.gRpcConnectionError;
            }

            return r;
        }
        #endregion Connection management

        #region Discover Plus Management
        /// <summary>
        /// Returns false only for an unparsable address and true when a loop is started or already
        /// running; it never waits for the first discovery message.
        /// </summary>
        public bool StartDiscoverDevices(string remoteIp1 = null, string remoteIp2 = null)
        {
            bool r = false;
            System.Net.IPAddress addr1 = null;
            System.Net.IPAddress addr2 = null;
            bool unicast = false;

            // Validate input parameters
            if (remoteIp1 != null && !System.Net.IPAddress.TryParse(remoteIp1, out addr1)) 
            {
                Log.Error("[Discovery] Start failed: Invalid RemoteIP1 format {RemoteIp1}", remoteIp1);
                return false; 
            }

            if (remoteIp2 != null && !System.Net.IPAddress.TryParse(remoteIp2, out addr2)) 
            { 
                Log.Error("[Discovery] Start failed: Invalid RemoteIP2 format {RemoteIp2}", remoteIp2);
                return false; 
            }

            // Determine Broadcast or Unicast discover
            if (remoteIp1 == null && remoteIp2 != null) { unicast = true; }
            else if (remoteIp1 != null && remoteIp2 == null) { unicast = true; }
            else if (remoteIp1 != null && remoteIp2 != null && addr1.Equals(addr2)) { unicast = true; }

            // Verify if a discovery task is already running.
            if (_discoverDeviceTaskCancelSrc != null)
            {
                // A running loop keeps its first addresses and mode; a new request while it runs
                // returns true without applying the new arguments, so a change of target needs
                // StopDiscoverDevices first.
                if (!_discoverDeviceTaskCancelSrc.IsCancellationRequested)
                {
                    // Task is already active
                    Log.Warning("[Discovery] Already running: Request ignored");
                    return true; 
                }
                else
                {
                    // Task is canceled but not collected by Garbage collector. Dispose it.
                    _discoverDeviceTaskCancelSrc.Dispose();
                    _discoverDeviceTaskCancelSrc = null;
                }
            }

            // Run the discover task with new cancellation token
            if (_discoverDeviceTaskCancelSrc == null)
            {
                // The token is copied into a field so the loop started below and later stop calls
                // refer to this source.
                _discoverDeviceTaskCancelSrc = new CancellationTokenSource();
                _discoverDeviceTaskCancelTkn = _discoverDeviceTaskCancelSrc.Token;
                // The task is not awaited; the loop catches its own call errors and retries, and
                // it ends when the token is cancelled.
                _ = Task.Run(async () => { await DiscoverPlusDeviceTask(_discoverDeviceTaskCancelTkn, remoteIp1, remoteIp2, unicast).ConfigureAwait(true); });

                Log.Information("[Discovery] Started: Mode {Mode}, RemoteIP1 {RemoteIp1}, RemoteIP2 {RemoteIp2}", 
                    unicast ? "Unicast" : "Broadcast", remoteIp1 ?? "null", remoteIp2 ?? "null");
                r = true;
            }

            return r;
        }

        public bool StopDiscoverDevices()
        {
            // Stopping only cancels; the loop ends when its current read sees the token, and the
            // cancelled source stays in place until the next start or a disconnect disposes it.
            bool r = true;

            try
            {
                if (_discoverDeviceTaskCancelSrc == null)
                {
                    Log.Warning("[Discovery] Stop skipped: Not running");
                    return true;
                }

                // Cancel the task
                _discoverDeviceTaskCancelSrc.Cancel();
                Log.Information("[Discovery] Stopped");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Discovery] Stop failed: Exception occurred");
                Utils.DebugWrLn($"StopDiscover :: EXCEPTION: {ex.Message}", []);
                r = false;
            }

            return r;
        }

        /// <summary>
        /// Opens a server-streaming discovery call, raises DeviceDiscovered for every device in
        /// each message until the stream ends, then opens a new call, repeating until cancelTkn is
        /// cancelled. Unicast sends only the first address; broadcast sends both.
        /// </summary>
        private async Task DiscoverPlusDeviceTask(CancellationToken cancelTkn, string remoteIp1 = null, string remoteIp2 = null, bool unicast = false)
        {
            // Null addresses become empty strings because protobuf string fields do not accept
            // null.
            remoteIp1 ??= string.Empty;
            remoteIp2 ??= string.Empty;

            string rem1 = remoteIp1;
            string rem2 = remoteIp2;

            while (!cancelTkn.IsCancellationRequested)
            {
                try
                {
                    if (unicast)
                    {
                        // Request discovery of remote device by unicast transmission 
                        var request = new DiscoverPlusUnicastRequest { Ip = rem1 };
                        
                        // _userInfo.token is read for each new call, and renewal rewrites that
                        // same Metadata object, so a reopened stream carries the current bearer
                        // header.
                        var call = _client.DiscoverPlusDeviceUnicastStream(request, _userInfo.token, null, cancelTkn);
                        var reply = call.ResponseStream;
                        
                        // Passing cancelTkn to MoveNext stops a blocked read as soon as the loop
                        // is stopped; the check inside also skips the rest of a message once a
                        // stop has been requested.
                        while (await reply.MoveNext(cancelTkn).ConfigureAwait(true))
                        {
                            if (cancelTkn.IsCancellationRequested)
                                break;

                            foreach (DiscoveredPlusDevice dd in reply.Current.Devices)
                            { OnDeviceDiscovered(dd); }
                        }
                    }
                    else
                    {
                        // Discover devices within local network by broadcast transmission
                        var request = new DiscoverPlusRequest { Ip1 = rem1, Ip2 = rem2 };
                        
                        var call = _client.DiscoverPlusDeviceStream(request, _userInfo.token, null, cancelTkn);
                        var reply = call.ResponseStream;
                        
                        while (await reply.MoveNext(cancelTkn).ConfigureAwait(true))
                        {
                            if (cancelTkn.IsCancellationRequested)
                                break;

                            foreach (var dd in reply.Current.Devices)
                            { OnDeviceDiscovered(dd); }
                        }
                    }
                }
                catch (RpcException rpcEx)
                {
                    // A refused permission or identity clears the matching flags; other statuses,
                    // except a cancellation, mark the client as not connected, and the loop still
                    // retries in every case.
                    if (rpcEx.StatusCode == StatusCode.PermissionDenied)
                    {
                        _authorized = false;
                    }
                    else if (rpcEx.StatusCode == StatusCode.Unauthenticated)
                    {
                        _authenticated = false;
                        _authorized = false;
                    }
                    else if (rpcEx.StatusCode != StatusCode.Cancelled)
                    { _connected = false; }

                    Utils.DebugWrLn($"DiscoverPlusDeviceTask (RPC) <{rpcEx.StatusCode}> :: RPC EXCEPTION: {rpcEx.Message}", []);
                    // A 1 ms pause before reopening the stream; if a stop arrives during it,
                    // Task.Delay throws out of the catch block and the task ends there instead of
                    // looping.
                    await Task.Delay(1, cancelTkn);
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn($"DiscoverPlusDeviceTask :: {ex.Message}", []);
                    await Task.Delay(1, cancelTkn);
                }
            }
        }

        /// <summary>
        /// Every exception, including an RpcException and a null _client before any connect, is
        /// logged and turned into null, so callers must check for null. DiscoverDeviceChangeIp and
        /// DiscoverDeviceFactoryReset below follow the same rule.
        /// </summary>
        public async Task<DiscoverDeviceIdentifyReply> DiscoverDeviceIdentify(string mac, string ip)
        {
            DiscoverDeviceIdentifyReply r;
            try
            {
                // Sent with the current bearer header, no deadline and _tasksCancelTkn, so only a
                // disconnect or the server ends a call that does not answer.
                r = await _client.DiscoverDeviceIdentifyAsync(new DiscoverDeviceIdentifyRequest { Mac = mac, Ip = ip }, 
                                                              _userInfo.token, 
                                                              null, 
                                                              _tasksCancelTkn).ConfigureAwait(true);
            }
            catch (Exception ex)
            {
                Utils.DebugWrLn($"DiscoverDeviceIdentify :: EXCEPTION: {ex.Message}", []);
                r = null;
            }

            return r;
        }

        /// <summary>
        /// Sends the device MAC, its current IP and the requested new IP in one request, and
        /// returns the reply or null on any failure.
        /// </summary>
        public async Task<DiscoverDeviceChangeIpReply> DiscoverDeviceChangeIp(string mac, string ip, string newIp)
        {
            DiscoverDeviceChangeIpReply r;
            try
            {
                r = await _client.DiscoverDeviceChangeIpAsync(new DiscoverDeviceChangeIpRequest { Mac = mac, Ip = ip, Newip = newIp }, 
                                                              _userInfo.token, 
                                                              null, 
                                                              _tasksCancelTkn).ConfigureAwait(true);
            }
            catch (Exception ex)
            {
                Utils.DebugWrLn($"DiscoverDeviceChangeIp :: EXCEPTION: {ex.Message}", []);
                r = null;
            }

            return r;
        }

        /// <summary>
        /// Addresses the device by MAC and IP like the identify call, and returns null on any
        /// failure.
        /// </summary>
        public async Task<DiscoverDeviceFactoryResetReply> DiscoverDeviceFactoryReset(string mac, string ip)
        {
            DiscoverDeviceFactoryResetReply r;
            try
            {
                r = await _client.DiscoverDeviceFactoryResetAsync(new DiscoverDeviceFactoryResetRequest { Mac = mac, Ip = ip }, 
                                                                  _userInfo.token, 
                                                                  null, 
                                                                  _tasksCancelTkn).ConfigureAwait(true);
            }
            catch (Exception ex)
            {
                Utils.DebugWrLn($"DiscoverDeviceFactoryReset :: EXCEPTION: {ex.Message}", []);
                r = null;
            }

            return r;
        }
        #endregion

        #region Discover Plus Device Connect Management
        /// <summary>
        /// Follows the same rules as StartDiscoverDevices: true when a loop is already running, and
        /// a cancelled source is disposed and replaced before a new loop starts.
        /// </summary>
        public bool StartDiscoverDeviceConnect()
        {
            bool r = false;

            // Verify if a discovery task is already running.
            if (_discoverDeviceConnectTaskCancelSrc != null)
            {
                if (!_discoverDeviceConnectTaskCancelSrc.IsCancellationRequested)
                { return true; } // Task is already active
                else
                {
                    // Task is canceled but not collected by Garbage collector. Dispose it.
                    _discoverDeviceConnectTaskCancelSrc.Dispose();
                    _discoverDeviceConnectTaskCancelSrc = null;
                }
            }

            if (_discoverDeviceConnectTaskCancelSrc == null) // Task is not running
            {
                _discoverDeviceConnectTaskCancelSrc = new CancellationTokenSource();
                _discoverDeviceConnectTaskCancelTkn = _discoverDeviceConnectTaskCancelSrc.Token;
                // Not awaited; the loop handles its own errors and ends only through its token.
                _ = Task.Run(async () => { await DiscoverPlusDeviceConnectTask(_discoverDeviceConnectTaskCancelTkn).ConfigureAwait(true); });
                r = true;
            }

            return r;
        }

        /// <summary>
        /// Only cancels; the loop ends after its current read, and the cancelled source is disposed
        /// by the next start or by DisconnectFromCoreService.
        /// </summary>
        public bool StopDiscoverDeviceConnect()
        {
            bool r = true;

            try
            {
                if (_discoverDeviceConnectTaskCancelSrc == null) { return true; }

                _discoverDeviceConnectTaskCancelSrc.Cancel();
            }
            catch (Exception ex)
            {
                Utils.DebugWrLn($"StopDiscoverDeviceConnect :: EXCEPTION: {ex.Message}", []);
                r = false;
            }

            return r;
        }

        /// <summary>
        /// Opens the discover-connect stream with an empty request and raises
        /// DeviceConnectDiscoveredAll for every message. A normal end of stream reopens at once,
        /// while an error or a 60 s silence waits 5000 ms before reopening; the loop runs until
        /// cancelTkn is cancelled.
        /// </summary>
        private async Task DiscoverPlusDeviceConnectTask(CancellationToken cancelTkn)
        {
            while (!cancelTkn.IsCancellationRequested)
            {
                try
                {
                    // Send a message to the server to start ------------------------------
                    var call = _client.DiscoverPlusDeviceConnectStream(new Google.Protobuf.WellKnownTypes.Empty(), 
                                                                       _userInfo.token, 
                                                                       null, 
                                                                       cancelTkn);
                    // --------------------------------------------------------------------

                    // Create a reply stream reader --------------------------------
                    var reply = call.ResponseStream;
                    // -------------------------------------------------------------

                    // Read incoming messages --------------------------------------
                    while (!cancelTkn.IsCancellationRequested)
                    {
                        // One linked source per read gives every message a fresh 60 s window and
                        // is disposed at the end of each pass. When it fires, the read is
                        // cancelled while cancelTkn is not, so the filtered catch below lets it
                        // through to the other handlers, which wait and reopen the stream.
                        using var timeoutCts = CancellationTokenSource.CreateLinkedTokenSource(cancelTkn);
                        timeoutCts.CancelAfter(TimeSpan.FromSeconds(60)); // 60 second timeout per message                        
                        
                        // False means the server closed the stream normally; the inner loop ends
                        // and the outer loop opens a new call without waiting.
                        if (!await reply.MoveNext(timeoutCts.Token).ConfigureAwait(true))
                        { break; } // End of stream

                        // The whole device list of the message is passed on in one event rather
                        // than one event per device.
                        OnDeviceConnectDiscoveredAll(reply.Current.Devices);
                    }
                    // --------------------------------------------------------------------
                }   
                catch (OperationCanceledException) when (cancelTkn.IsCancellationRequested) { break; } // Exit loop if cancellation was requested
                catch (RpcException rpcEx)
                {
                    // The same flag rules as in DiscoverPlusDeviceTask: permission and identity
                    // errors clear the matching flags, other non-cancelled statuses clear
                    // _connected.
                    if (rpcEx.StatusCode == StatusCode.PermissionDenied)
                    {
                        _authorized = false;
                    }
                    else if (rpcEx.StatusCode == StatusCode.Unauthenticated)
                    {
                        _authenticated = false;
                        _authorized = false;
                    }
                    else if (rpcEx.StatusCode != StatusCode.Cancelled)
                    { _connected = false; }

                    Utils.DebugWrLn($"StartDiscover (RPC) <{rpcEx.StatusCode}> :: RPC EXCEPTION: {rpcEx.Message}", []);
                    // The 5000 ms wait uses cancelTkn, so a stop during the pause throws out of
                    // the catch block and ends the task.
                    await Task.Delay(cENDPOINT_URL_CHECK_REQUEST_TIMEOUT_MS, cancelTkn);
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn($"StartDiscover :: {ex.Message}", []);
                    await Task.Delay(cENDPOINT_URL_CHECK_REQUEST_TIMEOUT_MS, cancelTkn);
                }
            }
        }
        #endregion

        #region Data Stream Management
        /// <summary>
        /// Tunnels keyed by the canonical "ip:port" text of the parsed address; the dictionary owns
        /// each stream, so whoever removes an entry must dispose it.
        /// </summary>
        private readonly ConcurrentDictionary<string, DeviceUdpStream> _deviceUdpStreams = new();

        /// <summary>
        /// Maps a tunnel key to the local port it used when it was removed with saveForReuse. Only
        /// the first saved port per key is kept: a port 50123 saved earlier stays even if the
        /// tunnel is later removed while on 50200.
        /// </summary>
        private readonly ConcurrentDictionary<string, int> _deviceUdpStreamsRecycle = new();

        /// <summary>
        /// Returns false with localPort set when a running tunnel to the same endpoint exists,
        /// whereas AddTcpDataStream returns true in that case. A stopped tunnel is restarted in
        /// place; otherwise a new one is created, started and stored.
        /// </summary>
        public bool AddUdpDataStream(string remoteIp, int remotePort, out int localPort)
        {
            bool r = true;
            string remPort = remotePort.ToString();
            DeviceUdpStream stream = null;
            localPort = -1;
            string key = string.Empty;

            try
            {
                if (!IPAddress.TryParse(remoteIp, out System.Net.IPAddress ipAddr))
                { 
                    Log.Error("[Port] UDP open failed: Invalid IP address {RemoteIp}", remoteIp);
                    Utils.DebugWrLn($"AddUdpDataStream :: Invalid IP address", []);
                    return false; 
                }

                // IPAddress.ToString gives one text for every spelling of the same address, so all
                // of them share one key.
                key = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);

                // A stopped stream found here is kept in stream, which sends the code to the
                // restart branch below instead of creating a new tunnel.
                if (_deviceUdpStreams.TryGetValue(key, out stream))
                {
                    if (stream.DataStreamUp)
                    {
                        Log.Warning("[Port] UDP stream already exists: {RemoteIp}:{RemotePort}", remoteIp, remotePort);
                        Utils.DebugWrLn($"AddUdpDataStream :: Device UDP stream already exists and running [{_deviceUdpStreams.Count}]", []);
                        localPort = stream.LocalPort;
                        return false;
                    }
                    else
                        Utils.DebugWrLn($"AddUdpDataStream :: Device UDP stream already exists but not running [{_deviceUdpStreams.Count}]", []);                   
                }

                // Local port order: a running TCP tunnel to the same endpoint lends its number if
                // that number is free for UDP, then a recycled port, then 60000; if all fail, 0
                // goes to DeviceUdpStream unchanged. For example, a TCP tunnel on local 50123
                // makes the UDP tunnel to the same endpoint use 50123 as well.
                if (stream == null)
                {
                    int lPort = 0;
                    string remoteIpPortKeyUdp = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);

                    // Sharing needs the TCP tunnel to be running; a stopped TCP tunnel lends
                    // nothing.
                    if (_deviceTcpStreams.TryGetValue(remoteIpPortKeyUdp, out DeviceTcpStream tcpStream) && tcpStream.DataStreamUp)
                    {
                        int tcpLocalPort = tcpStream.LocalPort;
                        if (!DeviceUdpStream.IsUdpPortInUse(tcpLocalPort))
                        {
                            lPort = tcpLocalPort;                            
                            Utils.DebugWrLn($"AddUdpDataStream :: Reusing TCP local port {lPort} for UDP tunnel to {remoteIp}:{remotePort}", []);
                        }
                        else
                        { Utils.DebugWrLn($"AddUdpDataStream :: TCP local port {tcpLocalPort} is occupied for UDP, using new port for {remoteIp}:{remotePort}", []); }
                    }

                    if (lPort == 0)
                    {
                        // Leaves lPort at 0 when no port is recycled for the key or when the
                        // recycled port is in use.
                        FbGetRemoteIpPortForUdpReuse(key, out lPort);
                        if (lPort == 0)
                        {
                            // 60000 is taken only when no UDP tunnel of this client already uses
                            // it and the OS reports it free.
                            if (IsDefaultPortOfMeldarelDevicesFree())
                            { lPort = cDEFAULT_PORT_MELDAREL_DEVICES; }
                        }
                    }

                    stream = new DeviceUdpStream(remoteIp, remPort, lPort);

                    // TryAdd fails only if another thread added the key after the lookup above;
                    // the new stream is then disposed and false returned.
                    if (_deviceUdpStreams.TryAdd(key, stream))
                    {
                        // Each start gets a new SendUdpData call with the current header and with
                        // neither a deadline nor a cancellation token, so the stream is ended by
                        // Stop, Dispose or the channel shutdown.
                        stream.Start(_client.SendUdpData(_userInfo.token, null, default));

                        localPort = stream.LocalPort;
                        Log.Information("[Port] UDP opened: {RemoteIp}:{RemotePort} -> Local {LocalPort}", remoteIp, remotePort, localPort);
                    }
                    else
                    {
                        Log.Error("[Port] UDP open failed: Cannot add stream {RemoteIp}:{RemotePort}", remoteIp, remotePort);
                        Utils.DebugWrLn($"AddUdpDataStream :: Can't add device UDP stream", []);
                        stream.Dispose();
                        stream = null;
                        r = false;
                    }
                }
                else
                {
                    // A restarted stream keeps its existing local port; a new SendUdpData call is
                    // opened for it.
                    stream.Start(_client.SendUdpData(_userInfo.token, null, default));

                    localPort = stream.LocalPort;
                    Log.Information("[Port] UDP reused: {RemoteIp}:{RemotePort} -> Local {LocalPort}", remoteIp, remotePort, localPort);
                    Utils.DebugWrLn($"AddUdpDataStream :: reusing UDP stream, localport: {stream.LocalPort}", []);
                }
            }
            catch (Exception ex)
            {
                Utils.DebugWrLn($"AddUdpDataStream :: EXCEPTION: {ex.Message}", []);

                // If the key is in the dictionary, the stream belongs to it and is not disposed
                // here; otherwise the stream built in this call is disposed.
                if (_deviceUdpStreams.ContainsKey(key))
                { return false; }
                else
                {
                    stream?.Dispose();
                    r = false;
                }
            }

            if (r)
            {
                Utils.DebugWrLn($"UDP Stream Added: {remoteIp}:{remotePort} (Total: {_deviceUdpStreams.Count})", []);
                UpdateHealthMetrics();
            }

            return r;
        }

        /// <summary>
        /// Removes and disposes the tunnel, first parking its local port when saveForReuse is true.
        /// Returns false for an unparsable IP, an unknown key or a removal lost to another thread.
        /// </summary>
        public bool RemoveUdpDataStream(string remoteIp, int remotePort, bool saveForReuse = false)
        {
            bool r = true;

            try
            {
                if (!IPAddress.TryParse(remoteIp, out System.Net.IPAddress ipAddr))
                {
                    Log.Error("[Port] UDP close failed: Invalid IP address {RemoteIp}", remoteIp);
                    Utils.DebugWrLn($"RemoveUdpDataStream :: Invalid IP address", []);
                    return false; 
                }

                var key = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);
                if (!_deviceUdpStreams.ContainsKey(key)) 
                {
                    Log.Warning("[Port] UDP close skipped: Stream not found {RemoteIp}:{RemotePort}", remoteIp, remotePort);
                    Utils.DebugWrLn($"RemoveUdpDataStream :: Device stream doesn't exist", []);
                    return false; 
                }

                // TryRemove can still fail if another thread removed the key after ContainsKey;
                // only the thread that removes an entry disposes it.
                if (_deviceUdpStreams.TryRemove(key, out DeviceUdpStream stream))
                {
                    var localPort = stream.LocalPort;
                    if (saveForReuse)
                    {
                        // The port is saved before Dispose; if a port is already parked for the
                        // key, that older one is kept.
                        FbSaveRemoteIpPortForUdpReuse(key, stream.LocalPort); // Save the remote IP and port for reuse
                    }
                    stream.Dispose();
                    stream = null;
                    
                    Log.Information("[Port] UDP closed: {RemoteIp}:{RemotePort}, Local {LocalPort}", remoteIp, remotePort, localPort);
                    
                    UpdateHealthMetrics();
                }
                else
                {
                    Log.Error("[Port] UDP close failed: Cannot remove stream {RemoteIp}:{RemotePort}", remoteIp, remotePort);
                    Utils.DebugWrLn($"RemoveUdpDataStream :: Can't access device stream ", []);
                    return false; 
                }
            }
            catch (Exception ex) 
            {
                Utils.DebugWrLn($"RemoveUdpDataStream :: EXCEPTION: {ex.Message}", []);
                r = false; 
            }

            if (r)
            {
                Utils.DebugWrLn($"UDP Stream Removed: {remoteIp}:{remotePort} (Total: {_deviceUdpStreams.Count})", []);
            }

            return r;
        }

        /// <summary>
        /// Restarts an existing tunnel with a new SendUdpData call; an unparsable IP, an unknown
        /// key or a failed start returns false, and the tunnel keeps its local port.
        /// </summary>
        public bool StartUdpDataStream(string remoteIp, int remotePort)
        {
            try
            {
                if (!IPAddress.TryParse(remoteIp, out System.Net.IPAddress ipAddr))
                {
                    Utils.DebugWrLn($"StartUdpDataStream :: Invalid IP address", []);
                    return false;
                }

                var key = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);
                if (!_deviceUdpStreams.ContainsKey(key)) 
                {
                    Utils.DebugWrLn($"StartUdpDataStream :: Device stream doesn't exist", []);
                    return false;
                }
                
                // The entry can vanish between ContainsKey and TryGetValue if another thread
                // removes it; that case returns false.
                if (_deviceUdpStreams.TryGetValue(key, out DeviceUdpStream stream))
                    stream.Start(_client.SendUdpData(_userInfo.token, null, default));
                else
                {
                    Utils.DebugWrLn($"StartUdpDataStream :: Can't access device stream ", []);
                    return false;
                }
            }
            catch (Exception ex) 
            { Utils.DebugWrLn($"StartUdpDataStream :: EXCEPTION: {ex.Message}", []); return false; }

            return true;
        }

        /// <summary>
        /// Stops the tunnel without removing it, so the entry and its local port stay and
        /// StartUdpDataStream can bring it back.
        /// </summary>
        public bool StopUdpDataStream(string remoteIp, int remotePort)
        {
            bool r = true;
            
            try
            {
                if (!IPAddress.TryParse(remoteIp, out System.Net.IPAddress ipAddr))
                {
                    Utils.DebugWrLn($"StopUdpDataStream :: Invalid IP address", []);
                    return false;
                }

                var key = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);
                if (!_deviceUdpStreams.ContainsKey(key)) 
                {
                    Utils.DebugWrLn($"StopUdpDataStream :: Device stream doesn't exist", []);
                    return false;
                }
                
                if (_deviceUdpStreams.TryGetValue(key, out DeviceUdpStream stream))
                    stream.Stop();
                else
                {
                    Utils.DebugWrLn($"StopUdpDataStream :: Can't access device stream ", []);
                    return false;
                }
            }
            catch (Exception ex) 
            { 
                Utils.DebugWrLn($"StopUdpDataStream :: EXCEPTION: {ex.Message}", []);
                r = false;
            }

            return r;
        }

        /// <summary>
        /// The out value has three sources: the drain port for an unparsable IP, the tunnel's port
        /// or a free recycled port when true is returned, and 0 when no tunnel exists and nothing
        /// is recyclable, because FbGetRemoteIpPortForUdpReuse overwrites it.
        /// </summary>
        public bool GetUdpDataStreamLocalPort(string remoteIp, int remotePort, out int localPort)
        {
            bool r = true;
            localPort = _drainUdpPort;

            try
            {
                if (!IPAddress.TryParse(remoteIp, out System.Net.IPAddress ipAddr))
                { return false; }

                string key = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);
                if (!_deviceUdpStreams.ContainsKey(key))
                {
                    // The UDP stream for this remote endpoint was not yet created.
                    // Try to restore the last port used for this device.
                    if (FbGetRemoteIpPortForUdpReuse(key, out localPort))
                    { return true; }  // Restored the last port used for this device.
                    // Also reached when a recycled port exists but is now in use; localPort is
                    // then 0.
                    return false;      // No reusable port.
                }
                
                if (_deviceUdpStreams.TryGetValue(key, out DeviceUdpStream stream))
                    localPort = stream.LocalPort;
                else
                {
                    Utils.DebugWrLn($"GetUdpDataStreamLocalPort :: Can't access device stream ", []);
                    return false;
                }
            }
            catch (Exception ex) 
            { 
                Utils.DebugWrLn($"GetUdpDataStreamLocalPort :: EXCEPTION: {ex.Message}", []);
                r = false;
            }

            return r;
        }

        /// <summary>
        /// The return value tells whether the tunnel exists; status carries its DataStreamUp flag
        /// and stays false when it does not.
        /// </summary>
        public bool GetUdpDataStreamStatus(string remoteIp, int remotePort, out bool status)
        {
            bool r = true;
            status = false;

            try
            {
                if (!IPAddress.TryParse(remoteIp, out System.Net.IPAddress ipAddr))
                { return false; }

                string key = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);
                
                if (!_deviceUdpStreams.ContainsKey(key)) 
                { return false; }
                
                if (_deviceUdpStreams.TryGetValue(key, out DeviceUdpStream stream))
                    status = stream.DataStreamUp;
                else
                {
                    Utils.DebugWrLn($"GetUdpDataStreamStatus :: Can't access device stream ", []);
                    return false;
                }
            }
            catch (Exception ex) 
            { 
                Utils.DebugWrLn($"GetUdpDataStreamStatus :: EXCEPTION: {ex.Message}", []);
                r = false;
            }

            return r;
        }

        /// <summary>
        /// Same shape as GetUdpDataStreamStatus, but reports the stream's ActiveStream flag instead
        /// of DataStreamUp.
        /// </summary>
        public bool GetUdpDataStreamActive(string remoteIp, int remotePort, out bool active)
        {
            bool r = true;
            active = false;

            try
            {
                if (!IPAddress.TryParse(remoteIp, out System.Net.IPAddress ipAddr))
                { return false; }

                string key = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);
                
                if (!_deviceUdpStreams.ContainsKey(key)) 
                { return false; }
                
                if (_deviceUdpStreams.TryGetValue(key, out DeviceUdpStream stream))
                    active = stream.ActiveStream;
                else
                { return false; }
            }
            catch (Exception ex) 
            { 
                Utils.DebugWrLn($"GetUdpDataStreamStatus :: EXCEPTION: {ex.Message}", []);
                r = false;
            }

            return r;
        }

        /// <summary>
        /// TCP tunnels keyed like the UDP ones; while a stream is in the dictionary its
        /// ConnectionException is wired to OnConnectionException.
        /// </summary>
        private readonly ConcurrentDictionary<string, DeviceTcpStream> _deviceTcpStreams = new();

        /// <summary>
        /// Ports parked by RemoveTcpDataStream with saveForReuse; unlike the UDP map, an entry
        /// whose port is found in use is dropped on lookup.
        /// </summary>
        private readonly ConcurrentDictionary<string, int> _deviceTcpStreamsRecycle = new();

        /// <summary>
        /// Returns true with localPort set when a running tunnel already exists, and false when
        /// validation fails or the stream cannot be added. A failure of a started tunnel is handled
        /// through ConnectionException and may re-add it later.
        /// </summary>
        public bool AddTcpDataStream(string remoteIp, int remotePort, out int localPort)
        {
            bool r = true;
            string remPort = remotePort.ToString();
            DeviceTcpStream stream = null;
            localPort = -1;
            string key = string.Empty;

            try
            {
                if (!IPAddress.TryParse(remoteIp, out System.Net.IPAddress ipAddr))
                { 
                    Log.Error("[Port] TCP open failed: Invalid IP address {RemoteIp}", remoteIp);
                    Utils.DebugWrLn($"AddTcpDataStream :: Invalid IP address", []);
                    return false; 
                }

                // ValidateConnectionState below runs before the existing-stream check, so once the
                // tunnel count has reached MaxConcurrentConnections, even a call for an already
                // running tunnel returns false.
                key = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);

                // Validate connection state before proceeding
                if (!ValidateConnectionState(remoteIp, remotePort))
                {
                    Log.Warning("[Port] TCP open failed: Connection state validation failed {RemoteIp}:{RemotePort}", remoteIp, remotePort);
                    Utils.DebugWrLn($"AddTcpDataStream :: Connection state validation failed for {remoteIp}:{remotePort}", []);
                    return false;
                }

                // A running tunnel is returned as is; a stopped one falls through to the restart
                // branch with stream set.
                if (_deviceTcpStreams.TryGetValue(key, out stream))
                {
                    if (stream.DataStreamUp)
                    {
                        Log.Warning("[Port] TCP stream already exists: {RemoteIp}:{RemotePort} -> Local {LocalPort}", remoteIp, remotePort, stream.LocalPort);
                        Utils.DebugWrLn($"AddTcpDataStream :: Device TCP stream already exists and running [{_deviceTcpStreams.Count}]", []);
                        localPort = stream.LocalPort;
                        return true;
                    }
                    else
                        Utils.DebugWrLn($"AddTcpDataStream :: Device TCP stream already exists but not running [{_deviceTcpStreams.Count}]", []);
                }

                if (stream == null)
                {
                    int lPort = 0;

                    // SSH support: port 22 / 22122
                    bool isSshPort = (remotePort == 22 || remotePort == 22122);
                    // Remote ports 22 and 22122 count as SSH and may take 22022 locally.
                    string remoteIpPortKeyTcp = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);

                    // Try UDP port sharing
                    if (_deviceUdpStreams.TryGetValue(remoteIpPortKeyTcp, out DeviceUdpStream udpStream) && udpStream.DataStreamUp)
                    {
                        // The reverse of the UDP rule: a running UDP tunnel to the same endpoint
                        // lends its local number when that number is free for TCP.
                        int udpLocalPort = udpStream.LocalPort;
                        if (!DeviceTcpStream.IsTcpPortInUse(udpLocalPort))
                        {
                            lPort = udpLocalPort;
                            Utils.DebugWrLn($"AddTcpDataStream :: Reusing UDP local port {lPort} for TCP tunnel to {remoteIp}:{remotePort}", []);
                        }
                        else
                        { Utils.DebugWrLn($"AddTcpDataStream :: UDP local port {udpLocalPort} is occupied for TCP, using new port for {remoteIp}:{remotePort}", []); }
                    }

                    if (lPort == 0)
                    {
                        // Sets lPort to the recycled port when it is free; when it is busy the
                        // entry is dropped and lPort stays 0.
                        FbGetRemoteIpPortForTcpReuse(key, out lPort);

                        // SSH Preferred Port Strategy: use 22022 for SSH if available
                        if (isSshPort && lPort == 0)
                        {
                            // 22022 is used only when nothing was shared or recycled and the OS
                            // reports it free; otherwise 0 goes to DeviceTcpStream.
                            if (!DeviceTcpStream.IsTcpPortInUse(PREFERRED_SSH_LOCAL_PORT))
                            {
                                lPort = PREFERRED_SSH_LOCAL_PORT;
                                Utils.DebugWrLn($"AddTcpDataStream :: Using preferred SSH port {PREFERRED_SSH_LOCAL_PORT} for SSH connection to {remoteIp}:{remotePort}", []);
                            }
                            else
                            {
                                Utils.DebugWrLn($"AddTcpDataStream :: Preferred SSH port {PREFERRED_SSH_LOCAL_PORT} is in use, using random port for {remoteIp}:{remotePort}", []);
                            }
                        }
                    }

                    stream = new DeviceTcpStream(null, remoteIp, remPort, lPort);

                    // TryAdd fails only if another thread added the same key after the lookup; the
                    // new stream is then detached, disposed and false returned.
                    if (_deviceTcpStreams.TryAdd(key, stream))
                    {
                        // Subscribed before Start so a failure raised while starting already
                        // reaches OnConnectionException, which removes the tunnel and schedules
                        // its reconnection.
                        stream.ConnectionException += OnConnectionException;
                        stream.Start(_client.SendTcpData(_userInfo.token, null, default));

                        localPort = stream.LocalPort;
                        Log.Information("[Port] TCP opened: {RemoteIp}:{RemotePort} -> Local {LocalPort}, Type {ConnectionType}", 
                            remoteIp, remotePort, localPort, isSshPort ? "SSH" : "Generic");
                    }
                    else
                    {
                        Log.Error("[Port] TCP open failed: Cannot add stream {RemoteIp}:{RemotePort}", remoteIp, remotePort);
                        Utils.DebugWrLn($"AddTcpDataStream :: Can't add device TCP stream", []);
                        stream.ConnectionException -= OnConnectionException;
                        stream.Dispose();
                        stream = null;
                        r = false;
                    }
                }                
                else
                {
                    // A stopped tunnel gets a new SendTcpData call; a running one is left alone,
                    // and its local port is returned either way.
                    if (!stream.DataStreamUp)                    
                    { stream.Start(_client.SendTcpData(_userInfo.token, null, default)); }

                    localPort = stream.LocalPort;                 
                    Utils.DebugWrLn($"AddTcpDataStream :: reusing TCP stream, localport: {stream.LocalPort}", []);
                }
            }
            catch (Exception ex)
            {
                Utils.DebugWrLn($"AddTcpDataStream :: EXCEPTION: {ex.Message}", []);

                if (_deviceTcpStreams.ContainsKey(key))
                { return false; }
                else 
                { 
                    stream?.Dispose();
                    r = false;
                }
            }

            if (r)
            {
                Utils.DebugWrLn($"TCP Stream Added: {remoteIp}:{remotePort} (Total: {_deviceTcpStreams.Count})", []);
                UpdateHealthMetrics();
            }

            return r;
        }

        /// <summary>
        /// Removes and disposes the tunnel, parking its local port first when saveForReuse is true.
        /// OnConnectionException and RetryConnectionWithBackoff call it with true so a reconnect
        /// can bind the same port.
        /// </summary>
        public bool RemoveTcpDataStream(string remoteIp, int remotePort, bool saveForReuse = false)
        {
            bool r = true;
            DeviceTcpStream stream = null;

            try
            {
                if (!IPAddress.TryParse(remoteIp, out System.Net.IPAddress ipAddr))
                {
                    Log.Error("[Port] TCP close failed: Invalid IP address {RemoteIp}", remoteIp);
                    Utils.DebugWrLn($"RemoveTcpDataStream :: Invalid IP address", []);
                    return false; 
                }

                var key = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);
                if (!_deviceTcpStreams.ContainsKey(key))
                {
                    Log.Warning("[Port] TCP close skipped: Stream not found {RemoteIp}:{RemotePort}", remoteIp, remotePort);
                    Utils.DebugWrLn($"RemoveTcpDataStream :: Device stream doesn't exist", []);  
                    return false; 
                }

                // As with UDP, only the thread that wins TryRemove disposes the stream.
                if (_deviceTcpStreams.TryRemove(key, out stream))
                {
                    var localPort = stream.LocalPort;
                    if (saveForReuse)
                    {
                        // Saved while the port is still known; an older port parked for the same
                        // key is kept.
                        FbSaveRemoteIpPortForTcpReuse(key, stream.LocalPort); // Save the remote IP and port for reuse
                    }
                    // Detached before Dispose, so OnConnectionException does not run for a tunnel
                    // removed on purpose, including the removal OnConnectionException makes
                    // itself.
                    stream.ConnectionException -= OnConnectionException;
                    stream.Dispose();
                    stream = null;
                    
                    Log.Information("[Port] TCP closed: {RemoteIp}:{RemotePort}, Local {LocalPort}", remoteIp, remotePort, localPort);
                }
                else
                {
                    Log.Error("[Port] TCP close failed: Cannot remove stream {RemoteIp}:{RemotePort}", remoteIp, remotePort);
                    Utils.DebugWrLn($"RemoveTcpDataStream :: Can't access device stream ", []);
                    return false; 
                }
            }
            catch (Exception ex) 
            { 
                Utils.DebugWrLn($"RemoveTcpDataStream :: EXCEPTION: {ex.Message}", []);
                r = false;
            }

            if (r)
            {
                Utils.DebugWrLn($"TCP Stream Removed: {remoteIp}:{remotePort} (Total: {_deviceTcpStreams.Count})", []);
                UpdateHealthMetrics();
            }

            return r;
        }

        public bool StartTcpDataStream(string remoteIp, int remotePort)
        {
            bool r;
            try
            {
                if (!IPAddress.TryParse(remoteIp, out System.Net.IPAddress ipAddr))
                {
                    Utils.DebugWrLn($"StartTcpDataStream :: Invalid IP address", []);
                    return false;
                }

                var key = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);
                if (!_deviceTcpStreams.ContainsKey(key))
                {
                    Utils.DebugWrLn($"StartTcpDataStream :: Device stream doesn't exist", []);  
                    return false; 
                }

                // The result of Start is passed back, so a failed start returns false.
                if (_deviceTcpStreams.TryGetValue(key, out DeviceTcpStream stream))
                    r = stream.Start(_client.SendTcpData(_userInfo.token, null, default));
                else
                {
                    Utils.DebugWrLn($"StartTcpDataStream :: Can't access device stream ", []);
                    return false;
                }
            }
            catch (Exception ex)
            {
                Utils.DebugWrLn($"StartTcpDataStream :: EXCEPTION: {ex.Message}", []);
                r = false;
            }

            return r;
        }

        /// <summary>
        /// Stops without removing; the tunnel keeps its key, local port and ConnectionException
        /// handler.
        /// </summary>
        public bool StopTcpDataStream(string remoteIp, int remotePort)
        {
            bool r = true;
            
            try
            {
                if (!IPAddress.TryParse(remoteIp, out System.Net.IPAddress ipAddr))
                {
                    Utils.DebugWrLn($"StopTcpDataStream :: Invalid IP address", []);
                    return false; 
                }

                var key = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);
                if (!_deviceTcpStreams.ContainsKey(key))
                {
                    Utils.DebugWrLn($"StopTcpDataStream :: Device stream doesn't exist", []);  
                    return false; 
                }

                if (_deviceTcpStreams.TryGetValue(key, out DeviceTcpStream stream))
                    stream.Stop();
                else
                {
                    Utils.DebugWrLn($"StopTcpDataStream :: Can't access device stream ", []);
                    return false;
                }
            }
            catch (Exception ex) 
            { 
                Utils.DebugWrLn($"StopTcpDataStream :: EXCEPTION: {ex.Message}", []);
                r = false;
            }

            return r;
        }

        public bool GetTcpDataStreamLocalPort(string remoteIp, int remotePort, out int localPort)
        {
            bool r = true;
            // -1 remains for an unparsable IP or an exception; 0 with false means no tunnel and
            // nothing recyclable; true carries the tunnel's port or a free recycled one.
            localPort = -1;
            
            try
            {
                if (!IPAddress.TryParse(remoteIp, out System.Net.IPAddress ipAddr))
                { return false; }

                string key = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);
                
                if (!_deviceTcpStreams.ContainsKey(key))
                {
                    // The TCP stream for this remote endpoint was not yet created.
                    // Try to restore the last port used for this device.
                    if (FbGetRemoteIpPortForTcpReuse(key, out localPort))
                    { return true; }  // Restored the last port used for this device.
                    return false;      // No reusable port.
                }
                
                if (_deviceTcpStreams.TryGetValue(key, out DeviceTcpStream stream))
                    localPort = stream.LocalPort;
                else
                {
                    Utils.DebugWrLn($"GetTcpDataStreamLocalPort :: Can't access device stream ", []);
                    return false;
                }
            }
            catch (Exception ex) 
            { 
                Utils.DebugWrLn($"GetTcpDataStreamLocalPort :: EXCEPTION: {ex.Message}", []);
                r = false;
            }

            return r;
        }

        /// <summary>
        /// The return value tells whether the tunnel exists; status carries its DataStreamUp flag.
        /// </summary>
        public bool GetTcpDataStreamStatus(string remoteIp, int remotePort, out bool status)
        {
            bool r = true;
            status = false;

            try
            {
                if (!IPAddress.TryParse(remoteIp, out System.Net.IPAddress ipAddr))
                { return false; }

                string key = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);
                
                if (!_deviceTcpStreams.ContainsKey(key)) 
                { return false; }
                
                if (_deviceTcpStreams.TryGetValue(key, out DeviceTcpStream stream))
                    status = stream.DataStreamUp;
                else
                {
                    Utils.DebugWrLn($"GetTcpDataStreamStatus :: Can't access device stream ", []);
                    return false;
                }
            }
            catch (Exception ex) 
            { 
                Utils.DebugWrLn($"GetTcpDataStreamStatus :: EXCEPTION: {ex.Message}", []);
                r = false;
            }

            return r;
        }

        /// <summary>
        /// Like GetTcpDataStreamStatus, but reports ActiveStream.
        /// </summary>
        public bool GetTcpDataStreamActive(string remoteIp, int remotePort, out bool active)
        {
            bool r = true;
            active = false; 

            try
            {
                if (!IPAddress.TryParse(remoteIp, out System.Net.IPAddress ipAddr))
                { return false; }

                string key = FbGetRemoteIpPortKey(ipAddr.ToString(), remotePort);
                
                if (!_deviceTcpStreams.ContainsKey(key)) 
                { return false; }
                
                if (_deviceTcpStreams.TryGetValue(key, out DeviceTcpStream stream))
                    active = stream.ActiveStream;
                else
                { return false; }
            }
            catch (Exception ex) 
            { 
                Utils.DebugWrLn($"GetTcpDataStreamStatus :: EXCEPTION: {ex.Message}", []);
                r = false;                
            }

            return r;
        }
        #endregion

        #region Authentication Session Management
        /// <summary>
        /// Timer handler that renews the bearer token with the refresh token. Success updates the
        /// header and interval and restarts the timer; a refused renewal clears the flags and
        /// retries at the old interval; any exception disconnects the client and leaves the timer
        /// stopped.
        /// </summary>
        private async void RenewSession_Elapsed(object source, ElapsedEventArgs e)
        {
            bool r = true;

            ((System.Timers.Timer)source).Stop(); // Stop

            // The timer was stopped just above so a slow renewal cannot overlap the next tick; it
            // is started again at the end only while r is true.
            try
            {
                if (_userInfo.token != null && _userInfo.refreshToken != string.Empty)
                {
                    // A blocking unary call on the timer's thread-pool thread, sent with the
                    // current header and cancelled by a disconnect. With no token or no refresh
                    // token nothing is sent and the timer is simply restarted.
                    var replyRenew = _authClient.RenewAuthentication(
                                                   new RenewAuthenticationRequest { RefreshToken = _userInfo.refreshToken },
                                                   _userInfo.token,
                                                   null,
                                                   _tasksCancelTkn);

                    // A refused renewal clears _connected and _authenticated but leaves r true, so
                    // the timer restarts with the old interval and tries again.
                    if (!replyRenew.RenewAuthenticationFailure)
                    {
                        _connected = true;
                        _authenticated = true;

                        // Clear comes before Add because Metadata.Add appends, and two
                        // Authorization entries would be sent otherwise. Calls opened later read
                        // this same object and carry the new header.
                        _userInfo.token.Clear();
                        _userInfo.token.Add("Authorization", $"Bearer {replyRenew.AccessToken}");
                        
                        // The next tick is again half of the new lifetime: 600 seconds gives
                        // 300,000 ms.
                        _userInfo.expiresIn = replyRenew.ExpiresInSeconds;
                        ((System.Timers.Timer)source).Interval = (_userInfo.expiresIn * 500);
                    }
                    else
                    {
                        _connected = false;
                        _authenticated = false;
                        Utils.DebugWrLn("RenewSession_Elapsed :: Session Token Renewal FAILED!", []);
                    }
                }
            }
            catch (RpcException ex)
            {
                // Every RpcException or other exception ends in a full disconnect, which disposes
                // this timer and nulls the field; r turns false so the disposed timer is not
                // started again.
                if (ex.StatusCode == StatusCode.Unauthenticated)
                {
                    _connected = false;
                    _authenticated = false;
                    _authorized = false;

                    await DisconnectFromCoreService().ConfigureAwait(true);
                    r = false;
                    Utils.DebugWrLn($"RenewSession_Elapsed :: RPC EXCEPTION - RENEW TOKEN FAILED: {ex.Message}", []);
                }
                else
                {
                    // PermissionDenied also clears _authorized before the disconnect; any other
                    // status disconnects with the flags left to DisconnectFromCoreService.
                    if (ex.StatusCode == StatusCode.PermissionDenied)
                    {
                        _authorized = false;
                    }

                    await DisconnectFromCoreService().ConfigureAwait(true);
                    r = false;

                    Utils.DebugWrLn($"RenewSession_Elapsed (RPC) <{ex.StatusCode}> :: RPC EXCEPTION: {ex.Message}", []);
                }
            }
            catch (Exception ex)
            {
                // Non-RPC failures, such as a null _authClient, disconnect the same way.
                await DisconnectFromCoreService().ConfigureAwait(true);
                r = false;
                Utils.DebugWrLn($"RenewSession_Elapsed :: CLIENT EXCEPTION: {ex.Message}", []);
            }

            if (r)
            { ((System.Timers.Timer)source).Start(); }
        }
        #endregion

        #region Debug 
        /// <summary>
        /// Maps PermissionDenied to gRpcPermissionError, Unimplemented to gRPCUnimplemented,
        /// Unauthenticated to gRpcAuthError and every other status, including Unavailable and
        /// Cancelled, to gRpcConnectionError.
        /// </summary>
        private TConnectionResult FGetGrpcConnectionError(StatusCode status)
        {
            TConnectionResult r;

            switch (status)
            {
                case StatusCode.PermissionDenied:
                    r = TConnectionResult.gRpcPermissionError;
                    break;

                case StatusCode.Unimplemented:
                    r = TConnectionResult.gRPCUnimplemented;
                    break;

                case StatusCode.Unauthenticated:
                    r = TConnectionResult.gRpcAuthError;
                    break;

                default:
                    r = TConnectionResult.gRpcConnectionError;
                    break;
            }

            return r;
        }
        /// <summary>
        /// Generates a formatted string key by combining an IP address and port separated by a colon.
        /// </summary>
        /// <param name="ip">The ip address. Example: 192.168.0.10.</param>
        /// <param name="port">The port number. Example: 12345.</param>
        /// <returns>A string in the format "IP:Port" combining the IP address and port. Example: "192.168.0.10:12345".</returns>
        private string FbGetRemoteIpPortKey(string ip, int port)
        {
            return string.Format("{0}:{1}", ip, port.ToString());
        }

        /// <summary>
        /// Generates a formatted string key by combining an IP address and port as strings separated by a colon.
        /// </summary>
        /// <remarks>This method is useful for creating unique identifiers or keys based on an IP address
        /// and port combination.</remarks>
        /// <param name="ip">The IP address as a string. Example: "192.168.0.10"</param>
        /// <param name="port">The port number as a string. Example: "12345"</param>
        /// <returns>A string in the format "IP:Port" combining the IP address and port. Example: "192.168.0.10:12345"</returns>
        private string FbGetRemoteIpPortKey(string ip, string port)
        {
            return string.Format("{0}:{1}", ip, port);
        }
   
        /// <summary>
        /// Masks an email address for privacy by replacing most characters with asterisks.
        /// </summary>
        /// <param name="email">The email address to mask.</param>
        /// <returns>Masked email address.</returns>
        private string MaskEmail(string email)
        {
            if (string.IsNullOrEmpty(email))
                return "unknown";

            int atIndex = email.IndexOf('@');
            if (atIndex <= 0)
                return "***";

            string localPart = email.Substring(0, atIndex);
            string domainPart = email.Substring(atIndex);

            if (localPart.Length == 1)
                return localPart + "***" + domainPart;
            else if (localPart.Length == 2)
                return localPart[0] + "*" + domainPart;
            else
                return localPart[0] + "***" + domainPart;
        }

        /// <summary>
        /// Returns true both when the port is stored and when a port was already stored for the
        /// key, in which case the existing value is kept.
        /// </summary>
        private bool FbSaveRemoteIpPortForUdpReuse(string udpStreamKey, int lPort)
        {
            bool r;

            if (!_deviceUdpStreamsRecycle.ContainsKey(udpStreamKey))
            { r = _deviceUdpStreamsRecycle.TryAdd(udpStreamKey, lPort); }
            else
            { r = true; }

            return r;
        }

        /// <summary>
        /// Returns true with the parked port only when it is free right now; otherwise localPort is
        /// 0. A busy entry stays in the map, unlike in FbGetRemoteIpPortForTcpReuse.
        /// </summary>
        private bool FbGetRemoteIpPortForUdpReuse(string udpStreamKey, out int localPort)
        {
            // Try to get the port from the key, this is used for reuse of the udp port number
            if (!_deviceUdpStreamsRecycle.TryGetValue(udpStreamKey, out localPort))
            { localPort = 0; return false; }

            // Check if the port is free to use
            if (DeviceUdpStream.IsUdpPortInUse(localPort))
            { localPort = 0; return false; }

            // Port is free, return true with the port number
            return true;
        }

        /// <summary>
        /// Expects the key in the "ip:port" form built by FbGetRemoteIpPortKey; returns false when
        /// nothing was parked under it.
        /// </summary>
        public bool RemoveLocalUdpPortConnectionReuse(string udpStreamKey)
        {
            return _deviceUdpStreamsRecycle.TryRemove(udpStreamKey, out _);
        }

        private bool IsDefaultPortOfMeldarelDevicesFree()
        {
            // Checks this client's own tunnels first and asks the OS only when none of them holds
            // 60000.
            if (_deviceUdpStreams.Values.Any(stream => stream.LocalPort == cDEFAULT_PORT_MELDAREL_DEVICES))
                return false;

            if (DeviceUdpStream.IsUdpPortInUse(cDEFAULT_PORT_MELDAREL_DEVICES))
                return false;

            return true;
        }
        
        /// <summary>
        /// Same rule as the UDP variant: the first port parked for a key stays, and a later save
        /// reports true without changing it.
        /// </summary>
        private bool FbSaveRemoteIpPortForTcpReuse(string tcpStreamKey, int lPort)
        {
            bool r;

            // Store the remote IP and port for reuse
            if (!_deviceTcpStreamsRecycle.ContainsKey(tcpStreamKey))
            {
                r = _deviceTcpStreamsRecycle.TryAdd(tcpStreamKey, lPort);
            }
            else
            {
                // If the key already exists, do not save for reuse
                r = true;
            }

            return r;
        }

        /// <summary>
        /// Returns true with the parked port when it is free; a port found in use removes the
        /// entry, so later lookups for that key fall back to other ports.
        /// </summary>
        private bool FbGetRemoteIpPortForTcpReuse(string tcpStreamKey, out int localPort)
        {
            localPort = 0;

            // Check if stream previously used that port
            if (!_deviceTcpStreamsRecycle.TryGetValue(tcpStreamKey, out int port))
            { return false; }

            // Check if the port is free to use
            if (DeviceTcpStream.IsTcpPortInUse(port))
            {
                // Port is in use, remove the key from the recycle dictionary
                RemoveLocalTcpPortConnectionReuse(tcpStreamKey);
                localPort = 0;
                return false;
            }

            // Port is free, return true with the port number
            localPort = port;
            return true;
        }

        /// <summary>
        /// Public counterpart for callers who want a later tunnel to that endpoint not to reuse its
        /// old port.
        /// </summary>
        public bool RemoveLocalTcpPortConnectionReuse(string tcpStreamKey)
        {
            return _deviceTcpStreamsRecycle.TryRemove(tcpStreamKey, out _);
        }

        /// <summary>
        /// Handles a failure of a running TCP tunnel: it removes the tunnel with its port parked
        /// and starts RetryConnectionWithBackoff without awaiting it.
        /// </summary>
        private void OnConnectionException(object sender, DeviceTcpStreamConfig deviceTcpStreamConfig)
        {
            // The key doubles as the guard in _streamsInReconnection, whose TryAdd below fails
            // while a reconnection for the same endpoint is pending, so repeated events start only
            // one.
            string tcpStreamKey = FbGetRemoteIpPortKey(deviceTcpStreamConfig.DeviceAddr, deviceTcpStreamConfig.DevicePort);

            // Prevent multiple simultaneous reconnection attempts
            if (!_streamsInReconnection.TryAdd(tcpStreamKey, true))
            {
                Log.Debug("TCP Reconnection Skipped: Already in progress: {RemoteIp}:{RemotePort}", deviceTcpStreamConfig.DeviceAddr, deviceTcpStreamConfig.DevicePort);
                Utils.DebugWrLn($"TCP Reconnection already in progress for {deviceTcpStreamConfig.DeviceAddr}:{deviceTcpStreamConfig.DevicePort} - skipping", []);
                return;
            }

            try
            {
                Log.Warning("[Connection] TCP connection lost: Initiating automatic reconnection {RemoteIp}:{RemotePort}", deviceTcpStreamConfig.DeviceAddr, deviceTcpStreamConfig.DevicePort);
                Utils.DebugWrLn($"TCP Connection exception for {deviceTcpStreamConfig.DeviceAddr}:{deviceTcpStreamConfig.DevicePort} - Reconnecting...", []);

                // saveForReuse true parks the local port, so the AddTcpDataStream in the retry can
                // bind the same number while it is still free.
                RemoveTcpDataStream(deviceTcpStreamConfig.DeviceAddr, deviceTcpStreamConfig.DevicePort, true);

                // Runs in the background; the guard is cleared either by
                // RetryConnectionWithBackoff just before its first add, or 5000 ms later by the
                // continuation scheduled in finally, whichever comes first.
                _ = RetryConnectionWithBackoff(deviceTcpStreamConfig.DeviceAddr, deviceTcpStreamConfig.DevicePort);
            }
            finally
            {
                // Remove from in-progress set after a delay to allow retry to start
                _ = Task.Delay(cENDPOINT_URL_CHECK_REQUEST_TIMEOUT_MS)
                        .ContinueWith(_ => _streamsInReconnection.TryRemove(tcpStreamKey, out bool _));
            }
        }

        /// <summary>
        /// Retries up to Grpc.MaxRetryAttempts times, doubling the wait each time, and stops at the
        /// first successful AddTcpDataStream. Each attempt goes through ValidateConnectionState, so
        /// after a disconnect has cleared the token every attempt fails until the limit is reached.
        /// </summary>
        private async Task RetryConnectionWithBackoff(string deviceAddr, int devicePort)
        {
            var productionSettings = ProductionSettings.Instance;
            int maxRetries = productionSettings.Grpc.MaxRetryAttempts;
            // InitialBackoffSeconds times 1000 turns seconds into milliseconds.
            int baseDelayMs = productionSettings.Grpc.InitialBackoffSeconds * cENDPOINT_URL_CHECK_JITTER_MS;
            string tcpStreamKey = FbGetRemoteIpPortKey(deviceAddr, devicePort);

            for (int attempt = 1; attempt <= maxRetries; attempt++)
            {
                try
                {
                    // The wait is baseDelayMs × 2^(attempt − 1): with InitialBackoffSeconds 2 the
                    // attempts wait 2000, 4000 and 8000 ms.
                    int delayMs = baseDelayMs * (int)Math.Pow(2, attempt - 1); // Exponential backoff
                    Utils.DebugWrLn($"TCP Reconnection attempt {attempt}/{maxRetries} for {deviceAddr}:{devicePort} - waiting {delayMs}ms", []);
                    
                    await Task.Delay(delayMs);

                    Utils.DebugWrLn($"TCP Reconnection attempt {attempt} for {deviceAddr}:{devicePort}", []);

                    // A tunnel added for this endpoint by someone else during the wait is removed
                    // with its port parked and re-created below, with a 500 ms pause before the
                    // add.
                    if (_deviceTcpStreams.ContainsKey(tcpStreamKey))
                    {
                        Utils.DebugWrLn($"TCP Reconnection :: Forcing cleanup of existing stream for {deviceAddr}:{devicePort}", []);
                        RemoveTcpDataStream(deviceAddr, devicePort, true);
                        await Task.Delay(500); // Small delay to ensure cleanup completes
                    }

                    // The guard is cleared before the add so a failure of the new tunnel can start
                    // a reconnection of its own.
                    _streamsInReconnection.TryRemove(tcpStreamKey, out _);
                    
                    // A successful add restores the parked local port if it is still free, so
                    // local clients can reconnect to the same number.
                    if (AddTcpDataStream(deviceAddr, devicePort, out _))
                    {
                        Utils.DebugWrLn($"TCP Reconnection successful on attempt {attempt} for {deviceAddr}:{devicePort}", []);
                        return; // Success, exit retry loop
                    }
                    else
                    {
                        Utils.DebugWrLn($"TCP Reconnection failed on attempt {attempt} for {deviceAddr}:{devicePort}", []);
                    }
                }
                catch (Exception ex)
                {
                    Utils.DebugWrLn($"TCP Reconnection exception on attempt {attempt} for {deviceAddr}:{devicePort}: {ex.Message}", []);
                }
            }

            Utils.DebugWrLn($"TCP Reconnection failed after {maxRetries} attempts for {deviceAddr}:{devicePort}", []);
        }

        /// <summary>
        /// Keys of TCP tunnels with a reconnection pending; the value is unused, only the presence
        /// of the key counts.
        /// </summary>
        private readonly ConcurrentDictionary<string, bool> _streamsInReconnection = new();
        
        /// <summary>
        /// Validates the connection state before attempting to open a new TCP stream
        /// </summary>
        /// <param name="remoteIp">The remote IP to connect to</param>
        /// <param name="remotePort">The remote port to connect to</param>
        /// <returns>True if connection state is valid, false otherwise</returns>
        private bool ValidateConnectionState(string remoteIp, int remotePort)
        {
            // Checks run in this order: client and token present, tunnel count below
            // MaxConcurrentConnections, address parseable and port between 1 and 65535. Any
            // failure or exception returns false.
            try
            {
                // Check if main client connection is still valid
                if (_client == null)
                {
                    Utils.DebugWrLn($"ValidateConnectionState :: gRPC client is null", []);
                    return false;
                }

                // Check if we have valid authentication
                if (_userInfo.token == null)
                {
                    Utils.DebugWrLn($"ValidateConnectionState :: Authentication token is null", []);
                    return false;
                }

                // Check if we're not exceeding maximum concurrent connections
                var productionSettings = ProductionSettings.Instance;
                // The limit counts every TCP tunnel in the dictionary, running or stopped.
                int maxConcurrent = productionSettings.Limits.MaxConcurrentConnections;
                if (_deviceTcpStreams.Count >= maxConcurrent)
                {
                    Utils.DebugWrLn($"ValidateConnectionState :: Too many concurrent connections ({_deviceTcpStreams.Count}/{maxConcurrent})", []);
                    return false;
                }

                // Validate remote IP format
                if (!IPAddress.TryParse(remoteIp, out _))
                {
                    Utils.DebugWrLn($"ValidateConnectionState :: Invalid IP address: {remoteIp}", []);
                    return false;
                }

                // Validate port range
                if (remotePort <= 0 || remotePort > 65535)
                {
                    // Port 0, negative ports and ports above 65535 are refused before any stream
                    // is created.
                    Utils.DebugWrLn($"ValidateConnectionState :: Invalid port: {remotePort}", []);
                    return false;
                }

                // Check if stream already exists and is healthy
                string streamKey = FbGetRemoteIpPortKey(remoteIp, remotePort);
                // A stopped tunnel under this key is only logged and passes, as a running one
                // does, so AddTcpDataStream can restart it.
                if (_deviceTcpStreams.TryGetValue(streamKey, out var existingStream))
                {
                    if (existingStream != null && !existingStream.DataStreamUp)
                    {
                        Utils.DebugWrLn($"ValidateConnectionState :: Stream exists but is not running for {remoteIp}:{remotePort}", []);
                    }
                }

                Utils.DebugWrLn($"ValidateConnectionState :: Connection state validation passed for {remoteIp}:{remotePort}", []);
                return true;
            }
            catch (Exception ex)
            {
                Utils.DebugWrLn($"ValidateConnectionState :: Exception during validation: {ex.Message}", []);
                return false;
            }
        }
        
        /// <summary>
        /// Updates health metrics for connection monitoring
        /// </summary>
        private void UpdateHealthMetrics()
        {
            try
            {
                // Count active TCP streams
                int activeStreams = 0;
                
                if (_deviceTcpStreams != null)
                {
                    foreach (var stream in _deviceTcpStreams.Values)
                    {
                        if (stream != null && stream.DataStreamUp)
                            activeStreams++;
                    }
                }
            }
            catch (Exception ex)
            {
                Utils.DebugWrLn($"UpdateHealthMetrics :: Error updating metrics: {ex.Message}", []);
            }
        }

        /// <summary>
        /// Returns 1 when version1 is newer, 2 when it is older, 0 when both are equal and -1 when
        /// either string is blank or malformed, so -1 never means "older".
        /// </summary>
        public static int CompareVersions(string version1, string version2)
        {
            if (string.IsNullOrWhiteSpace(version1) || string.IsNullOrWhiteSpace(version2))
                return -1;

            version1 = version1.Split('-')[0];
            version2 = version2.Split('-')[0];

            // Split string to get parts of version number.            
            var parts1 = version1.Trim().Split('.');
            // Exactly four dot-separated numbers are required; "1.2.0" or "1.2.0.0.1" gives -1.
            var parts2 = version2.Trim().Split('.');

            // Check if each version has 4 parts
            if (parts1.Length != 4 || parts2.Length != 4)
                return -1; // Invalid format.

            // Parse parts to integers.
            var version1Numbers = new int[4];
            var version2Numbers = new int[4];

            // Every part must parse as a non-negative int; "1.x.0.0" gives -1.
            for (var i = 0; i < 4; i++)
            {
                if (!int.TryParse(parts1[i].Trim(), out version1Numbers[i]) || version1Numbers[i] < 0)
                    return -1;

                if (!int.TryParse(parts2[i].Trim(), out version2Numbers[i]) || version2Numbers[i] < 0)
                    return -1;
            }

            // Compare each part of the version
            for (var i = 0; i < 4; i++)
            {
                if (version1Numbers[i] > version2Numbers[i])
                    return 1;

                if (version1Numbers[i] < version2Numbers[i])
                    return 2;
            }

            // Versions are equal.
            return 0;
        }
        #endregion
    }
}
