using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.Json.Nodes;
using System.Threading;
using System.Threading.Tasks;
using Core;
using MELDAREL.velneVia.L4ToGrpc;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace LibraryTests;

/// <summary>
/// The cloud stand-in (stubs/CloudStandIn) on the ports the shipped appsettings.json names, started
/// fresh for each test class that uses it and killed after it.
/// </summary>
public class StandIn : IDisposable
{
    public const string CoreEndpoint = "http://127.0.0.1:9401";
    public static readonly string Root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."));
    public static readonly string Program = Path.Combine(Root, "stubs", "CloudStandIn", "bin", "Debug", "net10.0");
    private readonly Process _process;

    public StandIn() : this(null) { }

    /// <param name="data">A data file other than the stand-in's own data.json.</param>
    protected StandIn(string data)
    {
        var args = $"\"{Path.Combine(Program, "CloudStandIn.dll")}\" --firebase-port 9400 --core-port 9401" + (data == null ? "" : $" --data \"{data}\"");
        _process = new Process { StartInfo = new ProcessStartInfo("dotnet", args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true } };
        // Logged once both ports are bound; a stand-in that cannot bind them exits instead.
        var started = new ManualResetEventSlim();
        _process.OutputDataReceived += (_, e) => { if (e.Data?.Contains("Application started") == true) started.Set(); };
        _process.Start();
        _process.BeginOutputReadLine();
        _process.BeginErrorReadLine();
        for (var end = DateTime.UtcNow.AddSeconds(60); !started.Wait(200);)
            if (_process.HasExited || DateTime.UtcNow > end)
                throw new InvalidOperationException("The cloud stand-in did not start on ports 9400/9401 (are they taken?).");
    }

    public virtual void Dispose()
    {
        if (!_process.HasExited) _process.Kill();
        _process.WaitForExit(10000);
    }
}

/// <summary>The stand-in's data and the installer's connection to its first system, as the app makes it.</summary>
public static class Cloud
{
    public const string Email = "installer@cloud.test", Password = "installer-pw", Login = "uInstaller", SystemUid = "sysIns1";
    public static readonly JsonNode Data = JsonNode.Parse(File.ReadAllText(Path.Combine(StandIn.Program, "data.json")));
    public static JsonNode SystemRecord => Data["database"]["systems"][Login][SystemUid];
    public static JsonNode Device(string protocol) => Data["database"]["devices"][SystemUid].AsArray().First(d => (string)d["protocol"] == protocol);

    public static Task<L4ToGrpcClient.TConnectionResult> ConnectAsync(this L4ToGrpcClient client, string password = Password, string coreId = SystemUid) =>
        client.ConnectToCoreService(Email, password, "", (string)SystemRecord["serialNumber"], coreId, (string)SystemRecord["coreSoftwareVersion"], tAppLevel.AppLevel4);

    /// <summary>The session token the Core's web page addresses carry.</summary>
    public static string Session(this L4ToGrpcClient client) => client.CoreUrl.Substring(client.CoreUrl.IndexOf("&p=", StringComparison.Ordinal) + 3);

    /// <summary>Waits up to 10 s for a condition that other threads make true.</summary>
    public static async Task<bool> Eventually(Func<bool> condition, int ms = 10000)
    {
        for (var end = DateTime.UtcNow.AddMilliseconds(ms); !condition(); await Task.Delay(50))
            if (DateTime.UtcNow > end) return false;
        return true;
    }
}
