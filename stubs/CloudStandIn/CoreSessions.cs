/*
 * Sessions to a Core handed out by the getEndPoint function, and the access and refresh tokens
 * the Core's AuthService issues for them. Releasing a session ends its session token and every
 * token issued for it, and its EndedToken ends the calls still running in it. The Core services
 * find the session (so the system and its devices) of a call from its access token.
 */
using System.Collections.Concurrent;

namespace CloudStandIn;

public sealed record CoreAddress(string Url);

public sealed class CoreSessions
{
    public sealed class Session(string token, string systemUid, string loginUid)
    {
        public string Token { get; } = token;
        public string SystemUid { get; } = systemUid;
        public string LoginUid { get; } = loginUid;
        public volatile bool Ended;

        private readonly CancellationTokenSource _end = new();
        /// <summary>Cancelled when the session is released.</summary>
        public CancellationToken EndedToken => _end.Token;

        public void End()
        {
            Ended = true;
            _end.Cancel();
        }
    }

    /// <summary>What an access or refresh token stands for: a session and the user acting in it.</summary>
    public sealed record Grant(Session Session, string UserUid, DateTime ExpiresUtc);

    private readonly ConcurrentDictionary<string, Session> _sessions = new();
    private readonly ConcurrentDictionary<string, Grant> _accessTokens = new();
    private readonly ConcurrentDictionary<string, Grant> _refreshTokens = new();

    public Session Open(string systemUid, string loginUid)
    {
        var session = new Session(FirebaseAuth.NewToken(), systemUid, loginUid);
        _sessions[session.Token] = session;
        return session;
    }

    /// <summary>Ends the session of that token if it is for that system and login.</summary>
    public bool Release(string? token, string? systemUid, string loginUid)
    {
        if (token == null || !_sessions.TryGetValue(token, out var session) || session.SystemUid != systemUid || session.LoginUid != loginUid)
            return false;
        session.End();
        _sessions.TryRemove(token, out _);
        foreach (var map in new[] { _accessTokens, _refreshTokens })
            foreach (var entry in map.Where(e => e.Value.Session == session))
                map.TryRemove(entry.Key, out _);
        return true;
    }

    public Session? Find(string? token) =>
        token != null && _sessions.TryGetValue(token, out var session) && !session.Ended ? session : null;

    /// <summary>A new access token for the user in the session.</summary>
    public string IssueAccess(Session session, string userUid, int lifetimeSeconds)
    {
        var token = FirebaseAuth.NewToken();
        _accessTokens[token] = new Grant(session, userUid, DateTime.UtcNow.AddSeconds(lifetimeSeconds));
        return token;
    }

    public string IssueRefresh(Session session, string userUid)
    {
        var token = FirebaseAuth.NewToken();
        _refreshTokens[token] = new Grant(session, userUid, DateTime.MaxValue);
        return token;
    }

    /// <summary>The grant of a live access token, else null.</summary>
    public Grant? Authorize(string? accessToken) => Valid(_accessTokens, accessToken);

    public Grant? RefreshGrant(string? refreshToken) => Valid(_refreshTokens, refreshToken);

    private static Grant? Valid(ConcurrentDictionary<string, Grant> map, string? token) =>
        token != null && map.TryGetValue(token, out var grant) && !grant.Session.Ended && grant.ExpiresUtc > DateTime.UtcNow ? grant : null;
}
