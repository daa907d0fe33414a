/*
 * The stand-in's data file: "database" is the Realtime Database's initial content; "standIn" holds
 * what only the stand-in knows: the sign-in accounts, the systems whose Core is online (their
 * heartbeat is simulated), and token lifetimes.
 */
using System.Text.Json;
using System.Text.Json.Nodes;

namespace CloudStandIn;

public sealed class StandInData
{
    public sealed record Account(string Email, string Password, string Uid);

    public JsonNode? Database { get; init; }
    public List<Account> Accounts { get; init; } = [];
    public List<string> OnlineSystems { get; init; } = [];
    public int IdTokenLifetimeSeconds { get; init; } = 3600;
    public int CoreTokenLifetimeSeconds { get; init; } = 3600;

    public static StandInData Load(string path)
    {
        var file = JsonNode.Parse(File.ReadAllText(path))!;
        var standIn = file["standIn"]?.Deserialize<StandInData>(new JsonSerializerOptions(JsonSerializerDefaults.Web)) ?? new StandInData();
        return new StandInData
        {
            Database = file["database"]?.DeepClone(),
            Accounts = standIn.Accounts,
            OnlineSystems = standIn.OnlineSystems,
            IdTokenLifetimeSeconds = standIn.IdTokenLifetimeSeconds,
            CoreTokenLifetimeSeconds = standIn.CoreTokenLifetimeSeconds
        };
    }
}
