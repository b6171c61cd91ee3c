/*
 * Serves login and identity endpoints under api/v1/auth. The token endpoint hands the posted
 * credentials straight to the base controller's IssueTokenFor. The me endpoint reads CurrentUser,
 * which the base controller also resolves, and echoes back that user's name, admin flag and
 * workset access.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using prireVia.Security;

namespace PrilaBex.Controllers.V1;

[ApiController]
[Route("api/v1/auth")]
[Produces("application/json")]
[Microsoft.AspNetCore.Http.Tags("Auth")]
public class AuthController : CaptikaApiControllerBase
{
    /// <summary>
    /// Open to anonymous callers but throttled by the "captika-login" limiter, so repeated
    /// attempts can be answered with 429 before any credential check runs.
    /// </summary>
    [AllowAnonymous]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting(PrilaBex.Startup.LoginRateLimitPolicy)]
    [HttpPost("token")]
    [ProducesResponseType(StatusCodes.Status200OK)]
    [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status401Unauthorized)]
    [ProducesResponseType(StatusCodes.Status429TooManyRequests)]
    public IActionResult CreateToken([FromBody] ckLoginRequest loginModel) => IssueTokenFor(loginModel);

    [Authorize]
    [HttpGet("me")]
    [ProducesResponseType(StatusCodes.Status200OK)]
    [ProducesResponseType(StatusCodes.Status401Unauthorized)]
    public IActionResult Me()
    {
        var user = CurrentUser;
        if (user == null) return Unauthorized();
        // Only these four fields go into the response, so the client sees no other part of the
        // user object.
        return Ok(new ckUserInfoResponse
        {
            UserName = user.UserName,
            IsAdmin = user.IsAdmin,
            AllWorksets = user.AllWorksets,
            Worksets = user.Worksets,
        });
    }
}
