/*
 * The devices on the network of each Core, as its discovery sees them: those the data lists now
 * (devices/{systemUid}, so a device written there appears and one removed goes), with changes
 * kept in memory, per system: DiscoverDeviceChangeIp changes a device's address, DiscoverDeviceIdentify
 * counts how often a device was asked to identify itself, DiscoverDeviceFactoryReset puts back
 * the device's values from the data. Nothing is written back to the data.
 *
 * Each device of the data is a real server on its loopback address (the "ip" of the data). When a
 * device's address was changed, a tunnel to the new address is dialled at the device's address
 * from the data, where its server still listens.
 */
using System.Collections.Concurrent;
using System.Net;
using System.Text.Json.Nodes;
using Core;

namespace CloudStandIn;

public sealed class DeviceNetwork(Database db)
{
    private sealed class Device(DiscoveredPlusDevice original)
    {
        public DiscoveredPlusDevice Original { get; } = original;
        public DiscoveredPlusDevice Current = original.Clone();
        public int Identified;
    }

    private readonly ConcurrentDictionary<string, List<Device>> _systems = new();

    /// <summary>The devices of the system as discovery reports them now.</summary>
    public List<DiscoveredPlusDevice> Devices(string systemUid)
    {
        var devices = Of(systemUid);
        lock (devices)
            return devices.Select(d => d.Current.Clone()).ToList();
    }

    /// <summary>Counts an identify request for the device with that MAC and address; false when none has them.</summary>
    public bool Identify(string systemUid, string mac, string ip) =>
        Act(systemUid, mac, ip, d =>
        {
            d.Identified++;
            Console.WriteLine($"[Core] {systemUid}: device {d.Current.Mac} at {d.Current.Ip} identifies itself (identify #{d.Identified})");
        });

    public bool ChangeIp(string systemUid, string mac, string ip, string newIp) =>
        Act(systemUid, mac, ip, d =>
        {
            Console.WriteLine($"[Core] {systemUid}: device {d.Current.Mac} changes its address from {d.Current.Ip} to {newIp}");
            d.Current.Ip = newIp;
        });

    public bool FactoryReset(string systemUid, string mac, string ip) =>
        Act(systemUid, mac, ip, d =>
        {
            d.Current = d.Original.Clone();
            Console.WriteLine($"[Core] {systemUid}: device {d.Current.Mac} at {ip} is reset to its factory values (address {d.Current.Ip})");
        });

    /// <summary>Whether another device of the system already has that address.</summary>
    public bool AddressTaken(string systemUid, string mac, string ip)
    {
        var devices = Of(systemUid);
        lock (devices)
            return devices.Any(d => SameIp(d.Current.Ip, ip) && !SameMac(d.Current.Mac, mac));
    }

    /// <summary>
    /// The loopback address a tunnel to devaddr dials: the device's address from the data when a
    /// device of the system now has devaddr, else devaddr itself. Null for anything that is not a
    /// loopback address, so the relay reaches nothing outside this machine.
    /// </summary>
    public IPAddress? DialAddress(string systemUid, string devaddr)
    {
        var devices = Of(systemUid);
        lock (devices)
        {
            var moved = devices.FirstOrDefault(d => SameIp(d.Current.Ip, devaddr));
            if (moved != null)
                devaddr = moved.Original.Ip;
        }
        return IPAddress.TryParse(devaddr, out var address) && IPAddress.IsLoopback(address) ? address : null;
    }

    private bool Act(string systemUid, string mac, string ip, Action<Device> action)
    {
        var devices = Of(systemUid);
        lock (devices)
        {
            var device = devices.FirstOrDefault(d => SameMac(d.Current.Mac, mac) && SameIp(d.Current.Ip, ip));
            if (device == null)
                return false;
            action(device);
            return true;
        }
    }

    /// <summary>
    /// The system's devices as the data lists them now (a device written to or removed from
    /// devices/{systemUid} appears or goes), each keeping its in-memory changes by MAC.
    /// </summary>
    private List<Device> Of(string systemUid)
    {
        var listed = (db.Get(["devices", systemUid]) switch
        {
            JsonArray list => list.OfType<JsonObject>(),
            JsonObject map => map.Select(d => d.Value).OfType<JsonObject>(),
            _ => []
        }).Select(FromData).ToList();
        var devices = _systems.GetOrAdd(systemUid, _ => []);
        lock (devices)
        {
            devices.RemoveAll(d => !listed.Any(l => l.Equals(d.Original)));
            devices.AddRange(listed.Where(l => !devices.Any(d => d.Original.Equals(l))).Select(l => new Device(l)));
        }
        return devices;
    }

    private static DiscoveredPlusDevice FromData(JsonObject d) => new()
    {
        Ip = (string?)d["ip"] ?? "",
        Mac = (string?)d["mac"] ?? "",
        Versionfw = (string?)d["versionfw"] ?? "",
        Serial = (string?)d["serial"] ?? "",
        Model = (string?)d["model"] ?? "",
        Description = (string?)d["description"] ?? "",
        Port = d["port"] is JsonValue port && port.TryGetValue(out int p) ? p : 0,
        Protocol = Enum.TryParse<tProtocol>(d["protocol"]?.ToString(), ignoreCase: true, out var protocol) ? protocol : tProtocol.None,
        Excluded = d["excluded"] is JsonValue excluded && excluded.TryGetValue(out bool x) && x
    };

    private static bool SameMac(string a, string b) => Normal(a) == Normal(b);
    private static string Normal(string mac) => new string(mac.Where(char.IsAsciiHexDigit).ToArray()).ToUpperInvariant();

    public static bool SameIp(string a, string b) =>
        IPAddress.TryParse(a, out var x) && IPAddress.TryParse(b, out var y) ? x.Equals(y) : a == b;
}
