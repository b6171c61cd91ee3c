/*
 * Runs jobs for the signed-in user: creating a job answers 202 with a status URL, polling that URL
 * can wait for progress, and documents are fetched through a third route. Each action builds a new
 * WorksetServices for CurrentUser, so each request is scoped to that user. A service result is
 * either a ckWorksetError, which FromError turns into the error response, or the expected response
 * object.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using prireVia.Api.V1;
using prireVia.Worksets;
using ckServices;

namespace PrilaBex.Controllers.V1;

[ApiController]
[Authorize]
[Route("api/v1/jobs")]
[Produces("application/json")]
[Microsoft.AspNetCore.Http.Tags("Jobs")]
public class JobsController : CaptikaApiControllerBase
{
    [HttpPost]
    [ProducesResponseType(typeof(JobCreatedResponse), StatusCodes.Status202Accepted)]
    [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status400BadRequest)]
    [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status403Forbidden)]
    public IActionResult CreateJob([FromBody] CreateJobRequest request)
    {
        var user = CurrentUser;
        if (user == null) return Unauthorized();
        var worksets = new WorksetServices(user);
        var result = worksets.CreateJob(request);
        // An error result returns early; any other result is cast to JobCreatedResponse.
        if (result is ckWorksetError error) return FromError(error);
        var created = (JobCreatedResponse)result;
        // The named GetJob route is tried first, and the literal path is the fallback: job abc
        // gives /api/v1/jobs/abc. The same URL is used for the Location header and the body.
        created.StatusUrl = Url.RouteUrl("GetJob", new { id = created.JobId }) ?? $"/api/v1/jobs/{created.JobId}";
        return Accepted(created.StatusUrl, created);
    }

    [HttpGet("{id}", Name = "GetJob")]
    [ProducesResponseType(typeof(JobStatusResponse), StatusCodes.Status200OK)]
    [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status404NotFound)]
    public async Task<IActionResult> GetJob(string id, [FromQuery] int wait = 0)
    {
        var user = CurrentUser;
        if (user == null) return Unauthorized();
        var worksets = new WorksetServices(user);
        try
        {
            // RequestAborted goes to the service along with wait, so a client that disconnects
            // while the service waits cancels the call.
            var result = await worksets.GetJobStatusAsync(id, wait, HttpContext.RequestAborted).ConfigureAwait(false);
            if (result is ckWorksetError error) return FromError(error);
            var status = (JobStatusResponse)result;
            // For a completed job, also surface the canonical follow-up route.
            if (status.State == JobStates.Completed)
                status.DocumentsUrl = Url.RouteUrl("GetJobDocuments", new { id }) ?? $"/api/v1/jobs/{id}/documents";
            return Ok(status);
        }
        catch (OperationCanceledException)
        {
            // A cancelled wait is answered with 408 instead of letting the exception escape the
            // action.
            return StatusCode(StatusCodes.Status408RequestTimeout);
        }
    }

    [HttpGet("{id}/documents", Name = "GetJobDocuments")]
    [ProducesResponseType(typeof(JobDocumentsResponse), StatusCodes.Status200OK)]
    [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status409Conflict)]
    [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status422UnprocessableEntity)]
    [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status404NotFound)]
    public IActionResult GetJobDocuments(string id, [FromQuery] bool content = false, [FromQuery] bool pages = false)
    {
        var user = CurrentUser;
        if (user == null) return Unauthorized();
        var worksets = new WorksetServices(user);
        // The content and pages flags go to the service unchanged, and FromServiceResult maps both
        // success and error results.
        return FromServiceResult(worksets.GetJobDocuments(id, content, pages));
    }
}
