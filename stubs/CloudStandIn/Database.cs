/*
 * The stand-in's Realtime Database: one JSON tree in memory, read and written by path, and the
 * listeners of the event stream. Every write tells each listener whose location overlaps it: a
 * write at or below the listener's location is passed on as it was (put or patch, with the path
 * relative to the listener); a write above it sends the listener's new value as a put at "/" when
 * that value changed.
 */
using System.Text.Json.Nodes;
using System.Threading.Channels;

namespace CloudStandIn;

public sealed class Database(JsonNode? root)
{
    public const string DateFormat = "yyyy-MM-ddTHH:mm:ssK";

    private readonly object _lock = new();
    private readonly List<Listener> _listeners = [];
    private JsonNode? _root = root;

    public sealed class Listener(string[] path)
    {
        public string[] Path { get; } = path;
        public Channel<string> Events { get; } = Channel.CreateUnbounded<string>();

        internal void Send(string name, string[] relative, JsonNode? data)
        {
            var message = new JsonObject { ["path"] = "/" + string.Join("/", relative), ["data"] = data?.DeepClone() };
            Events.Writer.TryWrite($"event: {name}\ndata: {message.ToJsonString()}\n\n");
        }
    }

    public static string[] Split(string path) => path.Split('/', StringSplitOptions.RemoveEmptyEntries);

    public JsonNode? Get(string[] path)
    {
        lock (_lock)
            return Find(_root, path)?.DeepClone();
    }

    public bool IsTrue(string[] path) => Get(path) is JsonValue v && v.TryGetValue(out bool b) && b;

    /// <summary>Replaces the value at path; null deletes it.</summary>
    public void Set(string[] path, JsonNode? value) => Write(path, value, patch: false);

    /// <summary>Writes each field (a relative path) below path, leaving the other children alone.</summary>
    public void Update(string[] path, JsonObject fields) => Write(path, fields, patch: true);

    /// <summary>Starts a listener; its first event is a put at "/" with the current value.</summary>
    public Listener Listen(string[] path)
    {
        var listener = new Listener(path);
        lock (_lock)
        {
            _listeners.Add(listener);
            listener.Send("put", [], Find(_root, path));
        }
        return listener;
    }

    public void Unlisten(Listener listener)
    {
        lock (_lock)
            _listeners.Remove(listener);
    }

    private void Write(string[] path, JsonNode? data, bool patch)
    {
        lock (_lock)
        {
            var below = _listeners.Where(l => l.Path.Length > path.Length && StartsWith(l.Path, path))
                .ToDictionary(l => l, l => Find(_root, l.Path)?.ToJsonString());

            if (patch)
                foreach (var field in (JsonObject)data!)
                    _root = SetAt(_root, [.. path, .. Split(field.Key)], 0, field.Value?.DeepClone());
            else
                _root = SetAt(_root, path, 0, data?.DeepClone());

            foreach (var listener in _listeners)
            {
                if (StartsWith(path, listener.Path))
                {
                    listener.Send(patch ? "patch" : "put", path[listener.Path.Length..], data);
                }
                else if (below.TryGetValue(listener, out var before))
                {
                    var now = Find(_root, listener.Path);
                    if (now?.ToJsonString() != before)
                        listener.Send("put", [], now);
                }
            }
        }
    }

    private static bool StartsWith(string[] path, string[] prefix) =>
        path.Length >= prefix.Length && prefix.SequenceEqual(path.Take(prefix.Length));

    private static JsonNode? Find(JsonNode? node, string[] path)
    {
        foreach (var key in path)
        {
            node = node switch
            {
                JsonObject o => o.TryGetPropertyValue(key, out var child) ? child : null,
                JsonArray a => int.TryParse(key, out var i) && i >= 0 && i < a.Count ? a[i] : null,
                _ => null
            };
            if (node == null)
                return null;
        }
        return node;
    }

    /// <summary>
    /// Writes value at path below node and returns the new node: null removes the location,
    /// empty objects vanish, and an array written into becomes an object keyed by index.
    /// </summary>
    private static JsonNode? SetAt(JsonNode? node, string[] path, int index, JsonNode? value)
    {
        if (index == path.Length)
            return value is JsonObject { Count: 0 } ? null : value;

        var obj = node as JsonObject ?? new JsonObject();
        if (node is JsonArray array)
        {
            var items = array.ToList();
            array.Clear();
            for (int i = 0; i < items.Count; i++)
                if (items[i] != null) obj[i.ToString()] = items[i];
        }

        var key = path[index];
        obj.TryGetPropertyValue(key, out var child);
        obj.Remove(key);
        var updated = SetAt(child, path, index + 1, value);
        if (updated != null)
            obj[key] = updated;
        return obj.Count == 0 ? null : obj;
    }
}
