/*
 * Stand-in for the program's cloud: the Firebase project (Auth, Realtime Database with its event
 * stream, the callable functions getEndPoint and releaseEndPoint) and the Core's gRPC services,
 * in one process listening on 127.0.0.1 only.
 *
 *   CloudStandIn [--firebase-port 9400] [--core-port 9401] [--data path/to/data.json]
 *
 * The Firebase port speaks HTTP/1.1 (set the client's Firebase.Url to http://127.0.0.1:PORT/);
 * the Core port speaks HTTP/2 without TLS and answers GET / with 200. The data comes from one JSON
 * file (by default data.json beside the program) and lives in memory: writes are never saved.
 */
using System.Net;
using CloudStandIn;
using Microsoft.AspNetCore.Server.Kestrel.Core;

var builder = WebApplication.CreateBuilder(new WebApplicationOptions { Args = args, ContentRootPath = AppContext.BaseDirectory });
int firebasePort = builder.Configuration.GetValue("firebase-port", 9400);
int corePort = builder.Configuration.GetValue("core-port", 9401);
string dataPath = builder.Configuration["data"] ?? Path.Combine(AppContext.BaseDirectory, "data.json");

var data = StandInData.Load(dataPath);
var database = new Database(data.Database);

builder.Logging.SetMinimumLevel(LogLevel.Warning);
builder.Logging.AddFilter("Microsoft.Hosting.Lifetime", LogLevel.Information);
builder.WebHost.ConfigureKestrel(kestrel =>
{
    kestrel.Listen(IPAddress.Loopback, firebasePort, o => o.Protocols = HttpProtocols.Http1);
    kestrel.Listen(IPAddress.Loopback, corePort, o => o.Protocols = HttpProtocols.Http2);
});
builder.Services.AddSingleton(data);
builder.Services.AddSingleton(database);
builder.Services.AddSingleton<FirebaseAuth>();
builder.Services.AddSingleton<CoreSessions>();
builder.Services.AddSingleton<DeviceNetwork>();
builder.Services.AddSingleton(new CoreAddress($"http://127.0.0.1:{corePort}"));
builder.Services.AddSingleton<FirebaseApi>();
builder.Services.AddGrpc(o => o.Interceptors.Add<AccessTokenInterceptor>());

var app = builder.Build();

var firebase = app.Services.GetRequiredService<FirebaseApi>();
app.UseWhen(ctx => ctx.Connection.LocalPort == firebasePort, branch => branch.Run(firebase.HandleAsync));
app.MapGet("/", () => Results.Ok());
app.MapGrpcService<AuthServiceImpl>();
app.MapGrpcService<L4ToGrpcServiceImpl>();

// A Core's heartbeat: the systems marked online write their last connection date every 20 s.
var heartbeat = new Timer(_ =>
{
    var now = DateTime.UtcNow.ToString(Database.DateFormat, System.Globalization.CultureInfo.InvariantCulture);
    foreach (var systemUid in data.OnlineSystems)
        database.Set(["systemsState", systemUid, "lastConnectionDate"], now);
}, null, TimeSpan.Zero, TimeSpan.FromSeconds(20));

Console.WriteLine($"Cloud stand-in: Firebase http://127.0.0.1:{firebasePort}/, Core http://127.0.0.1:{corePort}, data {dataPath}");
app.Run();
GC.KeepAlive(heartbeat);
