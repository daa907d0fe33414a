using System;
using System.Linq;
using System.Threading.Tasks;
using Core;
using Firebase.Database;
using Grpc.Net.Client;
using MELDAREL.velneVia.L4ToGrpc;
using Xunit;
using Result = MELDAREL.velneVia.L4ToGrpc.L4ToGrpcClient.TConnectionResult;

namespace LibraryTests;

/// <summary>
/// xUnit creates one StandIn for all the tests of this class.
/// </summary>
public class ConnectionTests : IClassFixture<StandIn>
{
    [Fact]
    public async Task GetSystems_ReturnsTheLoginsSystems_AndNoneForAWrongPassword()
    {
        using var client = new L4ToGrpcClient();
        var systems = await client.RemoteFirebaseGetSystemsAsync(Cloud.Email, Cloud.Password);
        var expected = Cloud.Data["database"]["systems"][Cloud.Login].AsObject().Select(s => s.Key);
        // The systems are compared as sorted uid lists, so their order does not matter. The
        // expected uids come from data.json under the login's systems.
        Assert.Equal(expected.OrderBy(s => s), systems.Select(s => s.uid).OrderBy(s => s));

        // A wrong password is not an empty list but a FirebaseException whose message carries the
        // 401 status.
        var refused = await Assert.ThrowsAsync<FirebaseException>(() => client.RemoteFirebaseGetSystemsAsync(Cloud.Email, "wrong-pw"));
        Assert.Contains("401", refused.Message);
    }

    [Fact]
    public async Task Connect_TellsBlankParametersWrongPasswordAndRefusedEndpointApart()
    {
        using var client = new L4ToGrpcClient();
        // The core id here is whitespace only. ConnectAsync passes the same empty third argument
        // and connects, so the blank core id is what yields the parameters error.
        Assert.Equal(Result.velneViaParamsError, await client.ConnectToCoreService(Cloud.Email, Cloud.Password, "", "CC-25-0401", " ", "1.2.0.0", tAppLevel.AppLevel4));
        Assert.Equal(Result.velneViaAuthError, await client.ConnectAsync(password: "wrong-pw"));
        // A core id other than the installer's own system is refused when the endpoint is
        // requested, and this is reported as an access error, not an auth error.
        Assert.Equal(Result.velneViaAccessError, await client.ConnectAsync(coreId: "sysMad1"));
        Assert.False(client.Connected);
    }

    [Fact]
    public async Task Connect_ReachesTheCore_WithItsNameModelAndWebPages()
    {
        using var client = new L4ToGrpcClient();
        Assert.Equal(Result.ConnectionOk, await client.ConnectAsync());
        try
        {
            Assert.True(client.Connected);
            Assert.Equal((string)Cloud.SystemRecord["name"], client.CoreName);
            Assert.Equal((string)Cloud.SystemRecord["model"], client.CoreModel);
            var session = client.Session();
            // Session() is cut from CoreUrl after "&p=", so these two checks verify the addresses'
            // prefix, path and user, not the token's value.
            Assert.Equal($"{StandIn.CoreEndpoint}/?u={Cloud.Login}&p={session}", client.CoreUrl);
            Assert.Equal($"{StandIn.CoreEndpoint}/control/?u={Cloud.Login}&p={session}", client.EvacControlUrl);
            Assert.True(await SessionWorks(session));
        }
        finally { await client.DisconnectFromCoreService(); }
    }

    [Fact]
    public async Task Disconnect_ReleasesTheEndpoint()
    {
        using var client = new L4ToGrpcClient();
        Assert.Equal(Result.ConnectionOk, await client.ConnectAsync());
        var session = client.Session();

        await client.DisconnectFromCoreService();

        Assert.False(client.Connected);
        // The token that worked before must now be refused by the Core. This shows that
        // disconnecting releases the session on the Core, not just in local state.
        Assert.False(await SessionWorks(session));
    }

    /// <summary>Whether the Core still signs the login in with that session token.</summary>
    private static async Task<bool> SessionWorks(string session)
    {
        using var channel = GrpcChannel.ForAddress(StandIn.CoreEndpoint, new GrpcChannelOptions { HttpHandler = new System.Net.Http.WinHttpHandler() });
        // The session token is sent in the password field. AutenticationFailure is spelled as the
        // generated message defines it.
        var reply = await new AuthService.AuthServiceClient(channel).AuthenticateAsync(new AuthenticationRequest { UserName = Cloud.Login, Password = session, AppLevel = tAppLevel.AppLevel4 });
        return !reply.AutenticationFailure;
    }
}
