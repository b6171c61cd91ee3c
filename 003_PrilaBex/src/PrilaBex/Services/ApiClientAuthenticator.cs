/*
 * Checks callers against the APIClients list in the loaded configuration, either by client id plus
 * secret at login or by a bare token taken from a request header. Both paths apply the same gates:
 * the client must be enabled, must not be past ExpiresUtc, and its stored secret must verify. Both
 * report the allowed worksets as a list in which empty means every workset. Login separates "not
 * an API client" from "rejected", so the caller falls back to user accounts only in the first
 * case. Exceptions while reading configuration or verifying secrets are logged and turned into a
 * failed result.
 */
using System.Globalization;
using DraviVo;

namespace PrilaBex.Services;

/// <summary>
/// Autentica los clientes API configurados en APIClients: por nombre y secreto
/// (login) o por el token que llega en la cabecera Authorization.
/// </summary>
public static class ApiClientAuthenticator
{
    /// <summary>
    /// Returns the trimmed ClientId of the first configured client whose hashed secret verifies
    /// against the token, or null. allowedWorksets is always assigned and stays empty unless a
    /// client matches. Strings that LooksLikeToken rejects skip the client scan entirely.
    /// </summary>
    public static string? ResolveToken(string? token, out List<string> allowedWorksets)
    {
        allowedWorksets = new List<string>();

        if (!Functions.Security.ApiKeyHasher.LooksLikeToken(token))
        {
            return null;
        }

        try
        {
            List<ThApiClient>? oClients = Functions.ckConfig.oDralanexConfig?.APIClients;

            if (oClients == null)
            {
                return null;
            }

            foreach (ThApiClient oClient in oClients)
            {
                // Only secrets in the hashed API-key form are compared here, so a client holding a
                // password-style hash can log in through TryAuthenticate but is never matched as a
                // header token. The first verifying client ends the loop, even if it then fails
                // the enabled or expiry check.
                if (oClient != null && Functions.Security.ApiKeyHasher.IsHashed(oClient.ClientSecret) && Functions.Security.ApiKeyHasher.Verify(oClient.ClientSecret, token))
                {
                    if (!oClient.Enabled)
                    {
                        Functions.ckConfig.TrackLog("ApiClientAuthenticator", 3, "API token revocado presentado en el header: " + oClient.ClientId);
                        return null;
                    }

                    if (IsExpired(oClient.ExpiresUtc, oClient.ClientId))
                    {
                        return null;
                    }

                    allowedWorksets = ParseWorksets(oClient.Worksets);
                    // A null ClientId yields an empty string, which the authentication handler
                    // treats as an invalid token.
                    return (oClient.ClientId ?? "").Trim();
                }
            }
        }
        catch (Exception ex)
        {
            // The exception falls through to the final null, so a broken configuration reads the
            // same as an unknown token.
            Functions.ckConfig.TrackLog("ApiClientAuthenticator", 1, ex.GetType().Name + " resolviendo un API token: " + ex.Message);
        }

        return null;
    }

    /// <summary>
    /// Returns NotAnApiClient when the name is blank, no clients are configured, or none matches by
    /// trimmed, case-insensitive ClientId. Returns Rejected for a matched client that is disabled,
    /// expired, has no secret or fails verification. Otherwise returns Authenticated with
    /// allowedWorksets filled.
    /// </summary>
    public static ApiClientResult TryAuthenticate(string? userName, string? secret, out List<string> allowedWorksets)
    {
        allowedWorksets = new List<string>();

        if (string.IsNullOrWhiteSpace(userName))
        {
            return ApiClientResult.NotAnApiClient;
        }

        ThApiClient? oClient;
        bool bVerified;

        try
        {
            List<ThApiClient>? oClients = Functions.ckConfig.oDralanexConfig?.APIClients;

            if (oClients == null || oClients.Count == 0)
            {
                return ApiClientResult.NotAnApiClient;
            }

            oClient = oClients.FirstOrDefault(c => c != null && string.Equals((c.ClientId ?? "").Trim(), userName.Trim(), StringComparison.OrdinalIgnoreCase));
        }
        catch (Exception ex)
        {
            Functions.ckConfig.TrackLog("ApiClientAuthenticator", 1, ex.GetType().Name + " leyendo APIClients: " + ex.Message);
            // A read failure rejects rather than returning NotAnApiClient, so IssueTokenFor
            // answers 401 without trying the user login.
            return ApiClientResult.Rejected;
        }

        if (oClient == null)
        {
            return ApiClientResult.NotAnApiClient;
        }

        if (!oClient.Enabled)
        {
            Functions.ckConfig.TrackLog("ApiClientAuthenticator", 3, "Cliente API revocado intentó autenticarse: " + oClient.ClientId);
            return ApiClientResult.Rejected;
        }

        if (IsExpired(oClient.ExpiresUtc, oClient.ClientId))
        {
            return ApiClientResult.Rejected;
        }

        if (string.IsNullOrEmpty(oClient.ClientSecret))
        {
            Functions.ckConfig.TrackLog("ApiClientAuthenticator", 1, "Cliente API sin secreto generado: " + oClient.ClientId);
            return ApiClientResult.Rejected;
        }

        try
        {
            // Secrets stored in the API-key format are checked with ApiKeyHasher; any other
            // non-empty value is checked with PasswordHasher. A null secret is compared as an
            // empty string.
            bVerified = Functions.Security.ApiKeyHasher.IsHashed(oClient.ClientSecret)
                ? Functions.Security.ApiKeyHasher.Verify(oClient.ClientSecret, secret ?? "")
                : Functions.Security.PasswordHasher.Verify(oClient.ClientSecret, secret ?? "", out _);
        }
        catch (Exception ex)
        {
            Functions.ckConfig.TrackLog("ApiClientAuthenticator", 1, ex.GetType().Name + " verificando el secreto de " + oClient.ClientId + ": " + ex.Message);
            return ApiClientResult.Rejected;
        }

        if (!bVerified)
        {
            return ApiClientResult.Rejected;
        }

        allowedWorksets = ParseWorksets(oClient.Worksets);

        Functions.ckConfig.TrackLog("ApiClientAuthenticator", 3, "Cliente API autenticado: " + oClient.ClientId + (allowedWorksets.Count == 0 ? " (todos los worksets)" : " (" + allowedWorksets.Count.ToString() + " workset/s)"));

        return ApiClientResult.Authenticated;
    }

    /// <summary>
    /// A blank value means the client never expires, and an unparseable one counts as expired. A
    /// value without an offset is read as UTC, and one with an offset is converted to UTC before it
    /// is compared with UtcNow.
    /// </summary>
    private static bool IsExpired(string? sExpiresUtc, string? sClientId)
    {
        if (string.IsNullOrWhiteSpace(sExpiresUtc))
        {
            return false;
        }

        DateTime dtExpires;

        if (!DateTime.TryParse(sExpiresUtc.Trim(), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out dtExpires))
        {
            Functions.ckConfig.TrackLog("ApiClientAuthenticator", 1, "ExpiresUtc ilegible ('" + sExpiresUtc + "') en el cliente API " + sClientId + ". Se trata como vencido.");
            return true;
        }

        if (DateTime.UtcNow > dtExpires)
        {
            Functions.ckConfig.TrackLog("ApiClientAuthenticator", 3, "Cliente API vencido el " + sExpiresUtc + ": " + sClientId);
            return true;
        }

        return false;
    }

    /// <summary>
    /// Splits on the pipe character, trims each entry and drops the empty ones, so " A | |B"
    /// becomes [A, B]. Blank input gives an empty list, which callers read as access to all
    /// worksets.
    /// </summary>
    private static List<string> ParseWorksets(string? sWorksets)
    {
        if (string.IsNullOrWhiteSpace(sWorksets))
        {
            return new List<string>();
        }

        return sWorksets.Split('|').Select(s => s.Trim()).Where(s => s.Length > 0).ToList();
    }
}
