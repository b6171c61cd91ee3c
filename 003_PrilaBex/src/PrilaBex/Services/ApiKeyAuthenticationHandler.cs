/*
 * Authenticates requests whose Authorization header carries an API token, turning the matched
 * client into a claims principal under the CaptikaApiKey scheme. A missing or non-Bearer header
 * gives NoResult and leaves the request anonymous, while a Bearer value that ResolveToken cannot
 * map gives Fail. Workset rights travel as claims: one ck:ws per allowed workset, or a single
 * ck:wsall when the client's list is empty.
 */
using System.Security.Claims;
using System.Text.Encodings.Web;
using Microsoft.AspNetCore.Authentication;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;

namespace PrilaBex.Services;

/// <summary>
/// Autentica el API token que llega en
/// <c>Authorization: Bearer &lt;token&gt;</c>. El ForwardDefaultSelector de
/// Startup.CaptikaAuthScheme solo desvía aquí las cabeceras con el prefijo del token.
/// Si el token no corresponde a ningún cliente habilitado devuelve
/// <see cref="AuthenticateResult.Fail(string)"/>.
/// </summary>
public class ApiKeyAuthenticationHandler : AuthenticationHandler<AuthenticationSchemeOptions>
{
    public ApiKeyAuthenticationHandler(
        IOptionsMonitor<AuthenticationSchemeOptions> options,
        ILoggerFactory logger,
        UrlEncoder encoder
    ) : base(options, logger, encoder) { }

    protected override Task<AuthenticateResult> HandleAuthenticateAsync()
    {
        string? sAuthHeader = Request.Headers.Authorization.ToString();

        if (string.IsNullOrWhiteSpace(sAuthHeader))
        {
            return Task.FromResult(AuthenticateResult.NoResult());
        }

        // The prefix check ignores case, and the token is whatever follows "Bearer " with
        // surrounding spaces trimmed.
        if (!sAuthHeader.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase))
        {
            return Task.FromResult(AuthenticateResult.NoResult());
        }

        var sToken = sAuthHeader.Substring("Bearer ".Length).Trim();

        List<string>? oWorksets;
        string? sClientId = ApiClientAuthenticator.ResolveToken(sToken, out oWorksets);

        if (string.IsNullOrEmpty(sClientId))
        {
            return Task.FromResult(AuthenticateResult.Fail("Invalid API token"));
        }

        // Name and NameIdentifier both carry the client id. The role is fixed to "user" and no
        // admin claim is added.
        var claims = new List<Claim>
        {
            new(ClaimTypes.Name, sClientId),
            new(ClaimTypes.NameIdentifier, sClientId),
            new(ClaimTypes.Role, "user")
        };

        if (oWorksets == null || oWorksets.Count == 0)
        {
            claims.Add(new("ck:wsall", "1"));
        }
        else
        {
            foreach (var sWs in oWorksets)
            {
                claims.Add(new("ck:ws", sWs));
            }
        }

        // The authentication type and the ticket scheme use the same name as the scheme registered
        // in Startup.
        var identity = new ClaimsIdentity(claims, "CaptikaApiKey");
        var principal = new ClaimsPrincipal(identity);

        return Task.FromResult(AuthenticateResult.Success(new AuthenticationTicket(principal, "CaptikaApiKey")));
    }
}
