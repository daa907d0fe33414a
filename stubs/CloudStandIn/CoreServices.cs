/*
 * Stand-in for the Core's gRPC services (Core.proto) on the Core port. AuthService logs a user in
 * with the session token that getEndPoint handed out and issues access and refresh tokens; every
 * other call needs "Authorization: Bearer {access token}" (AccessTokenInterceptor), and finds its
 * session and system through CoreCall. L4ToGrpcService answers for the devices of the
 * session's system (DeviceNetwork) and relays its tunnels to them (DeviceRelay).
 */
using System.Text.Json.Nodes;
using Core;
using FireBaseClient;
using Grpc.Core;
using Grpc.Core.Interceptors;

namespace CloudStandIn;

/// <summary>Refuses every call outside AuthService that has no live access token.</summary>
public sealed class AccessTokenInterceptor(CoreSessions sessions) : Interceptor
{
    private void Check(ServerCallContext context)
    {
        if (context.Method.StartsWith("/core.AuthService/", StringComparison.Ordinal))
            return;
        var header = context.RequestHeaders.GetValue("authorization") ?? "";
        var token = header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) ? header["Bearer ".Length..].Trim() : null;
        var grant = sessions.Authorize(token) ?? throw new RpcException(new Status(StatusCode.Unauthenticated, "Missing, expired or revoked access token"));
        context.UserState[typeof(CoreSessions.Grant)] = grant;
    }

    public override async Task<TResponse> UnaryServerHandler<TRequest, TResponse>(TRequest request, ServerCallContext context, UnaryServerMethod<TRequest, TResponse> continuation)
    {
        Check(context);
        return await continuation(request, context);
    }

    public override async Task<TResponse> ClientStreamingServerHandler<TRequest, TResponse>(IAsyncStreamReader<TRequest> requestStream, ServerCallContext context, ClientStreamingServerMethod<TRequest, TResponse> continuation)
    {
        Check(context);
        return await continuation(requestStream, context);
    }

    public override async Task ServerStreamingServerHandler<TRequest, TResponse>(TRequest request, IServerStreamWriter<TResponse> responseStream, ServerCallContext context, ServerStreamingServerMethod<TRequest, TResponse> continuation)
    {
        Check(context);
        await continuation(request, responseStream, context);
    }

    public override async Task DuplexStreamingServerHandler<TRequest, TResponse>(IAsyncStreamReader<TRequest> requestStream, IServerStreamWriter<TResponse> responseStream, ServerCallContext context, DuplexStreamingServerMethod<TRequest, TResponse> continuation)
    {
        Check(context);
        await continuation(requestStream, responseStream, context);
    }
}

/// <summary>What a call that passed AccessTokenInterceptor belongs to.</summary>
public static class CoreCall
{
    public static CoreSessions.Grant Grant(ServerCallContext context) => (CoreSessions.Grant)context.UserState[typeof(CoreSessions.Grant)];

    /// <summary>The system record the session is for (it may be listed under several accounts), or null.</summary>
    public static JsonObject? SystemRecord(Database db, string systemUid) =>
        (db.Get(["systems"]) as JsonObject)?.Select(account => account.Value?[systemUid]).OfType<JsonObject>().FirstOrDefault();

    /// <summary>
    /// Cancelled when the call ends, its session is released or the stand-in stops (so that long
    /// streams do not hold up shutdown).
    /// </summary>
    public static CancellationTokenSource Lifetime(ServerCallContext context) =>
        CancellationTokenSource.CreateLinkedTokenSource(context.CancellationToken, Grant(context).Session.EndedToken,
            context.GetHttpContext().RequestServices.GetRequiredService<IHostApplicationLifetime>().ApplicationStopping);
}

public sealed class AuthServiceImpl(Database db, CoreSessions sessions, StandInData data) : AuthService.AuthServiceBase
{
    /// <summary>
    /// Password is the session token from getEndPoint; UId the account acted for (the login when
    /// empty), which must be the login or one it may act for; UserName the email or uid of the
    /// login or of that account.
    /// </summary>
    public override Task<AuthenticationReply> Authenticate(AuthenticationRequest request, ServerCallContext context)
    {
        var failure = Task.FromResult(new AuthenticationReply { AutenticationFailure = true });
        var session = sessions.Find(request.Password);
        if (session == null)
            return failure;
        var userUid = string.IsNullOrEmpty(request.UId) ? session.LoginUid : request.UId;
        if (userUid != session.LoginUid && !db.IsTrue(["userAuth", session.LoginUid, userUid]))
            return failure;
        if (db.Get(["users", userUid]) is not JsonObject user)
            return failure;
        var login = db.Get(["users", session.LoginUid]) as JsonObject;
        var names = new[] { userUid, (string?)user["email"], session.LoginUid, (string?)login?["email"] };
        if (!names.Any(n => string.Equals(n, request.UserName, StringComparison.OrdinalIgnoreCase)))
            return failure;

        var system = CoreCall.SystemRecord(db, session.SystemUid);
        return Task.FromResult(new AuthenticationReply
        {
            AutenticationFailure = false,
            AccessToken = sessions.IssueAccess(session, userUid, data.CoreTokenLifetimeSeconds),
            RefreshToken = sessions.IssueRefresh(session, userUid),
            ExpiresInSeconds = data.CoreTokenLifetimeSeconds,
            ProfileType = (int)ProfileOf((string?)user["profile"]),
            InfoDevice = new InfoDevice { Name = (string?)system?["name"] ?? "", Model = (string?)system?["model"] ?? "" }
        });
    }

    public override Task<RenewAuthenticationReply> RenewAuthentication(RenewAuthenticationRequest request, ServerCallContext context)
    {
        var grant = sessions.RefreshGrant(request.RefreshToken);
        if (grant == null)
            return Task.FromResult(new RenewAuthenticationReply { RenewAuthenticationFailure = true });
        return Task.FromResult(new RenewAuthenticationReply
        {
            AccessToken = sessions.IssueAccess(grant.Session, grant.UserUid, data.CoreTokenLifetimeSeconds),
            ExpiresInSeconds = data.CoreTokenLifetimeSeconds
        });
    }

    private static UserProfile ProfileOf(string? profile) =>
        Enum.GetValues<UserProfile>().FirstOrDefault(p => string.Equals(p.ToString(), profile?.Trim(), StringComparison.OrdinalIgnoreCase));
}

/// <summary>
/// Device discovery, device commands and the TCP/UDP tunnels of the Core, for the devices of the
/// session's system (DeviceNetwork). The three discovery streams send the devices they ask for
/// every DiscoveryPeriod until the call ends (the client reopens a stream that ends, at once, so
/// ending after one answer would only make it ask again); an empty list is sent too.
/// </summary>
public sealed class L4ToGrpcServiceImpl(DeviceNetwork network) : L4ToGrpcService.L4ToGrpcServiceBase
{
    private static readonly TimeSpan DiscoveryPeriod = TimeSpan.FromSeconds(2);

    /// <summary>
    /// Broadcast discovery. ip1 and ip2 bound a range of addresses, both ends included and in
    /// either order; an empty end leaves that side open, so two empty fields (what the client sends
    /// for a plain broadcast) ask for every device. A field that is not an IPv4 address matches
    /// nothing.
    /// </summary>
    public override Task DiscoverPlusDeviceStream(DiscoverPlusRequest request, IServerStreamWriter<DiscoverPlusReply> responseStream, ServerCallContext context)
    {
        uint? low = request.Ip1 == "" ? uint.MinValue : IPv4Number(request.Ip1);
        uint? high = request.Ip2 == "" ? uint.MaxValue : IPv4Number(request.Ip2);
        if (low > high)
            (low, high) = (high, low);
        return RepeatAsync(responseStream, context, d => IPv4Number(d.Ip) is uint ip && ip >= low && ip <= high);
    }

    /// <summary>Unicast discovery: the device with that address (none for an empty or unknown one).</summary>
    public override Task DiscoverPlusDeviceUnicastStream(DiscoverPlusUnicastRequest request, IServerStreamWriter<DiscoverPlusReply> responseStream, ServerCallContext context) =>
        RepeatAsync(responseStream, context, d => request.Ip != "" && DeviceNetwork.SameIp(d.Ip, request.Ip));

    /// <summary>The devices the Core is connected to: all of them.</summary>
    public override Task DiscoverPlusDeviceConnectStream(Google.Protobuf.WellKnownTypes.Empty request, IServerStreamWriter<DiscoverPlusReply> responseStream, ServerCallContext context) =>
        RepeatAsync(responseStream, context, _ => true);

    public override Task<DiscoverDeviceIdentifyReply> DiscoverDeviceIdentify(DiscoverDeviceIdentifyRequest request, ServerCallContext context) =>
        network.Identify(SystemUid(context), request.Mac, request.Ip)
            ? Task.FromResult(new DiscoverDeviceIdentifyReply())
            : throw NoDevice(request.Mac, request.Ip);

    public override Task<DiscoverDeviceChangeIpReply> DiscoverDeviceChangeIp(DiscoverDeviceChangeIpRequest request, ServerCallContext context)
    {
        var systemUid = SystemUid(context);
        if (IPv4Number(request.Newip) == null)
            throw new RpcException(new Status(StatusCode.InvalidArgument, $"Not an IPv4 address: '{request.Newip}'"));
        if (network.AddressTaken(systemUid, request.Mac, request.Newip))
            throw new RpcException(new Status(StatusCode.AlreadyExists, $"Another device has the address {request.Newip}"));
        return network.ChangeIp(systemUid, request.Mac, request.Ip, request.Newip)
            ? Task.FromResult(new DiscoverDeviceChangeIpReply())
            : throw NoDevice(request.Mac, request.Ip);
    }

    public override Task<DiscoverDeviceFactoryResetReply> DiscoverDeviceFactoryReset(DiscoverDeviceFactoryResetRequest request, ServerCallContext context) =>
        network.FactoryReset(SystemUid(context), request.Mac, request.Ip)
            ? Task.FromResult(new DiscoverDeviceFactoryResetReply())
            : throw NoDevice(request.Mac, request.Ip);

    public override Task SendUdpData(IAsyncStreamReader<L4DataStream> requestStream, IServerStreamWriter<L4DataStream> responseStream, ServerCallContext context) =>
        RelayAsync(tcp: false, requestStream, responseStream, context);

    public override Task SendTcpData(IAsyncStreamReader<L4DataStream> requestStream, IServerStreamWriter<L4DataStream> responseStream, ServerCallContext context) =>
        RelayAsync(tcp: true, requestStream, responseStream, context);

    private async Task RelayAsync(bool tcp, IAsyncStreamReader<L4DataStream> requestStream, IServerStreamWriter<L4DataStream> responseStream, ServerCallContext context)
    {
        var systemUid = SystemUid(context);
        using var lifetime = CoreCall.Lifetime(context);
        var relay = new DeviceRelay(tcp, devaddr => network.DialAddress(systemUid, devaddr), systemUid);
        await relay.RunAsync(requestStream, responseStream, lifetime.Token);
    }

    private async Task RepeatAsync(IServerStreamWriter<DiscoverPlusReply> responseStream, ServerCallContext context, Func<DiscoveredPlusDevice, bool> wanted)
    {
        var systemUid = SystemUid(context);
        using var lifetime = CoreCall.Lifetime(context);
        try
        {
            while (true)
            {
                var reply = new DiscoverPlusReply();
                reply.Devices.AddRange(network.Devices(systemUid).Where(wanted));
                await responseStream.WriteAsync(reply, lifetime.Token);
                await Task.Delay(DiscoveryPeriod, lifetime.Token);
            }
        }
        catch (OperationCanceledException) when (CoreCall.Grant(context).Session.Ended)
        {
            throw new RpcException(new Status(StatusCode.Unauthenticated, "The session has ended"));
        }
        catch (Exception) when (lifetime.IsCancellationRequested)
        {
            // The client ended the call, or the stand-in stops.
        }
    }

    private static string SystemUid(ServerCallContext context) => CoreCall.Grant(context).Session.SystemUid;

    private static RpcException NoDevice(string mac, string ip) =>
        new(new Status(StatusCode.NotFound, $"No device with MAC '{mac}' and address '{ip}'"));

    /// <summary>The IPv4 address as a number that orders like the address, or null.</summary>
    private static uint? IPv4Number(string text) =>
        System.Net.IPAddress.TryParse(text, out var address) && address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork
            ? System.Buffers.Binary.BinaryPrimitives.ReadUInt32BigEndian(address.GetAddressBytes())
            : null;
}
