/*
 * Provides an anonymous health check that returns the service status. The build version is removed
 * for callers who are not signed in. Only the exact state "healthy" gives 200; any other state
 * gives 503 with the same body.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using prireVia.Api.V1;
using ckServices;

namespace PrilaBex.Controllers.V1;

[ApiController]
[Route("api/v1/status")]
[Produces("application/json")]
[Microsoft.AspNetCore.Http.Tags("Status")]
public class StatusController : CaptikaApiControllerBase
{
    [AllowAnonymous]
    [HttpGet]
    [ProducesResponseType(typeof(ServiceStatusResponse), StatusCodes.Status200OK)]
    [ProducesResponseType(typeof(ServiceStatusResponse), StatusCodes.Status503ServiceUnavailable)]
    public IActionResult GetStatus()
    {
        // Authentication still runs on this anonymous route, so a caller who sends valid
        // credentials counts as authenticated and keeps the version.
        var isAuthenticated = User?.Identity?.IsAuthenticated ?? false;
        var status = ckApiStatusService.Get(isAuthenticated);
        // A probe sees no build identity.
        if (!isAuthenticated) status.Version = null;
        // The comparison is exact and case-sensitive, so a state such as "Healthy" or "degraded"
        // returns 503.
        return status.State == "healthy"
            ? Ok(status)
            : StatusCode(StatusCodes.Status503ServiceUnavailable, status);
    }
}
