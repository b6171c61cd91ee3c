using System;
using System.Collections.Generic;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using prireVia;
using prireVia.Security;
using prireVia.Worksets;
using DraviVo;
using ckServices;
using PrilaBex.Services;

namespace PrilaBex.Controllers
{
    /// <summary>
    /// Base de los controladores de la API: usuario actual a partir del token y
    /// errores traducidos a HTTP real.
    /// </summary>
    public abstract class CaptikaApiControllerBase : ControllerBase
    {
        /// <summary>
        /// Null when the principal cannot be turned into a user context.
        /// </summary>
        protected ckApiUserContext? CurrentUser => ckApiUserContext.FromPrincipal(User);

        /// <summary>
        /// Traduce un <see cref="ckWorksetError"/> a un status code HTTP real; cualquier otro resultado sale como 200 OK.
        /// </summary>
        protected IActionResult FromServiceResult(object? result)
        {
            if (result is ckWorksetError err)
            {
                return FromError(err);
            }

            return Ok(result);
        }

        protected IActionResult FromError(ckWorksetError err)
        {
            if (err == null)
            {
                return Problem(statusCode: StatusCodes.Status500InternalServerError, title: "Unknown error");
            }

            int status;
            string title;
            // Maps the service's internal codes to HTTP statuses. Codes 1 and 2 mean the job is
            // still running (202), 98 means it failed (422), and any unmapped code, such as 99,
            // becomes 500.
            switch (err.Code)
            {
                case 400:
                    status = StatusCodes.Status400BadRequest;
                    title = "Invalid request";
                    break;
                case 401:
                    status = StatusCodes.Status401Unauthorized;
                    title = "Unauthorized";
                    break;
                case 403:
                    status = StatusCodes.Status403Forbidden;
                    title = "Forbidden";
                    break;
                case 404:
                    status = StatusCodes.Status404NotFound;
                    title = "Not found";
                    break;
                case 409:
                    status = StatusCodes.Status409Conflict;
                    title = "Conflict";
                    break;
                case 1:
                case 2:
                    status = StatusCodes.Status202Accepted;
                    title = "Job in progress";
                    break;
                case 98:
                    status = StatusCodes.Status422UnprocessableEntity;
                    title = "Job failed";
                    break;
                default:
                    status = StatusCodes.Status500InternalServerError;
                    title = "Server error";
                    break;
            }

            var problem = new ProblemDetails
            {
                Status = status,
                Title = title,
                Detail = err.Message,
                Instance = HttpContext?.Request?.Path.ToString()
            };

            // Keeps the original service code, since several codes can map to the same HTTP
            // status.
            problem.Extensions["captikaCode"] = err.Code;

            return StatusCode(status, problem);
        }

        /// <summary>
        /// Genera un JWT para un login válido: primero como cliente API y, si el nombre
        /// no es de un cliente API, como usuario.
        /// </summary>
        protected IActionResult IssueTokenFor(ckLoginRequest loginModel)
        {
            var oJWT = new SecurityJwt();

            List<string>? oApiClientWorksets;
            // API clients are tried first; only NotAnApiClient continues to user authentication
            // below.
            var oApiClientResult = ApiClientAuthenticator.TryAuthenticate(loginModel?.UserName, loginModel?.UserPass, out oApiClientWorksets);

            if (oApiClientResult == ApiClientResult.Rejected)
            {
                return FromError(new ckWorksetError { Code = 401, Message = "Invalid User/Password" });
            }

            if (oApiClientResult == ApiClientResult.Authenticated)
            {
                // Un token de cliente API NO otorga IsAdmin: el rol viene de los rights, y los clientes
                // técnicos no llevan. Ruta estándar por worksets, que sí existe para estos fines.
                var oToken = oJWT.IssueToken(loginModel.UserName.Trim(), false, oApiClientWorksets);

                if (oToken is ckWorksetError apiClientError)
                {
                    return FromError(apiClientError);
                }

                return Ok(oToken);
            }

            object? oResult;
            ckWorksetError? authErr;
            if (!oJWT.TryAuthenticate(loginModel, out oResult, out authErr))
            {
                // When TryAuthenticate fails it is expected to return the error; null is passed on
                // and becomes a 500.
                return FromError(authErr!);
            }

            var oUserCreds = oResult as ThUserCredentials;
            if (oUserCreds == null)
            {
                return FromError(new ckWorksetError { Code = 99, Message = "Err.LoginUserToken" });
            }

            // The user name is passed untrimmed, unlike on the API-client path.
            var oUserToken = oJWT.IssueToken(loginModel.UserName, oUserCreds.bIsAdmin, oUserCreds.UserWorksetRights);

            if (oUserToken is ckWorksetError loginError)
            {
                return FromError(loginError);
            }

            return Ok(oUserToken);
        }
    }
}
