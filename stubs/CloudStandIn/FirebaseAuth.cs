/*
 * The stand-in's Firebase Auth: email/password sign-in against the accounts of the data file, and
 * random id and refresh tokens remembered with their uid (id tokens also with their expiry).
 */
using System.Collections.Concurrent;
using System.Security.Cryptography;

namespace CloudStandIn;

public sealed class FirebaseAuth(StandInData data)
{
    public sealed record Tokens(string IdToken, string RefreshToken, string Uid, string Email, int ExpiresIn);

    private readonly ConcurrentDictionary<string, (string Uid, DateTime ExpiresUtc)> _idTokens = new();
    private readonly ConcurrentDictionary<string, string> _refreshTokens = new();

    public static string NewToken() => Convert.ToHexString(RandomNumberGenerator.GetBytes(24)).ToLowerInvariant();

    /// <summary>Null when the email is unknown or the password is wrong.</summary>
    public Tokens? SignIn(string? email, string? password)
    {
        var account = data.Accounts.FirstOrDefault(a => string.Equals(a.Email, email, StringComparison.OrdinalIgnoreCase) && a.Password == password);
        if (account == null)
            return null;
        var refreshToken = NewToken();
        _refreshTokens[refreshToken] = account.Uid;
        return new Tokens(NewIdToken(account.Uid), refreshToken, account.Uid, account.Email, data.IdTokenLifetimeSeconds);
    }

    /// <summary>A new id token for a known refresh token, else null.</summary>
    public Tokens? Refresh(string? refreshToken)
    {
        if (refreshToken == null || !_refreshTokens.TryGetValue(refreshToken, out var uid))
            return null;
        return new Tokens(NewIdToken(uid), refreshToken, uid, "", data.IdTokenLifetimeSeconds);
    }

    /// <summary>The uid of a valid, unexpired id token, else null.</summary>
    public string? UidOf(string? idToken) =>
        idToken != null && _idTokens.TryGetValue(idToken, out var entry) && entry.ExpiresUtc > DateTime.UtcNow ? entry.Uid : null;

    private string NewIdToken(string uid)
    {
        var token = NewToken();
        _idTokens[token] = (uid, DateTime.UtcNow.AddSeconds(data.IdTokenLifetimeSeconds));
        return token;
    }
}
