/*
 * One live subscription to a Realtime Database location over the REST event stream
 * (text/event-stream with put, patch, keep-alive, cancel and auth_revoked events). It keeps a local
 * copy of the location, applies each put or patch to it and reports every changed direct child as
 * (key, new value, old value); a null new value means the child was deleted. It reads in the
 * background until stopped and reconnects after a dropped stream.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Text.Json.Nodes;
using System.Threading;
using System.Threading.Tasks;
using Serilog;

namespace FireBaseClient
{
    internal sealed class DatabaseSubscription
    {
        /// <summary>The server sends keep-alive about every 30 s; silence this long means a dead connection.</summary>
        private static readonly TimeSpan IdleLimit = TimeSpan.FromSeconds(90);
        private static readonly TimeSpan MaxRetryDelay = TimeSpan.FromSeconds(30);

        private readonly string _path;
        private readonly Func<string, CancellationToken, Task<HttpResponseMessage>> _open;
        private readonly Action _authRevoked;
        private readonly Action<string, JsonNode, JsonNode> _childChanged;
        private readonly CancellationTokenSource _stop = new();
        private JsonNode _copy;

        /// <param name="open">Opens the event stream of a path and returns the response once its
        /// headers arrived; throws when the request is refused.</param>
        /// <param name="authRevoked">Called when the server revoked the credential of the stream,
        /// so the next open uses a fresh one.</param>
        /// <param name="childChanged">(child key, new value or null when deleted, old value or null).</param>
        public DatabaseSubscription(string path, Func<string, CancellationToken, Task<HttpResponseMessage>> open, Action authRevoked, Action<string, JsonNode, JsonNode> childChanged)
        {
            _path = path;
            _open = open;
            _authRevoked = authRevoked;
            _childChanged = childChanged;
        }

        /// <summary>
        /// Opens the stream now, so a refused request reaches the caller as an exception, then
        /// reads it in the background.
        /// </summary>
        public async Task StartAsync()
        {
            var response = await _open(_path, _stop.Token).ConfigureAwait(false);
            _ = Task.Run(() => RunAsync(response));
        }

        /// <summary>Opens and reads the stream in the background; failures are retried there.</summary>
        public void Start() => _ = Task.Run(() => RunAsync(null));

        public void Stop()
        {
            try { _stop.Cancel(); } catch (ObjectDisposedException) { }
        }

        private async Task RunAsync(HttpResponseMessage response)
        {
            var delay = TimeSpan.FromSeconds(1);
            while (!_stop.IsCancellationRequested)
            {
                try
                {
                    response ??= await _open(_path, _stop.Token).ConfigureAwait(false);
                    using (response)
                    {
                        if (!await ReadEventsAsync(response).ConfigureAwait(false))
                            return;
                    }
                    delay = TimeSpan.FromSeconds(1);
                }
                catch (Exception e) when (!_stop.IsCancellationRequested)
                {
                    Log.Warning("[Firebase] Stream {Path} dropped: {Message}", _path, e.Message);
                }
                catch (Exception)
                {
                    return;
                }
                response = null;

                try { await Task.Delay(delay, _stop.Token).ConfigureAwait(false); }
                catch (OperationCanceledException) { return; }
                delay = TimeSpan.FromTicks(Math.Min(delay.Ticks * 2, MaxRetryDelay.Ticks));
            }
        }

        /// <summary>
        /// Reads events until the stream ends (true: reconnect) or the server cancels the
        /// subscription (false: stop).
        /// </summary>
        private async Task<bool> ReadEventsAsync(HttpResponseMessage response)
        {
            using var stream = await response.Content.ReadAsStreamAsync().ConfigureAwait(false);
            using var reader = new StreamReader(stream, Encoding.UTF8);
            // Reads cannot be cancelled on .NET Framework, so stopping (or silence) disposes the
            // stream and the response, which ends the pending read.
            using var watchdog = CancellationTokenSource.CreateLinkedTokenSource(_stop.Token);
            using var registration = watchdog.Token.Register(() => { stream.Dispose(); response.Dispose(); });
            watchdog.CancelAfter(IdleLimit);

            string eventName = null;
            var data = new StringBuilder();
            string line;
            while ((line = await reader.ReadLineAsync().ConfigureAwait(false)) != null)
            {
                if (_stop.IsCancellationRequested)
                    return false;
                watchdog.CancelAfter(IdleLimit);
                if (line.Length == 0)
                {
                    if (eventName != null && !Dispatch(eventName, data.ToString()))
                        return false;
                    eventName = null;
                    data.Clear();
                }
                else if (line.StartsWith("event:", StringComparison.Ordinal))
                {
                    eventName = FieldValue(line, 6);
                }
                else if (line.StartsWith("data:", StringComparison.Ordinal))
                {
                    if (data.Length > 0) data.Append('\n');
                    data.Append(FieldValue(line, 5));
                }
            }
            return true;
        }

        private static string FieldValue(string line, int start) =>
            line.Length > start && line[start] == ' ' ? line.Substring(start + 1) : line.Substring(start);

        /// <returns>False when the subscription has ended for good.</returns>
        private bool Dispatch(string eventName, string data)
        {
            switch (eventName)
            {
                case "put":
                case "patch":
                    var message = JsonNode.Parse(data);
                    Apply(eventName == "patch", (string)message["path"], message["data"]);
                    return true;
                case "auth_revoked":
                    _authRevoked();
                    throw new IOException("credential revoked by the server");
                case "cancel":
                    Log.Warning("[Firebase] Stream {Path} cancelled by the server: {Data}", _path, data);
                    return false;
                default:
                    return true; // keep-alive
            }
        }

        private void Apply(bool patch, string path, JsonNode data)
        {
            var segments = Segments(path);
            var writes = new List<KeyValuePair<string[], JsonNode>>();
            if (patch && data is JsonObject fields)
                writes.AddRange(fields.Select(f => new KeyValuePair<string[], JsonNode>(segments.Concat(Segments(f.Key)).ToArray(), f.Value?.DeepClone())));
            else
                writes.Add(new KeyValuePair<string[], JsonNode>(segments, data?.DeepClone()));

            // The direct children a write may change: all of them when the root is replaced.
            var keys = new List<string>();
            foreach (var write in writes)
            {
                if (write.Key.Length > 0)
                    keys.Add(write.Key[0]);
                else
                    keys.AddRange(Children(_copy).Concat(Children(write.Value)));
            }
            var before = keys.Distinct().ToDictionary(k => k, k => Child(_copy, k)?.DeepClone());

            foreach (var write in writes)
                _copy = SetAt(_copy, write.Key, 0, write.Value);

            foreach (var entry in before)
            {
                var now = Child(_copy, entry.Key);
                if (now?.ToJsonString() == entry.Value?.ToJsonString())
                    continue;
                try
                {
                    _childChanged(entry.Key, now, entry.Value);
                }
                catch (Exception e)
                {
                    Log.Warning(e, "[Firebase] Subscriber of {Path} failed on {Key}", _path, entry.Key);
                }
            }
        }

        private static string[] Segments(string path) =>
            (path ?? string.Empty).Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);

        private static IEnumerable<string> Children(JsonNode node) =>
            node is JsonObject o ? o.Select(p => p.Key) : Enumerable.Empty<string>();

        private static JsonNode Child(JsonNode node, string key) =>
            node is JsonObject o && o.TryGetPropertyValue(key, out var child) ? child : null;

        /// <summary>
        /// Writes value at segments below node and returns the new node. Like the database, a null
        /// value removes the location, empty objects vanish, and an array written into becomes an
        /// object keyed by index.
        /// </summary>
        private static JsonNode SetAt(JsonNode node, string[] segments, int index, JsonNode value)
        {
            if (index == segments.Length)
                return value is JsonObject { Count: 0 } ? null : value;

            var obj = node as JsonObject ?? new JsonObject();
            if (node is JsonArray array)
            {
                var items = array.ToList();
                array.Clear();
                for (int i = 0; i < items.Count; i++)
                    if (items[i] != null) obj[i.ToString()] = items[i];
            }

            var key = segments[index];
            var child = Child(obj, key);
            obj.Remove(key);
            var updated = SetAt(child, segments, index + 1, value);
            if (updated != null)
                obj[key] = updated;
            return obj.Count == 0 ? null : obj;
        }
    }
}
