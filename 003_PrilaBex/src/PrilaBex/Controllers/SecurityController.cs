/*
 * Legacy token endpoints kept under api/Security, both marked obsolete in favour of the v1 auth
 * routes. GetToken is anonymous and uses the login rate-limit policy. It hands the whole login
 * flow to IssueTokenFor in the base class. TestToken requires a token and echoes back the identity
 * that CurrentUser builds from it.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Authorization;
using System;
using prireVia;
using prireVia.Security;
using ckServices;

namespace PrilaBex.Controllers
{
    [ApiController]
    [Produces("application/json")]
    [Tags("Heredado")]
    public class SecurityController : CaptikaApiControllerBase
    {

        [System.Obsolete("Usar POST api/v1/auth/token.")]
        [HttpPost("api/Security/GetToken")]
        [AllowAnonymous]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting(PrilaBex.Startup.LoginRateLimitPolicy)]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status401Unauthorized)]
        [ProducesResponseType(StatusCodes.Status429TooManyRequests)]
        public IActionResult GetToken([FromBody] ckLoginRequest loginModel)
        {
            // Failures come back as ProblemDetails with a real status. For example, a wrong secret
            // for a configured API client yields 401.
            return IssueTokenFor(loginModel);
        }

        [System.Obsolete("Usar GET api/v1/auth/me.")]
        [HttpGet("api/Security/TestToken")]
        [Authorize]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status401Unauthorized)]
        public IActionResult TestToken()
        {
            var oCurrentUser = CurrentUser;

            // CurrentUser is nullable, so a principal that FromPrincipal does not map still ends
            // in 401 instead of a null dereference.
            if (oCurrentUser == null)
            {
                return Unauthorized();
            }

            return Ok(new ckUserInfoResponse
            {
                UserName = oCurrentUser.UserName,
                IsAdmin = oCurrentUser.IsAdmin,
                AllWorksets = oCurrentUser.AllWorksets,
                Worksets = oCurrentUser.Worksets
            });
        }
    }
}
