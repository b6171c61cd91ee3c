/*
 * Sets the OpenAPI document's title, version and description. It then registers a JWT bearer
 * security scheme in the document's components, but only when the app has an authentication scheme
 * named by JwtBearerDefaults.AuthenticationScheme. The scheme provider comes in through the
 * primary constructor and is queried each time a document is transformed.
 */
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Authentication.JwtBearer;
using Microsoft.AspNetCore.OpenApi;
using Microsoft.OpenApi;

namespace OpenApiExtensions
{
    internal sealed class CaptikaDocumentTransformer(IAuthenticationSchemeProvider schemeProvider) : IOpenApiDocumentTransformer
    {
        private readonly IAuthenticationSchemeProvider _schemeProvider = schemeProvider;

        public async Task TransformAsync(OpenApiDocument document, OpenApiDocumentTransformerContext context, CancellationToken cancellationToken)
        {
            (document.Info ??= new OpenApiInfo()).Title = "Captika API";
            // The ??= on the line above creates Info when the generator left it null, so these
            // assignments on document.Info cannot dereference null.
            document.Info.Version = "v1";
            document.Info.Description = "API de Captika para encolar documentos y recuperar el resultado de la captura.\n\n" +
                                  "**Autenticación**: `POST /api/v1/auth/token` con usuario y contraseña devuelve un JWT; se manda después " +
                                  "en `Authorization: Bearer {token}`. El token vence según `APITokenLifetime` y no hay refresh: cuando vence, se pide otro. " +
                                  "Pedir un token por request es un error — cada login hace un round-trip al backend de autenticación y consume un evento de licencia.\n\n" +
                                  "**Permisos**: el token lleva los worksets habilitados para el usuario. `GET /api/v1/auth/me` los lista; si el workset que se quiere usar no " +
                                  "está ahí, la respuesta va a ser 403 y el problema es el permiso, no el request.\n\n" +
                                  "**Errores**: todos en formato ProblemDetails (RFC 9457). La extensión `captikaCode` trae el código histórico de Captika (1, 2, 98, 99) " +
                                  "para los clientes que ramifican por él.\n\n" +
                                  "Las operaciones marcadas *deprecated* son la API anterior a v1. Siguen funcionando, pero no reciben funcionalidad nueva.";

            var schemes = await _schemeProvider.GetAllSchemesAsync().ConfigureAwait(false);
            // If no registered scheme has the JWT bearer name, the method returns here. The
            // document keeps the info text set above but gains no security scheme.
            if (!schemes.Any(static scheme => scheme.Name == JwtBearerDefaults.AuthenticationScheme))
            {
                return;
            }

            // Type Http with Scheme "bearer" describes a standard Authorization: Bearer header.
            // BearerFormat is only a hint for readers and tools.
            var localScheme = new OpenApiSecurityScheme
            {
                Type = SecuritySchemeType.Http,
                Scheme = "bearer",
                In = ParameterLocation.Header,
                BearerFormat = "JWT",
                Description = "Token devuelto por POST /api/v1/auth/token."
            };
            (document.Components ??= new OpenApiComponents()).SecuritySchemes ??= new Dictionary<string, IOpenApiSecurityScheme>();
            // Null Components or SecuritySchemes are created first. The indexer then adds or
            // replaces the entry under the JWT bearer scheme name, so running the transformer
            // again does not duplicate it.
            document.Components.SecuritySchemes[JwtBearerDefaults.AuthenticationScheme] = localScheme;
        }
    }
}
