/*
 * Keeps the legacy job and workset routes working. Each action builds a WorksetServices bound to
 * the current user and turns its result into an HTTP response through FromServiceResult. Every
 * action except JobGetSync first reads CurrentUser and answers 401 when it is null; JobGetSync
 * gets the same check by calling JobGet. Nothing is shared between requests, because each action
 * creates its own service.
 */
using PrilaBex.Controllers;
using prireVia.Security;
using prireVia.Worksets;
using ckServices;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace CaptikaApi.Workset
{
    [ApiController]
    [Produces("application/json")]
    [Authorize]
    [Tags("Heredado")]
    public class WorksetsController : CaptikaApiControllerBase
    {

        [Obsolete("Usar POST api/v1/jobs.")]
        [HttpPost("api/JobStart")]
        [ProducesResponseType(typeof(ckJobStartResponse), StatusCodes.Status200OK)]
        [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status400BadRequest)]
        [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status403Forbidden)]
        public IActionResult JobStart([FromBody] ckJobStartRequest request)
        {
            // Even with [Authorize] on the class, a null CurrentUser still ends the request with
            // 401 before any service is built.
            ckApiUserContext? user = CurrentUser;
            if (user == null) return Unauthorized();

            WorksetServices service = new WorksetServices(user);
            return FromServiceResult(service.JobStart(request));
        }

        [Obsolete("Usar POST api/v1/jobs y despues GET api/v1/jobs/{id}?wait=N.")]
        [HttpPost("api/JobStartSync")]
        [ProducesResponseType(typeof(ckJobGetResponse), StatusCodes.Status200OK)]
        [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status202Accepted)]
        [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status400BadRequest)]
        [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status403Forbidden)]
        public async Task<IActionResult> JobStartSync([FromBody] ckJobStartRequest request)
        {
            ckApiUserContext? user = CurrentUser;
            if (user == null) return Unauthorized();

            WorksetServices service = new WorksetServices(user);
            try
            {
                // The request's abort token is passed down, so a client disconnect can stop the
                // wait. ConfigureAwait(false) does not capture a context for the continuation.
                return FromServiceResult(await service.JobStartSyncAsync(request, HttpContext.RequestAborted).ConfigureAwait(false));
            }
            catch (OperationCanceledException)
            {
                // Any OperationCanceledException, including the one raised when the client aborts,
                // becomes 408 rather than an unhandled error.
                return StatusCode(StatusCodes.Status408RequestTimeout);
            }
        }

        [Obsolete("Usar GET api/v1/jobs/{id} y GET api/v1/jobs/{id}/documents.")]
        [HttpPost("api/JobGet")]
        [ProducesResponseType(typeof(ckJobGetResponse), StatusCodes.Status200OK)]
        [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status202Accepted)]
        [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status404NotFound)]
        [ProducesResponseType(typeof(ProblemDetails), StatusCodes.Status422UnprocessableEntity)]
        public IActionResult JobGet([FromBody] ckJobGetRequest request)
        {
            ckApiUserContext? user = CurrentUser;
            if (user == null) return Unauthorized();

            WorksetServices service = new WorksetServices(user);
            return FromServiceResult(service.JobGet(request));
        }

        [Obsolete("Usar GET api/v1/jobs/{id} y GET api/v1/jobs/{id}/documents.")]
        [HttpPost("api/JobGetSync")]
        [ProducesResponseType(typeof(ckJobGetResponse), StatusCodes.Status200OK)]
        public IActionResult JobGetSync([FromBody] ckJobGetRequest request)
        {
            // Takes the same body and follows the same path as JobGet, including its user check.
            // It adds no waiting of its own.
            return JobGet(request);
        }

        [Obsolete("Usar GET api/v1/worksets.")]
        [HttpGet("api/WorksetGetList")]
        [ProducesResponseType(typeof(string[]), StatusCodes.Status200OK)]
        public IActionResult WorksetGetList()
        {
            ckApiUserContext? user = CurrentUser;
            if (user == null) return Unauthorized();

            WorksetServices service = new WorksetServices(user);
            return FromServiceResult(service.WorksetGetList());
        }
    }
}
