/*
 * Handles both the outgoing REST calls and the JWTs the API issues. ServiceManager is the client
 * side. It resolves an endpoint and a bearer token, caching one token per security file in a
 * static dictionary, then sends one synchronous HttpClient request with an optional JSON or file
 * body. It also checks server certificates against serial-named files under the root path.
 * SecurityJwt is the token side: TryAuthenticate verifies credentials, IssueToken builds an HS256
 * token with role and workset claims, and GetValidationParameters reuses the same statically
 * cached key and issuer/audience resolution, so issued tokens validate.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Text;
using System.IdentityModel.Tokens.Jwt;
using System.Security.Claims;
using Microsoft.IdentityModel.Tokens;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using DraviVo;
using System.Xml.Serialization;
using Functions;
using Functions.Security;
using prireVia;
using prireVia.Worksets;
using prireVia.Security;
using System.Security.Principal;
using System.Threading.Tasks;
using App.ConcurrencyDemo;

namespace ckServices
{
    public class ServiceManager
    {
        /// <summary>
        /// Cache of login tokens keyed by the loaded security file. The by-name RestEngineGetToken
        /// scans it by SecFileName and adds an entry only after a successful login. Nothing in this
        /// class removes or refreshes entries, so a cached token is reused for the rest of the
        /// process.
        /// </summary>
        private static Dictionary<Functions.Security.SecFileDralanex, string> tokenList = new Dictionary<SecFileDralanex, string>();

        /// <summary>
        /// Returns the URL of the JSON API
        /// </summary>
        /// <returns>The URL</returns>
        public static string RestEngineGetMainURL()
        {
            string port, portHttps, url;

            string hostName = System.Net.Dns.GetHostName(); // Retrieve the Name of HOST
            hostName = "localhost";

            port = Functions.ckConfig.oDralanexConfig.APIPortHttp.ToString();
            portHttps = Functions.ckConfig.oDralanexConfig.APIPortHttps.ToString();

            if (portHttps != "")
                url = "https://" + hostName + ":" + portHttps + "/api";
            else
                url = "http://" + hostName + ":" + port + "/api";

            return url;
        }
        /// <summary>
        /// Logs in with explicit credentials: the request is serialized to JSON, posted to
        /// api/Security/GetToken under URL, and the token is read from the reply's top-level token
        /// property. A failed call returns false with errMsg from RestEngineExecute. A reply
        /// without token makes SelectToken return null, so ToString throws and the catch returns
        /// false. JObject.Parse sits outside the try, so a body that is not JSON throws to the
        /// caller.
        /// </summary>
        public static bool RestEngineGetToken(string URL, string userName, string userPass, ref string token, ref string errMsg)
        {

            prireVia.Security.ckLoginRequest loginModel = new prireVia.Security.ckLoginRequest();

            loginModel.UserName = userName;
            loginModel.UserPass = userPass;

            var loginModelString = JsonConvert.SerializeObject(loginModel);

            string restResponse = "";

            // There is no bearer token, no headers and no file, and timeout 0 keeps HttpClient's
            // default timeout.
            if (!RestEngineExecute(URL, "api/Security/GetToken", "", "POST", null, loginModelString, "", 0, ref restResponse, ref errMsg))
                return false;

            JObject restRespJson = JObject.Parse(restResponse);

            try
            {
                token = restRespJson.SelectToken("token").ToString();
                return true;

            }
            catch (Exception)
            {
                return false;
            }

        }
        /// <summary>
        /// Cached variant keyed by a security file name, and the caller must pass token as null. A
        /// cache hit fills token and URL from the entry. On a miss, the file is loaded, its
        /// decrypted user and password are posted to its DralanexEndpoint, and the result is
        /// stored. A non-null token on entry skips the login and returns true with the values
        /// passed in.
        /// </summary>
        public static bool RestEngineGetToken(string secFileName, ref string URL, ref string token, ref string errMsg)
        {

            foreach (KeyValuePair<SecFileDralanex, string> entry in tokenList)
            {

                if (entry.Key.SecFileName == secFileName)
                {

                    token = entry.Value;
                    URL = entry.Key.DralanexEndpoint;
                    break;
                }
            }

            if (token == null)
            {
                SecFileDralanex oSecFile = new SecFileDralanex();
                oSecFile.getObject(secFileName,true);

                prireVia.Security.ckLoginRequest loginModel = new prireVia.Security.ckLoginRequest();

                loginModel.UserName = oSecFile.UserIdDecrypted ;
                loginModel.UserPass = oSecFile.UserPassDecrypted;

                var loginModelString = JsonConvert.SerializeObject(loginModel);

                string restResponse = "";

                

                if (!RestEngineExecute(oSecFile.DralanexEndpoint, "api/Security/GetToken", "", "POST", null, loginModelString, "", 0, ref restResponse, ref errMsg))
                    return false;

                // As in the explicit overload, a reply that is not JSON throws out of the method
                // and nothing is cached.
                JObject restRespJson = JObject.Parse(restResponse);

                try
                {
                    token = restRespJson.SelectToken("token").ToString();
                    // SecFileName is set on the stored key so that later lookups by name in the
                    // loop above find this entry.
                    oSecFile.SecFileName = secFileName;
                    URL = oSecFile.DralanexEndpoint;
                    tokenList.Add(oSecFile, token);
                    return true;

                }
                catch (Exception)
                {
                    return false;
                }
            }
            else
            {
                return true;
            }


        }
        /// <summary>
        /// Resuelve un SecFileAPI completo y ejecuta la llamada REST. La url del archivo sólo se usa
        /// si no se informó en la llamada; los headers del archivo, si los tiene, reemplazan a los
        /// recibidos; el json del archivo sólo se usa si no se informó uno y el método no es GET.
        /// </summary>
        public static bool RestEngineExecuteSecFileAPI(string apiSecFileName, string url, string controller, string token, string method, Dictionary<string, string> headers, string jsonString, string postFile, int timeout, ref string restResponse, ref string errMsg)
        {
            // The whole body is wrapped, so a failed file read, decryption or request setup is
            // logged with the file name and turned into false with errMsg.
            try
            {
                if (string.IsNullOrWhiteSpace(apiSecFileName))
                {
                    errMsg = "No ApiSecFile name informed";
                    return false;
                }

                SecFileAPI oSecFile = new SecFileAPI();
                if (!oSecFile.getObject(apiSecFileName, true))
                {
                    errMsg = "No se pudo leer el ApiSecFile '" + apiSecFileName + "'.";
                    return false;
                }
                // The check uses the stored url field, while the value actually sent is
                // UrlDecrypted.
                if (string.IsNullOrEmpty(oSecFile.url))
                {
                    errMsg = "ApiSecFile '" + apiSecFileName + "' no tiene url configurada.";
                    return false;
                }

                if (string.IsNullOrEmpty(url))
                    url = oSecFile.UrlDecrypted;

                // File headers replace the caller's dictionary as a whole rather than merging with
                // it, so the caller's headers are dropped whenever the file has any.
                if (oSecFile.headers != null && oSecFile.headers.Count > 0)
                    headers = oSecFile.DecryptedHeaders();

                // The method comparison is exact and case-sensitive. With method "POST", an empty
                // jsonString and a file json, the decrypted file json becomes the body; with "GET"
                // it never does.
                if (string.IsNullOrEmpty(jsonString) && !string.IsNullOrEmpty(oSecFile.json) && method != "GET")
                    jsonString = oSecFile.JsonDecrypted;

                return RestEngineExecute(url, controller, token, method, headers, jsonString, postFile, timeout, ref restResponse, ref errMsg);
            }
            catch (Exception ex)
            {
                errMsg = "RestEngineExecuteSecFileAPI (" + apiSecFileName + "): " + ex.Message;
                Functions.ckConfig.TrackEx(ex, 1, "ApiSecFile: " + apiSecFileName);
                return false;
            }
        }

        /// <summary>
        /// Resolves the endpoint and token through the cache by file name, then sends the call with
        /// no file body.
        /// </summary>
        public static bool RestEngineExecute(string secFileName, string controller, string method, Dictionary<string, string> headers, string postString, int timeout, ref string restResponse, ref string errMsg)
        {

            if (secFileName == "")
            {
                errMsg = "No secFile name informed";
                return false;
            }

            string token = null, URL = null;

            if (!RestEngineGetToken(secFileName, ref URL, ref token, ref errMsg))
                return false;

            return RestEngineExecute(URL, controller, token, method, headers, postString,"", 0, ref restResponse, ref errMsg);


        }



        /// <summary>
        /// Same as the full overload, without a file body.
        /// </summary>
        public static bool RestEngineExecute(string url, string controller, string token, string method, Dictionary<string, string> headers, string jsonString, int timeout, ref string restResponse, ref string errMsg)
        {
            return RestEngineExecute(url, controller, token, method, headers, jsonString, "", timeout, ref restResponse, ref errMsg);
        }
        /// <summary>
        /// Sends one request and waits for it synchronously; success means a 2xx status.
        /// restResponse gets the response body on both success and HTTP error. Any thrown exception
        /// becomes false, with a tagged errMsg and the message copied into restResponse. A new
        /// handler and client are built for each call.
        /// </summary>
        public static bool RestEngineExecute(string url, string controller, string token, string method, Dictionary<string, string> headers, string jsonString, string postFile, int timeout, ref string restResponse, ref string errMsg)
        {

            try
            {
                // The request goes through the system proxy and sends the process's default
                // credentials when a server asks for them.
                HttpClientHandler httpClientHandler = new HttpClientHandler
                {
                    UseProxy = true,
                    UseDefaultCredentials = true,

                };

                // Return `true` if the certificate is valid
                httpClientHandler.ServerCertificateCustomValidationCallback = MyRemoteCertificateValidationCallback;

                var client = new HttpClient(handler: httpClientHandler);
                // timeout is in seconds: 30 gives TimeSpan(0,0,30), and 0 or less keeps
                // HttpClient's default.
                if (timeout > 0)
                    client.Timeout = new TimeSpan(0, 0, timeout);

                // The method string is used as written, so "POST" and "post" are sent exactly as
                // given.
                HttpMethod hMethod = new HttpMethod(method);


                HttpRequestMessage request = new HttpRequestMessage(hMethod, url);


                // A Bearer header is added only when a non-empty token was supplied.
                if (token != null && token != "")
                    request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);

                if (headers != null && headers.Any())
                {
                    foreach (var kvp in headers)
                    {
                        // Headers are added without format checks. Content-level names such as
                        // Content-Type are refused by request headers, the false return is
                        // ignored, and those names are not added.
                        request.Headers.TryAddWithoutValidation(kvp.Key, kvp.Value);
                    }
                }

                // The JSON body is sent as UTF-8 with type application/json.
                if (jsonString != null && jsonString != "")
                {
                    var content = new StringContent(jsonString, Encoding.UTF8, "application/json");
                    request.Content = content;
                }

                // A file body replaces any JSON content set above, so when both are given only the
                // file is sent. The file is read whole into memory, and a missing file ends in the
                // general catch.
                if (postFile != null && postFile != "")
                {
                    var fileContent = new ByteArrayContent(System.IO.File.ReadAllBytes(postFile));
                    request.Content = fileContent;
                    request.Content.Headers.ContentType =
                        new MediaTypeHeaderValue("application/octet-stream");
                }

                // SendAsync runs on a thread-pool task and .Result blocks, which keeps the await
                // off the caller's synchronization context. Failures arrive wrapped in
                // AggregateException and end in the general catch.
                var response = Task.Run(async () => await client.SendAsync(request)).Result;

                // The body is read before the status check, so an HTTP error still returns the
                // server's body for the caller to inspect.
                restResponse = response.Content.ReadAsStringAsync().ConfigureAwait(true).GetAwaiter().GetResult();

                // A non-2xx status gives an errMsg such as "NotFound Not Found", built from the
                // status code name and the reason phrase.
                if (response.IsSuccessStatusCode == false)
                {
                    errMsg = response.StatusCode + " " + response.ReasonPhrase;
                    return false;
                }
                else
                    return true;

            }
            catch (HttpListenerException lEx)
            {
                // Each catch tags errMsg with its branch (LEx, WEx, GEx) and copies the exception
                // message into restResponse.
                errMsg = "RestEngineExecute.LEx: " + lEx.Message;
                restResponse = lEx.Message;
                return false;
            }
            catch (WebException wEx)
            {
                errMsg = "RestEngineExecute.WEx: " + wEx.Message;
                restResponse = wEx.Message;

                try
                {
                    if (wEx.Response != null)
                    {
                        // If the failed response carries a non-empty body, it replaces the message
                        // in restResponse; a failure while reading it only rewrites errMsg.
                        string responseResult = new StreamReader(wEx.Response.GetResponseStream()).ReadToEnd();

                        if (responseResult != "")
                            restResponse = responseResult;
                    }
                }
                catch (Exception ex)
                {
                    errMsg = "RestEngineExecute.WEx2: " + ex.Message;
                }

                return false;
            }


            catch (Exception gEx)
            {
                errMsg = "RestEngineExecute.GEx: " + gEx.Message;
                restResponse = gEx.Message;
                return false;
            }
        }
        /// <summary>
        /// Server certificate check run for every request. A certificate with no policy errors
        /// passes. Otherwise, a file named after its serial number under RootPath\CertTrusted
        /// accepts it. An unknown certificate is exported as DER into RootPath\CertUntrusted once,
        /// without overwriting an existing file, and is rejected. Placing that .cer file in
        /// CertTrusted makes later calls accept it. Paths are built by concatenation, so
        /// RootPathGet must return a path ending in a separator.
        /// </summary>
        public static bool MyRemoteCertificateValidationCallback(System.Object sender,
                                                                   X509Certificate certificate,
                                                                   X509Chain chain,
                                                                   System.Net.Security.SslPolicyErrors sslPolicyErrors)
        {
            if (sslPolicyErrors == System.Net.Security.SslPolicyErrors.None)
                return true;

            string pathTrusted = ckConfig.RootPathGet() + @"CertTrusted\" + certificate.GetSerialNumberString() + ".cer";

            // When the trusted folder had to be created it cannot hold the file yet, so the
            // existence check is skipped.
            if (!System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(pathTrusted)))
            {
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(pathTrusted));
            }
            else
            {
                if (System.IO.File.Exists(pathTrusted))
                    return true;
            }

            string pathUntrusted = ckConfig.RootPathGet() + @"CertUntrusted\" + certificate.GetSerialNumberString() + ".cer";
            if (!System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(pathUntrusted)))
            {
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(pathUntrusted));
            }

            if (!System.IO.File.Exists(pathUntrusted))
            {
                System.IO.File.WriteAllBytes(pathUntrusted, certificate.Export(X509ContentType.Cert));
            }



            return false;
        }
    }

    /// <summary>
    /// Builds, signs and validates the API's JWTs. An instance collects the claims for one token
    /// and fixes its issue time and lifetime when it is constructed. The signing credentials are
    /// static and shared with validation.
    /// </summary>
    public class SecurityJwt
    {
        /// <summary>
        /// Lock que serializa el login de credenciales de la API.
        /// </summary>
        private static readonly object _apiLoginGate = new object();

        /// <summary>
        /// Built with the signing credentials, so WriteToken signs the token with them (HS256) and
        /// carries their key id.
        /// </summary>
        readonly JwtHeader jwtHeader;
        readonly IList<Claim> jwtClaims;
        /// <summary>
        /// Issue time in UTC, used for nbf and, plus the lifetime, for exp.
        /// GetTokenExpirationInUnixTime uses the same sum, so the reported expiry matches the
        /// token.
        /// </summary>
        readonly DateTime jwtDate;

        /// <summary>
        /// Vida util por defecto de un token JWT cuando no hay configuracion
        /// valida (APITokenLifetime ausente o fuera de rango): 1 hora.
        /// </summary>
        private const int LifetimeDefaultSeconds = 3600;
        /// <summary>Limite inferior de APITokenLifetime (segundos): 1 minuto.</summary>
        private const int LifetimeMinSeconds = 60;
        /// <summary>Limite superior de APITokenLifetime (segundos): 24 horas.</summary>
        private const int LifetimeMaxSeconds = 86400;

        /// <summary>
        /// Passed with JwtKeyGeneration and the configured key text to the key resolver.
        /// </summary>
        private const string JwtServiceName = "CaptikaAPI";
        /// <summary>
        /// Used when the configured issuer or audience is blank, by both signing and validation.
        /// </summary>
        public const string DefaultIssuerAudience = "Captika";
        private const int JwtKeyGeneration = 1;

        /// <summary>
        /// Vida util efectiva del token. Se lee UNA vez por instancia desde
        /// la configuracion respetando el minimo y el maximo y el default.
        /// </summary>
        private readonly int tokenLifetimeInSeconds;

        /// <summary>
        /// The signing credentials are resolved first, so a missing or short key makes construction
        /// throw InvalidOperationException; IssueToken catches it and returns an error object.
        /// </summary>
        public SecurityJwt()
        {
            var cred = GetSigningCredentials();
            jwtHeader = new JwtHeader(cred);
            jwtClaims = new List<Claim>();
            jwtDate = DateTime.UtcNow;
            tokenLifetimeInSeconds = ResolveTokenLifetime();
        }

        /// <summary>
        /// Resuelve la vida util del token (segundos) desde la configuracion.
        /// Valor invalido, ausente o fuera de
        /// <c>[LifetimeMinSeconds..LifetimeMaxSeconds]</c> cae al default y
        /// deja trazado el motivo.
        /// </summary>
        private static int ResolveTokenLifetime()
        {
            // raw stays 0 when the configuration object is null or reading it throws, and 0 is
            // below the minimum, so both cases end at the default. For example, 30 gives 3600,
            // 7200 stays 7200, and 90000 gives 3600.
            int raw = 0;
            try
            {
                raw = Functions.ckConfig.oDralanexConfig?.APITokenLifetime ?? 0;
            }
            catch (Exception ex)
            {
                SecurityLog.LogWarn("Jwt.ResolveTokenLifetime",
                    $"no se pudo leer APITokenLifetime ({ex.GetType().Name}).");
            }

            if (raw >= LifetimeMinSeconds && raw <= LifetimeMaxSeconds)
                return raw;

            SecurityLog.LogWarn("Jwt.ResolveTokenLifetime",
                $"APITokenLifetime={raw} fuera de rango " +
                $"[{LifetimeMinSeconds}..{LifetimeMaxSeconds}]. " +
                $"Se usa el valor por defecto {LifetimeDefaultSeconds}.");
            return LifetimeDefaultSeconds;
        }

        /// <summary>
        /// Resuelve el issuer/audience con el que se firma y se valida el token.
        /// Devuelve <c>configured</c> recortado si viene y no está vacío, y
        /// <see cref="DefaultIssuerAudience"/> en caso contrario. Lo usan firma y
        /// validación.
        /// </summary>
        public static string ResolveIssuerAudience(string configured)
            => !string.IsNullOrWhiteSpace(configured) ? configured.Trim() : DefaultIssuerAudience;

        /// <summary>
        /// Resuelve la clave raw desde
        /// <see cref="DraviVo.ThDralanexConfig.APITokenSigningKey"/>
        /// usando el <see cref="Functions.Security.JwtSigningKeyResolver"/>.
        /// </summary>
        private static byte[] ResolveSigningKey(out Functions.Security.JwtKeyMode mode)
            => Functions.Security.JwtSigningKeyResolver.Resolve(
                Functions.ckConfig.oDralanexConfig?.APITokenSigningKey ?? "",
                JwtServiceName, JwtKeyGeneration, out mode);

        // Cache estático de SigningCredentials, para no reconstruir la clave
        // en cada request.
        private static Microsoft.IdentityModel.Tokens.SigningCredentials _cachedCredentials;
        /// <summary>
        /// Guards creation and invalidation of _cachedCredentials, so only one thread at a time
        /// resolves the key.
        /// </summary>
        private static readonly object _jwtKeyGate = new object();

        // Máximo de claims de workset por token.
        private const int MaxWorksetClaims = 64;

        /// <summary>
        /// Double-checked cache: the unlocked read returns quickly once the value is set, and the
        /// second check inside the lock stops a waiting thread from resolving again. A null key or
        /// one shorter than 32 bytes is logged and throws without caching, so the next call
        /// retries. The key id is the resolver's fingerprint of the raw key.
        /// </summary>
        public static SigningCredentials GetSigningCredentials()
        {
            var cached = _cachedCredentials;
            if (cached != null) return cached;

            lock (_jwtKeyGate)
            {
                if (_cachedCredentials != null) return _cachedCredentials;

                var rawKey = ResolveSigningKey(out var mode);
                if (rawKey == null || rawKey.Length < 32)
                {
                    // Sin clave de firma no se emiten tokens.
                    var trackFn = "Jwt.GetSigningCredentials";
                    SecurityLog.LogError(trackFn,
                        $"clave de firma no resuelta (bytes={rawKey?.Length ?? -1}). " +
                        $"No se emitirán tokens.");
                    throw new InvalidOperationException(
                        "No se pudo resolver la clave de firma de JWT. Verificar la clave maestra " +
                        "(master.dpapi) y la configuración de API.");
                }

                var symKey = new SymmetricSecurityKey(rawKey);
                symKey.KeyId = JwtSigningKeyResolver.Fingerprint(rawKey);
                _cachedCredentials = new SigningCredentials(symKey, SecurityAlgorithms.HmacSha256);

                SecurityLog.LogInfo("Jwt.GetSigningCredentials",
                    $"clave de firma resuelta (modo={mode}, kid={symKey.KeyId}).");
                return _cachedCredentials;
            }
        }

        /// <summary>
        /// Contraparte de validación de <see cref="GetSigningCredentials"/>:
        /// devuelve la misma SecurityKey con que se firman los tokens.
        /// </summary>
        public static SecurityKey GetValidationKey()
            => GetSigningCredentials().Key;

        /// <summary>
        /// Invalida la cache de SigningCredentials y la del resolver de claves.
        /// </summary>
        public static void InvalidateSigningKeyCache()
        {
            // Both caches are cleared under the key lock, so the next GetSigningCredentials
            // resolves the key afresh. SecurityJwt instances already built keep the old
            // credentials in their header. If the resolved key changes, tokens signed earlier no
            // longer validate.
            lock (_jwtKeyGate)
            {
                _cachedCredentials = null;
                JwtSigningKeyResolver.InvalidateCache();
            }
        }

        /// <summary>
        /// Wrapper heredado: valida credenciales y emite un token SIN ACL
        /// de worksets (acceso a todos). La API usa <see cref="TryAuthenticate"/>
        /// + <see cref="IssueToken"/>.
        /// </summary>
        [Obsolete("Para la API usar TryAuthenticate + IssueToken: este método no emite la ACL de worksets.")]
        public object LoginUserToken(prireVia.Security.ckLoginRequest loginModel)
        {
            // Passes a null workset list to IssueToken, so the token carries ck:wsall=1. When
            // authentication fails, the error object is returned in place of a token response.
            if (!TryAuthenticate(loginModel, out var authenticatedUser, out var error))
                return error;

            SecurityLog.LogWarn("Jwt.LoginUserToken",
                "token emitido por el camino heredado, sin ACL de worksets (acceso a todos). " +
                "Migrar el llamador a TryAuthenticate + IssueToken.");
            return IssueToken(loginModel.UserName, IsAdminUser(authenticatedUser), null);
        }

        /// <summary>
        /// Valida credenciales y devuelve el usuario autenticado.
        /// Serializado por <see cref="_apiLoginGate"/>.
        /// </summary>
        public bool TryAuthenticate(prireVia.Security.ckLoginRequest loginModel, out object authenticatedUser, out prireVia.Worksets.ckWorksetError error)
        {
            authenticatedUser = null;
            error = null;

            try
            {
                // A null request, a blank user name or a null password is rejected as invalid
                // credentials without calling Login; an empty password is still passed through.
                if (loginModel == null || string.IsNullOrWhiteSpace(loginModel.UserName) || loginModel.UserPass == null)
                {
                    error = InvalidCredentials();
                    return false;
                }

                DraviVo.ThUserCredentials login = new DraviVo.ThUserCredentials();
                string securityMsg = "";
                bool bResult;
                // The gate is static, so logins from every SecurityJwt instance run one at a time.
                lock (_apiLoginGate)
                {
                    bResult = login.Login(loginModel.UserName, loginModel.UserPass, "", ref securityMsg);
                }

                if (!bResult)
                {
                    error = InvalidCredentials();
                    return false;
                }

                authenticatedUser = login;
                return true;
            }
            catch (Exception ex)
            {
                // Unexpected failures are logged at Debug level and answered with code 99, which
                // keeps them distinct from the 401 for a wrong user or password.
                ckConfig.TrackLog("ckServicesSecurity.TryAuthenticate", (int)Functions.enmLogType.Debug, ex.GetType().Name + ": " + ex.Message);
                error = new prireVia.Worksets.ckWorksetError()
                {
                    Code = 99,
                    Message = "Err.LoginUserToken"
                };
                return false;
            }
        }

        /// <summary>
        /// Emite el JWT de servicio a partir de una identidad ya conocida.
        /// </summary>
        /// <param name="userName">Nombre de usuario que se emite en el claim name/nameidentifier.</param>
        /// <param name="isAdmin">Indica si el usuario es administrador (claim role).</param>
        /// <param name="allowedWorksets">
        /// ACL de worksets del token: claim ck:ws por workset habilitado (hasta
        /// <see cref="MaxWorksetClaims"/>). Null o vacío = claim ck:wsall=1 (sin restricción de worksets).
        /// </param>
        public object IssueToken(string userName, bool isAdmin, IReadOnlyCollection<string> allowedWorksets)
        {
            // IssueToken builds its own SecurityJwt, so claims added to the instance it is called
            // on are not used. Any failure, including an unresolved signing key, is logged and
            // returned as a code 99 error object. The caller tells the two results apart by type.
            try
            {
                var role = isAdmin ? "admin" : "user";

                var jwt = new SecurityJwt();
                // The name, nameidentifier and emailaddress claims all carry userName, and role is
                // "admin" or "user" from isAdmin.
                jwt.AddClaim(new Claim("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/name", userName));
                jwt.AddClaim(new Claim("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/nameidentifier", userName));
                jwt.AddClaim(new Claim("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/emailaddress", userName));
                jwt.AddClaim(new Claim("http://schemas.microsoft.com/ws/2008/06/identity/claims/role", role));
                jwt.AddClaim(new Claim("JobExecution", "yes"));

                // ACL de worksets dentro del mismo JWT firmado.
                if (allowedWorksets == null || allowedWorksets.Count == 0)
                {
                    // A null or empty list means no workset restriction.
                    jwt.AddClaim(new Claim("ck:wsall", "1"));
                }
                else
                {
                    int emitted = 0;
                    foreach (var name in allowedWorksets)
                    {
                        // Blank names are skipped and do not count toward the limit; the others
                        // are trimmed. With 70 non-blank names, the first 64 in enumeration order
                        // are emitted and the warning is logged at the 65th. Duplicates become
                        // repeated claims.
                        if (string.IsNullOrWhiteSpace(name)) continue;
                        if (emitted >= MaxWorksetClaims)
                        {
                            SecurityLog.LogWarn("Jwt.IssueToken",
                                $"el usuario tiene más de {MaxWorksetClaims} worksets habilitados; " +
                                $"el token solo lleva los primeros. Revisar el perfil.");
                            break;
                        }
                        jwt.AddClaim(new Claim("ck:ws", name.Trim()));
                        emitted++;
                    }
                }

                var token = jwt.GetToken();

                // The expiry reported to the caller is computed from the same jwtDate and lifetime
                // as the token's exp, so the two agree.
                var tokenResponse = new ckTokenResponse()
                {
                    Token = token,
                    ExpirationInUnixTime = jwt.GetTokenExpirationInUnixTime
                };

                return tokenResponse;
            }
            catch (Exception ex)
            {
                ckConfig.TrackLog("ckServicesSecurity.IssueToken", 1, ex.GetType().Name + ": " + ex.Message);

                return new prireVia.Worksets.ckWorksetError()
                {
                    Code = 99,
                    Message = "Err.LoginUserToken"
                };
            }
        }

        private static prireVia.Worksets.ckWorksetError InvalidCredentials()
        {
            return new prireVia.Worksets.ckWorksetError()
            {
                Code = 401,
                Message = "Invalid User/Password"
            };
        }

        /// <summary>
        /// Returns false for null or for any object that is not a ThUserCredentials.
        /// </summary>
        private static bool IsAdminUser(object authenticatedUser)
        {
            return authenticatedUser is DraviVo.ThUserCredentials login && login.bIsAdmin;
        }

        /// <summary>
        /// Returns the instance so that claims can be chained.
        /// </summary>
        public SecurityJwt AddClaim(Claim claim)
        {
            jwtClaims.Add(claim);
            return this;
        }

        public long GetTokenExpirationInUnixTime
        {
            get
            {
                // jwtDate comes from UtcNow, so the offset is zero. For example, issued at
                // 10:00:00 UTC with a lifetime of 3600 gives the Unix seconds of 11:00:00 UTC.
                return new DateTimeOffset(jwtDate.AddSeconds(tokenLifetimeInSeconds)).ToUnixTimeSeconds();
            }
        }

        public string GetToken()
        {
            // Issuer and audience are read from configuration when the token is written, not fixed
            // per instance like the lifetime. The configuration object is dereferenced directly,
            // so a null configuration throws here.
            var audience = ResolveIssuerAudience(Functions.ckConfig.oDralanexConfig.APITokenValidAudience);
            var issuer = ResolveIssuerAudience(Functions.ckConfig.oDralanexConfig.APITokenValidIssuer);
            var jwt = new JwtSecurityToken(
                jwtHeader,
                new JwtPayload(issuer: issuer, audience: audience, claims: jwtClaims, notBefore: jwtDate, expires: jwtDate.AddSeconds(tokenLifetimeInSeconds))
            );

            return new JwtSecurityTokenHandler().WriteToken(jwt);
        }

        /// <summary>
        /// Returns null only for a blank token. A bad signature, a wrong algorithm, an expired
        /// token or a mismatched issuer or audience makes the handler throw, so callers must catch.
        /// On success the principal holds the token's claims.
        /// </summary>
        public static System.Security.Principal.IPrincipal ValidateToken(string authToken)
        {
            if (String.IsNullOrWhiteSpace(authToken))
                return null;
            var tokenHandler = new JwtSecurityTokenHandler();
            var validationParameters = GetValidationParameters();
            SecurityToken validatedToken;
            return tokenHandler.ValidateToken(authToken, validationParameters, out validatedToken);
        }
        /// <summary>
        /// Rebuilt on every call from the current configuration and the cached key. Any failure,
        /// including an unresolved key, is logged and rethrown.
        /// </summary>
        public static TokenValidationParameters GetValidationParameters()
        {
            bool ValidateIssuer, ValidateAudience, ValidateLifetime;
            TokenValidationParameters oTokenValidationParameters;

            try
            {
                DraviVo.ThDralanexConfig oDralanexConfig = Functions.ckConfig.oDralanexConfig;

                // Misma resolución que al firmar.
                var audience = ResolveIssuerAudience(oDralanexConfig.APITokenValidAudience);
                var issuer = ResolveIssuerAudience(oDralanexConfig.APITokenValidIssuer);

                // Parseo estricto de las 3 flags de validación: un valor no
                // interpretable cae a true en vez de tirar FormatException.
                ValidateIssuer   = ParseTokenValidationFlag(oDralanexConfig.APITokenValidateIssuer.ToString(),   nameof(oDralanexConfig.APITokenValidateIssuer));
                ValidateAudience = ParseTokenValidationFlag(oDralanexConfig.APITokenValidateAudience.ToString(), nameof(oDralanexConfig.APITokenValidateAudience));
                ValidateLifetime = ParseTokenValidationFlag(oDralanexConfig.APITokenValidateLifetime.ToString(), nameof(oDralanexConfig.APITokenValidateLifetime));

                oTokenValidationParameters = new TokenValidationParameters();
                oTokenValidationParameters.ValidateIssuer = ValidateIssuer;
                oTokenValidationParameters.ValidIssuer = issuer;
                oTokenValidationParameters.ValidateAudience = ValidateAudience;
                oTokenValidationParameters.ValidAudience = audience;
                oTokenValidationParameters.ValidateLifetime = ValidateLifetime;

                // El validador verifica con la MISMA clave con que se firmó.
                oTokenValidationParameters.IssuerSigningKey = GetValidationKey();

                // Único algoritmo de firma permitido: HS256.
                oTokenValidationParameters.ValidAlgorithms = new[] { SecurityAlgorithms.HmacSha256 };

                // La firma y la expiración son obligatorias.
                oTokenValidationParameters.ValidateIssuerSigningKey = true;
                oTokenValidationParameters.RequireSignedTokens = true;
                // With the five-minute ClockSkew below, a token is still accepted up to five
                // minutes past exp or before nbf, so a 3600-second token is usable for about 65
                // minutes.
                oTokenValidationParameters.RequireExpirationTime = true;

                // Tolerancia de reloj de 5 min.
                oTokenValidationParameters.ClockSkew = TimeSpan.FromMinutes(5);
            }
            catch (Exception ex)
            {
                Functions.ckConfig.TrackLog("CAPTIKA", 1, "Error validating JWt " + ex.Message);
                throw;
            }
            return oTokenValidationParameters;
        }

        /// <summary>
        /// Parser estricto de las flags de validación de token. Un fallo de
        /// parseo cae al valor por default (true).
        /// </summary>
        private static bool ParseTokenValidationFlag(string raw, string paramName)
        {
            // bool.TryParse ignores case and surrounding whitespace, so the "True" or "False" from
            // a bool's ToString parses. Values such as "1" or "yes" do not parse and fall back to
            // true, which keeps that check on.
            if (bool.TryParse(raw, out bool value))
                return value;

            SecurityLog.LogWarn("Jwt.GetValidationParameters",
                paramName + " no interpretable ('" + raw + "'). Se asume true (validar).");
            return true;
        }
    }
}
