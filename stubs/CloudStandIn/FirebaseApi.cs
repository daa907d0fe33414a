/*
 * The stand-in's Firebase port: Auth (POST /identitytoolkit.googleapis.com/v1/accounts:signInWithPassword,
 * POST /securetoken.googleapis.com/v1/token), the Realtime Database REST protocol (GET, PUT, PATCH,
 * DELETE on /{path}.json?auth={idToken}, and GET with Accept: text/event-stream for the event
 * stream) and the callable functions (POST /functions/getEndPoint and /functions/releaseEndPoint
 * with Authorization: Bearer {idToken}, body {"data":…}, answer {"result":…}).
 */
using System.Text.Json;
using System.Text.Json.Nodes;

namespace CloudStandIn;

public sealed class FirebaseApi(Database db, FirebaseAuth auth, CoreSessions sessions, CoreAddress core)
{
    private static readonly TimeSpan KeepAlive = TimeSpan.FromSeconds(15);

    public async Task HandleAsync(HttpContext ctx)
    {
        var path = ctx.Request.Path.Value ?? "/";
        var post = HttpMethods.IsPost(ctx.Request.Method);
        if (post && path == "/identitytoolkit.googleapis.com/v1/accounts:signInWithPassword")
            await SignInAsync(ctx);
        else if (post && path == "/securetoken.googleapis.com/v1/token")
            await RefreshAsync(ctx);
        else if (post && path == "/functions/getEndPoint")
            await CallableAsync(ctx, GetEndPoint);
        else if (post && path == "/functions/releaseEndPoint")
            await CallableAsync(ctx, ReleaseEndPoint);
        else if (path.EndsWith(".json", StringComparison.Ordinal))
            await DatabaseAsync(ctx, Database.Split(path[..^".json".Length]));
        else
            await Reply(ctx, 404, new JsonObject { ["error"] = "Not found" });
    }

    private async Task SignInAsync(HttpContext ctx)
    {
        var body = await ReadJsonAsync(ctx) as JsonObject;
        var email = (string?)body?["email"];
        var password = (string?)body?["password"];
        string? error = string.IsNullOrEmpty(email) ? "MISSING_EMAIL" : string.IsNullOrEmpty(password) ? "MISSING_PASSWORD" : null;
        var tokens = error == null ? auth.SignIn(email, password) : null;
        if (tokens == null)
        {
            await AuthError(ctx, error ?? "INVALID_LOGIN_CREDENTIALS");
            return;
        }
        await Reply(ctx, 200, new JsonObject
        {
            ["kind"] = "identitytoolkit#VerifyPasswordResponse",
            ["localId"] = tokens.Uid,
            ["email"] = tokens.Email,
            ["idToken"] = tokens.IdToken,
            ["registered"] = true,
            ["refreshToken"] = tokens.RefreshToken,
            ["expiresIn"] = tokens.ExpiresIn.ToString()
        });
    }

    private async Task RefreshAsync(HttpContext ctx)
    {
        string? grantType, refreshToken;
        if (ctx.Request.HasFormContentType)
        {
            var form = await ctx.Request.ReadFormAsync();
            (grantType, refreshToken) = (form["grant_type"], form["refresh_token"]);
        }
        else
        {
            var body = await ReadJsonAsync(ctx);
            (grantType, refreshToken) = ((string?)body?["grant_type"], (string?)body?["refresh_token"]);
        }
        var tokens = grantType == "refresh_token" ? auth.Refresh(refreshToken) : null;
        if (tokens == null)
        {
            await AuthError(ctx, grantType == "refresh_token" ? "INVALID_REFRESH_TOKEN" : "INVALID_GRANT_TYPE");
            return;
        }
        await Reply(ctx, 200, new JsonObject
        {
            ["expires_in"] = tokens.ExpiresIn.ToString(),
            ["token_type"] = "Bearer",
            ["refresh_token"] = tokens.RefreshToken,
            ["id_token"] = tokens.IdToken,
            ["user_id"] = tokens.Uid
        });
    }

    private static Task AuthError(HttpContext ctx, string message) =>
        Reply(ctx, 400, new JsonObject { ["error"] = new JsonObject { ["code"] = 400, ["message"] = message } });

    private async Task DatabaseAsync(HttpContext ctx, string[] path)
    {
        string? token = ctx.Request.Query["auth"];
        // Only the token's validity is checked, so any unexpired id token may read and write every
        // path; the Realtime Database would also apply its security rules to the token's uid.
        if (auth.UidOf(token) == null)
        {
            await Reply(ctx, 401, new JsonObject { ["error"] = "Unauthorized request." });
            return;
        }

        var method = ctx.Request.Method;
        if (HttpMethods.IsGet(method) && ctx.Request.Headers.Accept.Any(a => a != null && a.Contains("text/event-stream")))
        {
            await StreamAsync(ctx, path, token!);
        }
        else if (HttpMethods.IsGet(method))
        {
            // Query parameters other than auth, such as orderBy, limitToFirst or shallow, are
            // ignored here, so a GET always returns the whole value at the path; the Realtime
            // Database applies them.
            await Reply(ctx, 200, db.Get(path));
        }
        else if (HttpMethods.IsDelete(method))
        {
            db.Set(path, null);
            await Reply(ctx, 200, null);
        }
        else if (HttpMethods.IsPut(method) || HttpMethods.IsPatch(method))
        {
            JsonNode? body;
            try { body = JsonNode.Parse(await new StreamReader(ctx.Request.Body).ReadToEndAsync()); }
            catch (JsonException) { await Reply(ctx, 400, new JsonObject { ["error"] = "Invalid data; couldn't parse JSON object." }); return; }

            if (HttpMethods.IsPut(method))
                db.Set(path, body);
            else if (body is JsonObject fields)
                db.Update(path, fields);
            else
            {
                await Reply(ctx, 400, new JsonObject { ["error"] = "Invalid data; couldn't parse JSON object." });
                return;
            }
            await Reply(ctx, 200, body);
        }
        else
        {
            // POST gets 405 here. The Realtime Database REST API instead answers a POST by pushing
            // the body under a newly generated child key and returning that key as name.
            await Reply(ctx, 405, new JsonObject { ["error"] = "Method not allowed." });
        }
    }

    /// <summary>
    /// The event stream of a location: its current value as a put at "/", then every change, with
    /// keep-alive when idle; when the token has expired the stream sends auth_revoked and ends.
    /// </summary>
    private async Task StreamAsync(HttpContext ctx, string[] path, string token)
    {
        ctx.Response.ContentType = "text/event-stream";
        ctx.Response.Headers.CacheControl = "no-cache";
        var aborted = ctx.RequestAborted;
        var listener = db.Listen(path);
        try
        {
            while (!aborted.IsCancellationRequested)
            {
                string message;
                using (var wait = CancellationTokenSource.CreateLinkedTokenSource(aborted))
                {
                    wait.CancelAfter(KeepAlive);
                    try
                    {
                        message = await listener.Events.Reader.ReadAsync(wait.Token);
                    }
                    catch (OperationCanceledException) when (!aborted.IsCancellationRequested)
                    {
                        message = "event: keep-alive\ndata: null\n\n";
                    }
                }
                // The client reconnects with a fresh token and then gets the whole value again.
                var revoked = auth.UidOf(token) == null;
                if (revoked)
                    message = "event: auth_revoked\ndata: \"credential is no longer valid\"\n\n";
                await ctx.Response.WriteAsync(message, aborted);
                await ctx.Response.Body.FlushAsync(aborted);
                if (revoked)
                    break;
            }
        }
        catch (OperationCanceledException)
        {
        }
        finally
        {
            db.Unlisten(listener);
        }
    }

    private async Task CallableAsync(HttpContext ctx, Func<string, JsonObject, JsonObject> function)
    {
        var header = ctx.Request.Headers.Authorization.ToString();
        var uid = header.StartsWith("Bearer ", StringComparison.Ordinal) ? auth.UidOf(header["Bearer ".Length..].Trim()) : null;
        if (uid == null)
        {
            await Reply(ctx, 401, new JsonObject { ["error"] = new JsonObject { ["message"] = "Unauthenticated", ["status"] = "UNAUTHENTICATED" } });
            return;
        }
        if ((await ReadJsonAsync(ctx))?["data"] is not JsonObject data)
        {
            await Reply(ctx, 400, new JsonObject { ["error"] = new JsonObject { ["message"] = "Bad Request", ["status"] = "INVALID_ARGUMENT" } });
            return;
        }
        await Reply(ctx, 200, new JsonObject { ["result"] = function(uid, data) });
    }

    /// <summary>
    /// A session to the Core of a system that one of the accounts of the login can see; a disabled
    /// or expired system gets none.
    /// </summary>
    private JsonObject GetEndPoint(string loginUid, JsonObject data)
    {
        var coreId = (string?)data["coreId"];
        var system = string.IsNullOrEmpty(coreId) ? null : AccountsOf(loginUid).Select(account => db.Get(["systems", account, coreId]) as JsonObject).FirstOrDefault(s => s != null);
        if (system == null || (bool?)system["disabled"] == true || (bool?)system["expired"] == true)
            return new JsonObject { ["success"] = false };
        var session = sessions.Open(coreId!, loginUid);
        return new JsonObject { ["success"] = true, ["url"] = core.Url, ["token"] = session.Token };
    }

    private JsonObject ReleaseEndPoint(string loginUid, JsonObject data) =>
        new() { ["success"] = sessions.Release((string?)data["token"], (string?)data["coreId"], loginUid) };

    /// <summary>The login itself and every account userAuth/{login} allows it to act for.</summary>
    private IEnumerable<string> AccountsOf(string loginUid) =>
        new[] { loginUid }.Concat((db.Get(["userAuth", loginUid]) as JsonObject)?
            .Where(e => e.Value is JsonValue v && v.TryGetValue(out bool b) && b).Select(e => e.Key) ?? []);

    private static async Task<JsonNode?> ReadJsonAsync(HttpContext ctx)
    {
        try { return JsonNode.Parse(await new StreamReader(ctx.Request.Body).ReadToEndAsync()); }
        catch (JsonException) { return null; }
    }

    private static async Task Reply(HttpContext ctx, int status, JsonNode? body)
    {
        ctx.Response.StatusCode = status;
        ctx.Response.ContentType = "application/json; charset=utf-8";
        await ctx.Response.WriteAsync(body?.ToJsonString() ?? "null");
    }
}
