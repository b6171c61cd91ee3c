/*
 * Reports service health on the legacy anonymous GET route by asking ckApiStatusService for a
 * status and turning it into 200 or 503.
 */
using PrilaBex.Controllers;
using prireVia.Api.V1;
using ckServices;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace CaptikaApi.Server
{
    [ApiController]
    [Produces("application/json")]
    [Tags("Heredado")]
    public class GetStateController : CaptikaApiControllerBase
    {
        [Obsolete("Usar GET api/v1/status.")]
        [HttpGet("api/GetState")]
        [AllowAnonymous]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status503ServiceUnavailable)]
        public IActionResult Get()
        {
            bool authenticated = User?.Identity?.IsAuthenticated == true;
            ServiceStatusResponse status = ckApiStatusService.Get(authenticated);
            bool ok = status.State == "healthy";
            // Only authenticated callers see the status message; anonymous callers get just "OK"
            // or "NOK". For example, an anonymous call while State is "degraded" returns 503 with
            // "NOK".
            string payload = authenticated ? status.Message : ok ? "OK" : "NOK";

            return ok ? Ok(payload) : StatusCode(StatusCodes.Status503ServiceUnavailable, payload);
        }
    }
}
