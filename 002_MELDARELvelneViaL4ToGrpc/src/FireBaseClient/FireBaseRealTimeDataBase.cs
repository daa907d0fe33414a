/*
 * The program's client of its Firebase project: sign-in, the Realtime Database reads, writes and
 * subscriptions, and the callable functions that hand out and release Core endpoints. It speaks the
 * public REST protocols (Auth signInWithPassword and token refresh, database path.json?auth=…
 * with the text/event-stream protocol, callable functions with {"data":…} and {"result":…})
 * against the base address in ProductionSettings.Firebase.Url.
 *
 * Database layout: users/{uid} {email, name, profile, parentUid, parentName, defaultUserUid},
 * userAuth/{loginUid}/{userUid}: true, systems/{userUid}/{systemUid}, systemsState/{systemUid}
 * {lastConnectionDate}, partners/{partnerUid} {name, parentUid}, config/heartBeat {period, offset},
 * config/grpcRetryPolicy.
 *
 * A refused request throws Firebase.Database.FirebaseException whose message carries the HTTP
 * status number and reason, e.g. "401 (Unauthorized)"; a network failure throws
 * HttpRequestException.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading;
using System.Threading.Tasks;
using Firebase.Database;
using Firebase.Database.Streaming;
using MELDAREL.velneVia.L4ToGrpc;

namespace FireBaseClient
{
    public class FireBaseRealTimeDataBase : IDisposable
    {
        /// <summary>The format of lastConnectionDate (UTC, invariant culture).</summary>
        private const string DateFormat = "yyyy-MM-ddTHH:mm:ssK";
        private const string LastConnectionDateKey = "lastConnectionDate";

        /// <summary>
        /// Shared by all instances; each request brings its own timeout, streams have none. Every
        /// subscription holds a connection of its own, so the .NET Framework default of two
        /// connections per server would starve the other requests.
        /// </summary>
        private static readonly HttpClient Http = new(new HttpClientHandler { MaxConnectionsPerServer = 256 }) { Timeout = Timeout.InfiniteTimeSpan };
        private static readonly JsonSerializerOptions JsonOptions = new()
        {
            PropertyNameCaseInsensitive = true,
            NumberHandling = global::System.Text.Json.Serialization.JsonNumberHandling.AllowReadingFromString
        };

        private readonly SemaphoreSlim _tokenLock = new(1, 1);
        private readonly object _subscriptionsLock = new();
        private readonly Dictionary<string, DatabaseSubscription> _stateSubscriptions = new();
        private DatabaseSubscription _systemsSubscription;
        private DatabaseSubscription _statesAllSubscription;
        private DatabaseSubscription _heartBeatSubscription;
        private string _idToken;
        private string _refreshToken;
        private DateTime _refreshAtUtc;

        public bool Logged { get; private set; }

        /// <summary>The uid of the signed-in login.</summary>
        public string UserUid { get; private set; }

        /// <summary>
        /// The account the login acts for. Reads that concern "the user" (profile, systems) use it
        /// when set, else UserUid.
        /// </summary>
        public string SelectedUserUid { get; set; }

        /// <summary>The accounts the signed-in login may act for (userAuth/{UserUid}), loaded at sign-in.</summary>
        public List<UserAuth> UserAuthEntriesByAuthUser { get; private set; }

        private string ActingUid => string.IsNullOrEmpty(SelectedUserUid) ? LoginUid : SelectedUserUid;

        private string LoginUid => Logged ? UserUid : throw NotSignedIn();

        private static FirebaseException NotSignedIn() => new("401 (Unauthorized): not signed in");

        #region Sign-in

        /// <summary>
        /// Signs in with email and password. False when the credentials are refused (HTTP 400);
        /// on success sets Logged and UserUid and loads UserAuthEntriesByAuthUser.
        /// </summary>
        public async Task<bool> LoginAsyncUser(string email, string password)
        {
            Logged = false;
            UserUid = null;
            UserAuthEntriesByAuthUser = null;

            var body = new JsonObject { ["email"] = email, ["password"] = password, ["returnSecureToken"] = true };
            var (status, reason, answer) = await SendAsync(HttpMethod.Post, ServiceUri("identitytoolkit.googleapis.com/v1/accounts:signInWithPassword"),
                JsonBody(body), null, "signInWithPassword").ConfigureAwait(false);
            if (status == HttpStatusCode.BadRequest)
                return false;
            if (!IsSuccess(status))
                throw Refused("signInWithPassword", status, reason, answer);

            StoreTokens((string)answer["idToken"], (string)answer["refreshToken"], answer["expiresIn"]);
            UserUid = (string)answer["localId"];
            Logged = true;

            var accounts = new List<UserAuth>();
            if (await GetAsync(Path("userAuth", UserUid)).ConfigureAwait(false) is JsonObject allowed)
            {
                foreach (var entry in allowed.Where(e => e.Value is JsonValue v && v.TryGetValue(out bool b) && b))
                {
                    var user = await GetUserByUidAsync(entry.Key).ConfigureAwait(false);
                    if (user != null)
                        accounts.Add(new UserAuth(user.parentName, user.parentUid, user.email, user.name, user.profile, entry.Key));
                }
            }
            UserAuthEntriesByAuthUser = accounts;
            return true;
        }

        private void StoreTokens(string idToken, string refreshToken, JsonNode expiresIn)
        {
            // Firebase sends the lifetime as a string of seconds; refresh after three quarters of it.
            var seconds = double.TryParse(expiresIn?.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, out var s) ? s : 3600;
            _idToken = idToken;
            _refreshToken = refreshToken ?? _refreshToken;
            _refreshAtUtc = DateTime.UtcNow.AddSeconds(seconds * 0.75);
        }

        /// <summary>The current id token, refreshed first when it is near its expiry.</summary>
        private async Task<string> GetIdTokenAsync()
        {
            if (!Logged)
                throw NotSignedIn();
            if (DateTime.UtcNow < _refreshAtUtc)
                return _idToken;

            await _tokenLock.WaitAsync().ConfigureAwait(false);
            try
            {
                if (DateTime.UtcNow < _refreshAtUtc)
                    return _idToken;
                var form = new FormUrlEncodedContent(new Dictionary<string, string> { ["grant_type"] = "refresh_token", ["refresh_token"] = _refreshToken });
                var (status, reason, answer) = await SendAsync(HttpMethod.Post, ServiceUri("securetoken.googleapis.com/v1/token"), form, null, "token refresh").ConfigureAwait(false);
                if (!IsSuccess(status))
                    throw Refused("token refresh", status, reason, answer);
                StoreTokens((string)answer["id_token"], (string)answer["refresh_token"], answer["expires_in"]);
                return _idToken;
            }
            finally
            {
                _tokenLock.Release();
            }
        }

        #endregion

        #region Reads and writes

        /// <summary>The profile of the acting user (SelectedUserUid, else UserUid); unknown names give None.</summary>
        public async Task<UserProfile> GetUserProfile()
        {
            var uid = ActingUid;
            var profile = await GetAsync(Path("users", uid, "profile")).ConfigureAwait(false);
            return ParseProfile(profile is JsonValue ? profile.ToString() : null);
        }

        /// <summary>Case-insensitive match of a stored profile string with the UserProfile names.</summary>
        private static UserProfile ParseProfile(string profile)
        {
            var name = Enum.GetNames(typeof(UserProfile)).FirstOrDefault(n => string.Equals(n, profile?.Trim(), StringComparison.OrdinalIgnoreCase));
            return name == null ? UserProfile.None : (UserProfile)Enum.Parse(typeof(UserProfile), name);
        }

        /// <summary>The user record, or null when there is none.</summary>
        public async Task<User> GetUserByUidAsync(string uid)
        {
            var user = Deserialize<User>(await GetAsync(Path("users", uid)).ConfigureAwait(false));
            if (user != null)
                user.uid = uid;
            return user;
        }

        /// <summary>The account the signed-in login chose last time, or null.</summary>
        public async Task<string> GetDefaultUserUidAsync()
        {
            var value = await GetAsync(Path("users", LoginUid, "defaultUserUid")).ConfigureAwait(false);
            return value is JsonValue ? value.ToString() : null;
        }

        /// <summary>Stores for login uid the account it acts for by default (parentUid).</summary>
        public async Task<bool> UpdateDefaultUserUidAsync(string uid, string parentUid)
        {
            if (string.IsNullOrEmpty(uid) || string.IsNullOrEmpty(parentUid))
                return false;
            await RequestAsync(HttpMethod.Put, Path("users", uid, "defaultUserUid"), JsonValue.Create(parentUid)).ConfigureAwait(false);
            return true;
        }

        /// <summary>The systems of the acting user (SelectedUserUid, else UserUid).</summary>
        public async Task<List<System>> GetSystemsAsync()
        {
            var uid = ActingUid;
            var systems = await GetAsync(Path("systems", uid)).ConfigureAwait(false) as JsonObject;
            return systems == null ? new List<System>() : systems.Where(s => s.Value is JsonObject).Select(s => ToSystem(s.Key, s.Value)).ToList();
        }

        /// <summary>The state of a system, or null when it never connected.</summary>
        public async Task<SystemState> GetSystemStateAsync(string systemUid) =>
            Deserialize<SystemState>(await GetAsync(Path("systemsState", systemUid)).ConfigureAwait(false));

        public async Task<List<Partner>> GetPartnersAsync()
        {
            var partners = await GetAsync("partners").ConfigureAwait(false) as JsonObject;
            var list = new List<Partner>();
            foreach (var entry in partners ?? new JsonObject())
            {
                var partner = Deserialize<Partner>(entry.Value);
                if (partner == null) continue;
                partner.uid = entry.Key;
                list.Add(partner);
            }
            return list;
        }

        /// <summary>config/heartBeat, or null when not set.</summary>
        public async Task<HeartBeatConfig> GetHeartBeatConfig() =>
            Deserialize<HeartBeatConfig>(await GetAsync("config/heartBeat").ConfigureAwait(false));

        /// <summary>config/grpcRetryPolicy, or null when not set.</summary>
        public async Task<GrpcRetryPolicy> GetGrpcRetryPolicy() =>
            Deserialize<GrpcRetryPolicy>(await GetAsync("config/grpcRetryPolicy").ConfigureAwait(false));

        #endregion

        #region Callable functions

        /// <summary>Asks the getEndPoint function for the address and session token of a Core.</summary>
        public async Task<EndPointResponse> getEndPoint(string coreId)
        {
            var result = await CallAsync("getEndPoint", new JsonObject { ["coreId"] = coreId }).ConfigureAwait(false);
            return new EndPointResponse { result = Deserialize<EndPointResult>(result) ?? new EndPointResult() };
        }

        /// <summary>Releases the session a getEndPoint call handed out; true when it existed.</summary>
        public async Task<bool> releaseEndPoint(string coreId, string sessionToken)
        {
            var result = await CallAsync("releaseEndPoint", new JsonObject { ["coreId"] = coreId, ["token"] = sessionToken }).ConfigureAwait(false);
            return result?["success"] is JsonValue v && v.TryGetValue(out bool ok) && ok;
        }

        private async Task<JsonNode> CallAsync(string function, JsonObject data)
        {
            var token = await GetIdTokenAsync().ConfigureAwait(false);
            var what = "function " + function;
            var (status, reason, answer) = await SendAsync(HttpMethod.Post, ServiceUri("functions/" + function),
                JsonBody(new JsonObject { ["data"] = data }), token, what).ConfigureAwait(false);
            if (!IsSuccess(status))
                throw Refused(what, status, reason, answer);
            return answer?["result"];
        }

        #endregion

        #region Subscriptions

        /// <summary>
        /// Streams systems/{acting user} and calls back (systemUid, the whole system, type) for
        /// each system added, changed or deleted (a deleted system comes with its last known
        /// record). The first answer is awaited, so a refused subscription throws here.
        /// </summary>
        public async Task<bool> SubscribeToUserSystems(Action<string, System, FirebaseEventType> callback)
        {
            if (!Logged) return false;
            var subscription = NewSubscription(Path("systems", ActingUid),
                (key, now, old) => callback(key, ToSystem(key, now ?? old), Kind(now)));
            await subscription.StartAsync().ConfigureAwait(false);
            Swap(ref _systemsSubscription, subscription);
            return true;
        }

        public void UnsubscribeToUserSystems() => Swap(ref _systemsSubscription, null);

        /// <summary>
        /// Streams systemsState (the states of all systems) and calls back (systemUid, systemUid,
        /// SystemState, type) for each state that changes. A refused subscription throws here.
        /// </summary>
        public async Task<bool> SubscribeToUserSystemsStateAll(Action<string, string, object, FirebaseEventType> callback)
        {
            if (!Logged) return false;
            var subscription = NewSubscription("systemsState",
                (key, now, old) => callback(key, key, Deserialize<SystemState>(now ?? old) ?? new SystemState(), Kind(now)));
            await subscription.StartAsync().ConfigureAwait(false);
            Swap(ref _statesAllSubscription, subscription);
            return true;
        }

        public void UnsubscribeToUserSystemsStateAll() => Swap(ref _statesAllSubscription, null);

        /// <summary>
        /// Streams systemsState/{systemUid} in the background and calls back (systemUid, key,
        /// value, type) for each key that changes; lastConnectionDate comes as a boxed DateTime
        /// (Kind Utc). Replaces an earlier subscription to the same system.
        /// </summary>
        public bool SubscribeToUserSystemState(string systemUid, Action<string, string, object, FirebaseEventType> callback)
        {
            if (!Logged || string.IsNullOrEmpty(systemUid)) return false;
            var subscription = NewSubscription(Path("systemsState", systemUid),
                (key, now, old) => callback(systemUid, key, StateValue(key, now ?? old), Kind(now)));
            lock (_subscriptionsLock)
            {
                if (_stateSubscriptions.TryGetValue(systemUid, out var previous))
                    previous.Stop();
                _stateSubscriptions[systemUid] = subscription;
            }
            subscription.Start();
            return true;
        }

        public void UnsubscribeToUserSystemState(string systemUid)
        {
            lock (_subscriptionsLock)
            {
                if (systemUid != null && _stateSubscriptions.TryGetValue(systemUid, out var subscription))
                {
                    subscription.Stop();
                    _stateSubscriptions.Remove(systemUid);
                }
            }
        }

        /// <summary>Streams config/heartBeat in the background and calls back ("period"|"offset", value, type).</summary>
        public bool SubscriptionToHeartBeatConfig(Action<string, object, FirebaseEventType> callback)
        {
            if (!Logged) return false;
            var subscription = NewSubscription("config/heartBeat", (key, now, old) => callback(key, Plain(now ?? old), Kind(now)));
            Swap(ref _heartBeatSubscription, subscription);
            subscription.Start();
            return true;
        }

        public void UnsubscribeFromHeartBeatConfig() => Swap(ref _heartBeatSubscription, null);

        private DatabaseSubscription NewSubscription(string path, Action<string, JsonNode, JsonNode> childChanged) =>
            new(path, OpenStreamAsync, () => _refreshAtUtc = DateTime.MinValue, childChanged);

        private void Swap(ref DatabaseSubscription field, DatabaseSubscription replacement)
        {
            DatabaseSubscription previous;
            lock (_subscriptionsLock)
            {
                previous = field;
                field = replacement;
            }
            previous?.Stop();
        }

        private async Task<HttpResponseMessage> OpenStreamAsync(string path, CancellationToken cancel)
        {
            var token = await GetIdTokenAsync().ConfigureAwait(false);
            using var request = new HttpRequestMessage(HttpMethod.Get, DatabaseUri(path, token));
            request.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue("text/event-stream"));
            var response = await SendRawAsync(request, HttpCompletionOption.ResponseHeadersRead, "stream " + path, cancel).ConfigureAwait(false);
            if (IsSuccess(response.StatusCode))
                return response;
            if (response.StatusCode == HttpStatusCode.Unauthorized)
                _refreshAtUtc = DateTime.MinValue; // the next attempt brings a fresh id token
            using (response)
            {
                var text = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                throw Refused("stream " + path, response.StatusCode, response.ReasonPhrase, ParseOrNull(text));
            }
        }

        private static FirebaseEventType Kind(JsonNode now) => now == null ? FirebaseEventType.Delete : FirebaseEventType.InsertOrUpdate;

        private static object StateValue(string key, JsonNode value)
        {
            if (key == LastConnectionDateKey && value is JsonValue
                && DateTime.TryParseExact(value.ToString(), DateFormat, CultureInfo.InvariantCulture,
                    DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out var date))
                return DateTime.SpecifyKind(date, DateTimeKind.Utc);
            return Plain(value);
        }

        /// <summary>A JSON value as a plain object: string, bool, int (long, double when larger), or the node itself.</summary>
        private static object Plain(JsonNode node)
        {
            if (node is not JsonValue value)
                return node;
            switch (value.GetValueKind())
            {
                case JsonValueKind.String: return value.GetValue<string>();
                case JsonValueKind.True: return true;
                case JsonValueKind.False: return false;
                case JsonValueKind.Number:
                    var d = value.GetValue<double>();
                    if (d == Math.Floor(d) && d >= int.MinValue && d <= int.MaxValue) return (int)d;
                    if (d == Math.Floor(d) && Math.Abs(d) < 9e15) return (long)d;
                    return d;
                default: return null;
            }
        }

        #endregion

        #region HTTP

        private static Uri ServiceUri(string relative)
        {
            var baseUrl = ProductionSettings.Instance.Firebase.Url;
            if (string.IsNullOrWhiteSpace(baseUrl))
                throw new InvalidOperationException("The Firebase.Url setting is empty.");
            return new Uri(baseUrl.TrimEnd('/') + "/" + relative);
        }

        private static Uri DatabaseUri(string path, string idToken) =>
            ServiceUri(path + ".json?auth=" + Uri.EscapeDataString(idToken));

        /// <summary>A database path from keys, each escaped.</summary>
        private static string Path(params string[] keys)
        {
            if (keys.Any(string.IsNullOrEmpty))
                throw new ArgumentException("A database key is empty.");
            return string.Join("/", keys.Select(Uri.EscapeDataString));
        }

        private Task<JsonNode> GetAsync(string path) => RequestAsync(HttpMethod.Get, path, null);

        private async Task<JsonNode> RequestAsync(HttpMethod method, string path, JsonNode body)
        {
            var token = await GetIdTokenAsync().ConfigureAwait(false);
            var what = method.Method + " " + path;
            var (status, reason, answer) = await SendAsync(method, DatabaseUri(path, token), body == null ? null : JsonBody(body), null, what).ConfigureAwait(false);
            if (!IsSuccess(status))
                throw Refused(what, status, reason, answer);
            return answer;
        }

        private static async Task<(HttpStatusCode, string, JsonNode)> SendAsync(HttpMethod method, Uri uri, HttpContent content, string bearer, string what)
        {
            using var request = new HttpRequestMessage(method, uri) { Content = content };
            if (bearer != null)
                request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", bearer);
            using var response = await SendRawAsync(request, HttpCompletionOption.ResponseContentRead, what, CancellationToken.None).ConfigureAwait(false);
            var text = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            return (response.StatusCode, response.ReasonPhrase, ParseOrNull(text));
        }

        /// <summary>Sends with the ConnectionTimeoutMs setting as limit; running out of it is a network failure.</summary>
        private static async Task<HttpResponseMessage> SendRawAsync(HttpRequestMessage request, HttpCompletionOption completion, string what, CancellationToken cancel)
        {
            var timeoutMs = ProductionSettings.Instance.Firebase.ConnectionTimeoutMs;
            using var timeout = CancellationTokenSource.CreateLinkedTokenSource(cancel);
            if (timeoutMs > 0)
                timeout.CancelAfter(timeoutMs);
            try
            {
                return await Http.SendAsync(request, completion, timeout.Token).ConfigureAwait(false);
            }
            catch (OperationCanceledException) when (!cancel.IsCancellationRequested)
            {
                throw new HttpRequestException($"{what}: no answer within {timeoutMs} ms");
            }
        }

        private static StringContent JsonBody(JsonNode body) =>
            new(body.ToJsonString(), Encoding.UTF8, "application/json");

        private static bool IsSuccess(HttpStatusCode status) => (int)status >= 200 && (int)status <= 299;

        private static JsonNode ParseOrNull(string text)
        {
            try { return string.IsNullOrWhiteSpace(text) ? null : JsonNode.Parse(text); }
            catch (JsonException) { return null; }
        }

        /// <summary>
        /// "what: 401 (Unauthorized) message", the message taken from the answer's error (a string
        /// for the database, error.message for Auth and functions).
        /// </summary>
        private static FirebaseException Refused(string what, HttpStatusCode status, string reason, JsonNode answer)
        {
            var error = answer is JsonObject ? answer["error"] : null;
            var message = error is JsonObject ? error["message"]?.ToString() : error?.ToString();
            if (string.IsNullOrEmpty(reason))
                reason = status.ToString();
            return new FirebaseException($"{what}: {(int)status} ({reason}){(string.IsNullOrEmpty(message) ? "" : " " + message)}");
        }

        private static T Deserialize<T>(JsonNode node) where T : class =>
            node is JsonObject ? node.Deserialize<T>(JsonOptions) : null;

        /// <summary>A system record with its key as uid; userGroups stored as an index-keyed object become a list.</summary>
        private static System ToSystem(string uid, JsonNode node)
        {
            if (node is JsonObject obj && obj["userGroups"] is JsonObject groups)
            {
                obj = (JsonObject)obj.DeepClone();
                obj["userGroups"] = new JsonArray(groups.Select(g => g.Value?.DeepClone()).ToArray());
                node = obj;
            }
            var system = Deserialize<System>(node) ?? new System();
            system.uid = uid;
            return system;
        }

        #endregion

        /// <summary>Ends all subscriptions and signs out.</summary>
        public void Dispose()
        {
            List<DatabaseSubscription> all;
            lock (_subscriptionsLock)
            {
                all = _stateSubscriptions.Values.Concat(new[] { _systemsSubscription, _statesAllSubscription, _heartBeatSubscription }).Where(s => s != null).ToList();
                _stateSubscriptions.Clear();
                _systemsSubscription = _statesAllSubscription = _heartBeatSubscription = null;
            }
            all.ForEach(s => s.Stop());
            Logged = false;
        }
    }
}
