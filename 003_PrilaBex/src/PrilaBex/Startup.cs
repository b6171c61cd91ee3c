using System;
using System.Net;
using System.Net.Http;
using System.Windows;

using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Primitives;
using Microsoft.OpenApi;
using Microsoft.AspNetCore.Builder;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.FileProviders;
using Microsoft.AspNetCore.Http.Headers;

using prireVia;
using prireVia.Security;
using System.Threading.RateLimiting;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Authentication.JwtBearer;
using Microsoft.AspNetCore.Authorization;
using Microsoft.IdentityModel.Tokens;
using ckServices;

using Functions;
using Scalar.AspNetCore;
using PrilaBex.Services;

namespace PrilaBex;

/// <summary>
/// Picks the docs exposure mode, builds CORS, the login rate limit and the combined JWT/API-token
/// authentication; Configure relies on state set by ConfigureServices.
/// </summary>
public class Startup
{
    /// <summary>
    /// Policy scheme that forwards to either the API-key handler or JWT Bearer; it is the default
    /// for authenticate, challenge and everything else.
    /// </summary>
    public const string CaptikaAuthScheme = "CaptikaAuth";

	// Tres modos de exponer la documentación interactiva (spec OpenAPI + UI):
	//   off            – OpenAPI y Scalar NO se registran. /openapi/... devuelve 404.
	//   Authenticated  – Registrados, pero exigen un token válido (mismo criterio que la API).
	//   Anonymous      – Registrados, accesibles a cualquiera. Solo para un nodo interno.
	private const string DocsOff = "off";
	/// <summary>
	/// Compared against the setting after Trim and ToLowerInvariant, so these constants must stay
	/// lowercase.
	/// </summary>
	private const string DocsAuthenticated = "authenticated";
	private const string DocsAnonymous = "anonymous";

    private readonly string MyAllowSpecificOrigins = "_myAllowSpecificOrigins";

    /// <summary>
    /// Referenced by the EnableRateLimiting attribute on the login endpoint; renaming it here
    /// changes which policy that endpoint gets.
    /// </summary>
    public const string LoginRateLimitPolicy = "captika-login";

	// Lo decide ConfigureServices y se lo lee Configure: son dos métodos distintos
	// y el cableado de borde tiene que saber si el OpenAPI existe antes de vestirlo.
	private string _docsMode = DocsOff;

	private readonly IWebHostEnvironment _env;

	public Startup(IWebHostEnvironment env)
	{
		_env = env;
	}

	public void ConfigureServices(IServiceCollection services)
	{

		Functions.ckConfig.runningAsService = true;

		services.AddRazorPages();

		string oAccepterOrigin = Functions.ckConfig.oDralanexConfig.APIAcceptedOrigins;

		// The literal "false" in the setting means no explicit list, so the built-in origin is
		// used instead.
		if (oAccepterOrigin == "false")
		{
			oAccepterOrigin = "https://portal.example";
		}

		// AllowAnyOrigin cannot be combined with AllowCredentials, so this branch leaves
		// credentials off.
		if (oAccepterOrigin == "*")
		{
			Functions.ckConfig.TrackLog("CaptikaAPI", 1, "Startup.WARN: CORS con origen '*'. Cualquier sitio web puede llamar a esta API desde el browser del usuario. Configurar APIAcceptedOrigins con la lista real.");
			services.AddCors(options =>
			 {
				 options.AddPolicy(name: MyAllowSpecificOrigins,
				   policy =>
				   {
					   policy.AllowAnyOrigin()
						.WithMethods("GET", "POST", "OPTIONS")
						.AllowAnyHeader();
				   });
			 });
		}
		else
		{
			// Comma-separated list; each entry is trimmed so "a, b" yields two exact origins.
			var oCorsOrigins = oAccepterOrigin.Split(',');

			for (int i = 0; i < oCorsOrigins.Length; i++)
			{
				oCorsOrigins[i] = oCorsOrigins[i].Trim();
			}

			services.AddCors(options =>
			{
				options.AddPolicy(name: MyAllowSpecificOrigins,
				  policy =>
				  {
					  policy.WithOrigins(oCorsOrigins)
					   .WithMethods("GET", "POST", "OPTIONS")
					   .AllowAnyHeader() // Sec-Ch-Ua,Sec-Ch – Estas son cabeceras enviadas  automáticamente por el navegador y pueden causar bloqueos CORS
					   .AllowCredentials(); // usar solo si tu backend o frontend requiere enviar cookies o autenticación entre dominios
				  });
			});
		}

		Functions.ckConfig.TrackLog("CaptikaAPI", 4, "Startup. CORS accepted origins: " + oAccepterOrigin);

		services.AddControllers();

		// RFC 9457: cualquier excepción no capturada en un controlador se serializa
		// como application/problem+json con code/title/status/traceId.
		services.AddProblemDetails();

		Functions.ckConfig.TrackLog("CaptikaAPI", 4, "Startup. Adding controllers...");

		// En Off no se registra nada: el host no carga el transformador, no crece el
		// documento y no hay código expuesto por configuración. No es "oculto",
		// no existe.
		_docsMode = ResolveDocsMode();

		// The Configure step reads _docsMode to decide whether to map the endpoints, so it must be
		// resolved here first.
		if (_docsMode != DocsOff)
		{
			services.AddOpenApi("v1", options =>
			{
				options.AddDocumentTransformer<OpenApiExtensions.CaptikaDocumentTransformer>();
			});

			Functions.ckConfig.TrackLog("CaptikaAPI", 4, "Startup. OpenAPI habilitado, modo: " + _docsMode);

			if (_docsMode == DocsAnonymous)
			{
				// Solo válido en un nodo interno. Si algún día se publica, poner Off.
				Functions.ckConfig.TrackLog("CaptikaAPI", 1, "Startup.WARN: APIDocsMode=Anonymous. El spec y la UI quedan PÚBLICOS. Aceptable en un nodo interno; de cara a red no confiable poner Off.");
			}
		}

		// Rate limit sobre /api/Security/GetToken (fuerza bruta). 0 = sin limite.
		int iLoginPerMinute = 10;

		// A read failure keeps the default of 10 per minute rather than stopping startup.
		try
		{
			iLoginPerMinute = Functions.ckConfig.oDralanexConfig.APILoginRateLimitPerMinute;
		}
		catch (Exception)
		{
			Functions.ckConfig.TrackLog("CaptikaAPI", 1, "Startup.Err reading APILoginRateLimitPerMinute: usando 10/min");
		}

		services.AddRateLimiter(options =>
		{
			options.RejectionStatusCode = StatusCodes.Status429TooManyRequests;

			options.AddPolicy(LoginRateLimitPolicy, httpContext =>
			{
				// Zero or a negative value turns the limit off for every caller.
				if (iLoginPerMinute <= 0)
				{
					return RateLimitPartition.GetNoLimiter("nolimit");
				}

				// One fixed window per remote IP; callers with no known address all share the
				// "unknown" bucket.
				string sClientIP = httpContext.Connection.RemoteIpAddress?.ToString() ?? "unknown";

				// QueueLimit 0 means a request over the limit is rejected at once with 429, never
				// held. Example: with 10 per minute the 11th call from one IP inside the window
				// fails.
				return RateLimitPartition.GetFixedWindowLimiter(sClientIP, _ => new FixedWindowRateLimiterOptions
				{
					PermitLimit = iLoginPerMinute,
					Window = TimeSpan.FromMinutes(1),
					QueueLimit = 0,
					AutoReplenishment = true
				});
			});
		});


		services.AddAuthentication(options =>
		{
			options.DefaultAuthenticateScheme = CaptikaAuthScheme;
			options.DefaultScheme = CaptikaAuthScheme;
			options.DefaultChallengeScheme = CaptikaAuthScheme;
			// Allows SignIn without an authenticated principal.
			options.RequireAuthenticatedSignIn = false;
		})
		.AddPolicyScheme(CaptikaAuthScheme, "JWT o API token", options =>
		{
			// El header Authorization lleva "Bearer" en los dos casos. Un API token
			// empieza por "ckapi_" y un JWT no: antes de validar ninguna firma basta
			// con mirar la cadena.
			options.ForwardDefaultSelector = httpContext =>
			{
				string sHeader = httpContext.Request.Headers.Authorization.ToString();

				// Only headers that start with the API-token prefix go to the API-key handler;
				// everything else, including no header at all, goes to JWT.
				if (!string.IsNullOrEmpty(sHeader) && sHeader.StartsWith("Bearer ckapi_", StringComparison.OrdinalIgnoreCase))
				{
					return "CaptikaApiKey";
				}

				return JwtBearerDefaults.AuthenticationScheme;
			};
		})
		.AddScheme<AuthenticationSchemeOptions, ApiKeyAuthenticationHandler>("CaptikaApiKey", null)
		.AddJwtBearer(options =>
		{
			options.SaveToken = true;
			options.RequireHttpsMetadata = false;
			// Detailed token errors appear in the challenge only in development.
			options.IncludeErrorDetails = _env.IsDevelopment();
			options.TokenValidationParameters = SecurityJwt.GetValidationParameters();
		});

		// FallbackPolicy global: todo endpoint sin [AllowAnonymous] exige un usuario autenticado.
		services.AddAuthorization(options =>
		{
			// Any endpoint without AllowAnonymous, including the docs endpoints in Authenticated
			// mode, requires a signed-in user.
			options.FallbackPolicy = new AuthorizationPolicyBuilder().RequireAuthenticatedUser().Build();
		});

	}

	// PIPELINE (orden importa):
	//   UseCors antes de UseAuthentication/UseAuthorization: así los 401 salen con
	//   cabeceras CORS y un cliente browser puede leerlos.
	public void Configure(IApplicationBuilder app, IWebHostEnvironment env)
	{
		if (env.IsDevelopment())
		{
			app.UseDeveloperExceptionPage();
		}
		else
		{
			app.UseExceptionHandler("/Error");

			app.UseHsts();
		}

		app.UseHttpsRedirection();

		app.UseRouting();
		// UseCors must sit between UseRouting and UseAuthentication, so rejected calls still carry
		// CORS headers.
		app.UseCors(policyName: MyAllowSpecificOrigins);
		// Runs before authentication, so login attempts are counted even when the credentials are
		// wrong.
		app.UseRateLimiter();
		app.UseAuthentication();
		app.UseAuthorization();

		app.UseEndpoints(endpoints =>
		{
			endpoints.MapControllers();

			// Las páginas Razor del host (p. ej. /Error, llegada por UseExceptionHandler)
			// NO llevan atributo de MVC, así que con el FallbackPolicy global quedarían
			// exigiendo token.
			endpoints.MapRazorPages().AllowAnonymous();

			if (_docsMode != DocsOff)
			{
				var openApi = endpoints.MapOpenApi("/openapi/{documentName}.json");
				var scalar = endpoints.MapScalarApiReference();

				if (_docsMode == DocsAnonymous)
				{
					// Without these two calls the fallback policy would demand a token for the
					// spec and the UI.
					openApi.AllowAnonymous();
					scalar.AllowAnonymous();
				}
			}
		});
	}

	private string ResolveDocsMode()
	{
		string sSetting = "";

		try
		{
			// A missing config object or setting becomes empty, which falls through to the
			// environment default.
			sSetting = (Functions.ckConfig.oDralanexConfig?.APIDocsMode ?? "") ?? "";
		}
		catch (Exception)
		{
			Functions.ckConfig.TrackLog("CaptikaAPI", 1, "Startup.Err reading APIDocsMode");
		}

		sSetting = sSetting.Trim().ToLowerInvariant();

		if (sSetting == DocsOff || sSetting == DocsAuthenticated || sSetting == DocsAnonymous)
		{
			return sSetting;
		}

		// Only a non-empty unknown value is forced Off; an empty value takes the development rule
		// below.
		if (sSetting.Length > 0)
		{
			// Un valor escrito mal no puede cambiar la superficie de exposición en silencio.
			Functions.ckConfig.TrackLog("CaptikaAPI", 1, "Startup.WARN: APIDocsMode='" + sSetting + "' no reconocido. Valores válidos: Off, Authenticated, Anonymous. Se asume Off.");

			return DocsOff;
		}

		// Sin nada configurado: los docs solo están "on" en desarrollo.
		return _env.IsDevelopment() ? DocsAnonymous : DocsOff;
	}
}
