using System.IO;
using System.Threading.Tasks;
using FireBaseClient;
using MELDAREL.velneVia.L4ToGrpc;
using Xunit;
using Result = MELDAREL.velneVia.L4ToGrpc.L4ToGrpcClient.TConnectionResult;

namespace LibraryTests;

/// <summary>The stand-in with Core access tokens that live 2 s.</summary>
public sealed class ShortTokenStandIn() : StandIn(Write())
{
    public const int Lifetime = 2;
    private static readonly string File_ = Path.Combine(Path.GetTempPath(), "L4ToGrpcClient.Tests-short-token.json");

    private static string Write()
    {
        var data = Cloud.Data.DeepClone();
        data["standIn"]["coreTokenLifetimeSeconds"] = Lifetime;
        File.WriteAllText(File_, data.ToJsonString());
        return File_;
    }

    public override void Dispose()
    {
        base.Dispose();
        File.Delete(File_);
    }
}

public class RenewalTests : IClassFixture<ShortTokenStandIn>
{
    [Fact]
    public async Task Renewal_KeepsTheSessionPastSeveralLifetimes_UntilTheCoreRefusesIt()
    {
        using var client = new L4ToGrpcClient();
        Assert.Equal(Result.ConnectionOk, await client.ConnectAsync());
        try
        {
            await Task.Delay(ShortTokenStandIn.Lifetime * 3500);
            Assert.True(client.Connected);
            // Any Core call refuses an expired access token.
            var device = Cloud.Device("TCP");
            Assert.NotNull(await client.DiscoverDeviceIdentify((string)device["mac"], (string)device["ip"]));

            // Released elsewhere (as another sign-in of the login may do), the session's tokens end and the next renewal is refused.
            // (This comes last also because the disconnect below must not meet a renewal in flight: RenewSession_Elapsed
            // restarts the timer that DisconnectFromCoreService has disposed, and its ObjectDisposedException ends the process.)
            using (var db = new FireBaseRealTimeDataBase())
            {
                Assert.True(await db.LoginAsyncUser(Cloud.Email, Cloud.Password));
                Assert.True(await db.releaseEndPoint(Cloud.SystemUid, client.Session()));
            }
            Assert.True(await Cloud.Eventually(() => !client.Connected, ShortTokenStandIn.Lifetime * 2000));
        }
        finally { await client.DisconnectFromCoreService(); }
    }
}
