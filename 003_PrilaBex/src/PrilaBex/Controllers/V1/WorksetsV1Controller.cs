/*
 * Provides read-only workset endpoints for a list and a detail view. Each creates a
 * WorksetServices for the current user and passes the result through FromServiceResult. The
 * service decides which worksets the user can see, and the base controller maps error results to
 * responses.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using prireVia.Api.V1;
using ckServices;

namespace PrilaBex.Controllers.V1;

[ApiController]
[Authorize]
[Route("api/v1/worksets")]
[Produces("application/json")]
[Microsoft.AspNetCore.Http.Tags("Worksets")]
public class WorksetsV1Controller : CaptikaApiControllerBase
{
    [HttpGet]
    [ProducesResponseType(typeof(List<WorksetSummary>), StatusCodes.Status200OK)]
    public IActionResult GetWorksets()
    {
        var user = CurrentUser;
        if (user == null) return Unauthorized();
        var worksets = new WorksetServices(user);
        return FromServiceResult(worksets.WorksetList());
    }

    [HttpGet("{name}")]
    [ProducesResponseType(typeof(WorksetDetail), StatusCodes.Status200OK)]
    [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status404NotFound)]
    public IActionResult GetWorkset(string name, [FromQuery] bool includeSettings = false)
    {
        var user = CurrentUser;
        if (user == null) return Unauthorized();
        var worksets = new WorksetServices(user);
        // Settings are returned only when the query has includeSettings=true; the service reports
        // an unknown name, which is documented as 404.
        return FromServiceResult(worksets.WorksetGetDetail(name, includeSettings));
    }
}
