/*
 * Discovery and device-command tests. xUnit makes a new instance per test, so InitializeAsync
 * connects a fresh client before each test and DisposeAsync disconnects it after. Discovery events
 * arrive on other threads into a concurrent queue. Tests poll that queue with Cloud.Eventually,
 * then wait a little longer before comparing, so that a late extra reply would still fail the
 * check. Device addresses come from data.json, looked up by protocol. Each stop test drains the
 * queue after stopping and then expects silence for longer than the Core's discovery period.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Core;
using MELDAREL.velneVia.L4ToGrpc;
using Xunit;
using Result = MELDAREL.velneVia.L4ToGrpc.L4ToGrpcClient.TConnectionResult;

namespace LibraryTests;

/// <summary>Discovery and device commands on the Core's network (devices of the system in data.json).</summary>
public class DeviceTests : IClassFixture<StandIn>, IAsyncLifetime
{
    private readonly L4ToGrpcClient _client = new();
    /// <summary>
    /// The queue is concurrent because DeviceDiscovered is raised on threads other than the test's.
    /// </summary>
    private readonly ConcurrentQueue<DiscoveredPlusDevice> _discovered = new();

    public async Task InitializeAsync()
    {
        Assert.Equal(Result.ConnectionOk, await _client.ConnectAsync());
        // The handler is subscribed once per instance, so only this test's discoveries land in
        // this queue.
        _client.DeviceDiscovered += (_, d) => _discovered.Enqueue(d);
    }

    public async Task DisposeAsync() => await _client.DisconnectFromCoreService();

    /// <summary>
    /// First throws if data.json has no device with that protocol, which fails the test at lookup.
    /// </summary>
    private static string Ip(string protocol) => (string)Cloud.Device(protocol)["ip"];
    private static string Mac(string protocol) => (string)Cloud.Device(protocol)["mac"];
    /// <summary>
    /// A fresh set on every read, so repeated replies from the same device count once.
    /// </summary>
    private HashSet<string> DiscoveredIps => new(_discovered.Select(d => d.Ip));

    [Fact]
    public async Task BroadcastDiscovery_ReportsTheDevicesInTheRange_UntilStopped()
    {
        // The range runs from the UDP device's address to the HTTP device's address, and the final
        // check demands exactly those two devices.
        Assert.True(_client.StartDiscoverDevices(Ip("UDP"), Ip("HTTP")));
        Assert.True(await Cloud.Eventually(() => DiscoveredIps.Count >= 2));
        // The short wait lets any extra device reply arrive before the equality check.
        await Task.Delay(300);
        Assert.Equal(new HashSet<string> { Ip("UDP"), Ip("HTTP") }, DiscoveredIps);

        Assert.True(_client.StopDiscoverDevices());
        // The 500 ms lets replies already in flight land before draining, so that only replies
        // arriving after the stop can fail the empty check.
        await Task.Delay(500);
        while (_discovered.TryDequeue(out _)) { }
        await Task.Delay(2500); // longer than the Core's discovery period
        Assert.Empty(_discovered);
    }

    [Fact]
    public async Task UnicastDiscovery_ReportsOnlyThatDevice()
    {
        // An unparsable address is rejected with false instead of starting a discovery.
        Assert.False(_client.StartDiscoverDevices("not-an-address"));
        Assert.True(_client.StartDiscoverDevices(Ip("HTTP")));
        Assert.True(await Cloud.Eventually(() => DiscoveredIps.Count >= 1));
        await Task.Delay(300);
        Assert.Equal(new HashSet<string> { Ip("HTTP") }, DiscoveredIps);
        // The set holds only the HTTP device's address, so the earliest entry is that device and
        // its MAC must match data.json.
        Assert.Equal(Mac("HTTP"), _discovered.First().Mac);
    }

    [Fact]
    public async Task ConnectDiscovery_ReportsEveryDeviceOfTheCore_UntilStopped()
    {
        var lists = new ConcurrentQueue<List<DiscoveredPlusDevice>>();
        // ToList copies each reported list at event time.
        _client.DeviceConnectDiscoveredAll += (_, all) => lists.Enqueue(all.ToList());
        Assert.True(_client.StartDiscoverDeviceConnect());
        Assert.True(await Cloud.Eventually(() => !lists.IsEmpty));
        // The expected result is every device listed for the system in data.json, compared by
        // sorted MAC.
        var expected = Cloud.Data["database"]["devices"][Cloud.SystemUid].AsArray().Select(d => (string)d["mac"]).OrderBy(m => m);
        Assert.Equal(expected, lists.First().Select(d => d.Mac).OrderBy(m => m));

        Assert.True(_client.StopDiscoverDeviceConnect());
        await Task.Delay(500);
        while (lists.TryDequeue(out _)) { }
        await Task.Delay(2500);
        Assert.Empty(lists);
    }

    [Fact]
    public async Task Identify_ReachesTheDevice_AndAnUnknownDeviceGetsNoReply()
    {
        Assert.NotNull(await _client.DiscoverDeviceIdentify(Mac("TCP"), Ip("TCP")));
        // A MAC that no device has, at the TCP device's address, gets no reply, shown as null.
        Assert.Null(await _client.DiscoverDeviceIdentify("02:00:00:00:ff:ff", Ip("TCP")));
    }

    [Fact]
    public async Task ChangeIp_MovesTheDevice()
    {
        Assert.NotNull(await _client.DiscoverDeviceChangeIp(Mac("TCP"), Ip("TCP"), "127.0.1.91"));
        // Finding the device's MAC by unicast at the new address shows the move took effect.
        Assert.Equal(Mac("TCP"), (await Unicast("127.0.1.91")).Mac);
    }

    [Fact]
    public async Task FactoryReset_BringsBackTheDevicesAddress()
    {
        // The device is moved first so the factory reset has a changed address to undo. The reset
        // is then sent to the new address.
        Assert.NotNull(await _client.DiscoverDeviceChangeIp(Mac("HTTPS"), Ip("HTTPS"), "127.0.1.94"));
        Assert.NotNull(await _client.DiscoverDeviceFactoryReset(Mac("HTTPS"), "127.0.1.94"));
        // After the reset, unicast at the device's data.json address must find it again.
        Assert.Equal(Mac("HTTPS"), (await Unicast(Ip("HTTPS"))).Mac);
    }

    /// <summary>The device unicast discovery finds at that address.</summary>
    private async Task<DiscoveredPlusDevice> Unicast(string ip)
    {
        // This relies on _discovered being empty when called, since it returns the queue's
        // earliest entry.
        Assert.True(_client.StartDiscoverDevices(ip));
        Assert.True(await Cloud.Eventually(() => !_discovered.IsEmpty), $"nothing at {ip}");
        // Stopping before returning keeps later discoveries from piling into the queue.
        _client.StopDiscoverDevices();
        return _discovered.First();
    }
}
