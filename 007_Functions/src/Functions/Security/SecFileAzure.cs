/*
 * Stores and reads an Azure AD / Microsoft Graph credential file in the "Azure" folder. Tenant,
 * app, client secret, redirect URI, user and password are kept in protected form, and each is
 * decrypted on demand through its JsonIgnore getter. saveConfig protects the incoming values with
 * the instance's keyClass and writes the object through SaveAtomic. getObject loads a stored copy,
 * resolves the key class, re-protects each field and writes the file back only when a migration
 * was reported. TestAsync decrypts and validates the credentials in one step, then requests a
 * Graph token, using client credentials when a secret exists and the password grant otherwise.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Net.Http.Headers;
using Newtonsoft.Json;
using Functions;
using System.Runtime.Versioning;
using App.ConcurrencyDemo;

namespace Functions.Security
{
  // Fichero de credenciales Azure / Microsoft Graph (carpeta "Azure").
  [Serializable]
  [SupportedOSPlatform("windows")]
  public class SecFileAzure : ISecFileTestable
  {
    /// <summary>
    /// Folder names the directory and prefixes every field label passed to Decrypt and
    /// ProtectIfNeeded, such as "Azure.clientSecret".
    /// </summary>
    private const string Folder = "Azure";
    private const SecretOrigin Origin = SecretOrigin.SecFileCbc;

    public String keyClass    { get; set; }
    /// <summary>
    /// method is stored as given: it is never protected, is not passed to ResolveKeyClassMarker and
    /// is not read by TestAsync.
    /// </summary>
    public String method      { get; set; }
    public String tenantId    { get; set; }
    public String appId       { get; set; }
    public String clientSecret{ get; set; }
    public String redirectUri { get; set; }
    public String userID      { get; set; }
    public String userPass    { get; set; }

    // getters sin persistencia
    [JsonIgnore] public String TenantIdDecrypted     => Secrets.Decrypt(tenantId,     Origin, Folder + ".tenantId");
    /// <summary>
    /// Each of these getters calls Decrypt on every read, and none of them is serialized.
    /// </summary>
    [JsonIgnore] public String AppIdDecrypted        => Secrets.Decrypt(appId,        Origin, Folder + ".appId");
    [JsonIgnore] public String ClientSecretDecrypted => Secrets.Decrypt(clientSecret, Origin, Folder + ".clientSecret");
    [JsonIgnore] public String RedirectUriDecrypted  => Secrets.Decrypt(redirectUri,  Origin, Folder + ".redirectUri");
    [JsonIgnore] public String UserIDDecrypted       => Secrets.Decrypt(userID,       Origin, Folder + ".userID");
    [JsonIgnore] public String UserPassDecrypted     => Secrets.Decrypt(userPass,     Origin, Folder + ".userPass");

    public void createDirs()
    {
      SecFileFunctions.createDirs(Folder);
    }

    public List<String> getList()
    {
      return SecFileFunctions.getList(Folder);
    }

    public bool saveConfig(String secFileName, String setMethod,
      String setTenantId, String setAppId, String setClientSecret, String setRedirectUri,
      String setUserID, String setUserPass, ref String ErrMsg)
    {
      // Protection uses the keyClass already on the instance, so an earlier getObject or
      // assignment decides it; all six protected fields are replaced before SaveAtomic runs,
      // whether or not the save succeeds.
      method = setMethod;
      var kc    = SecFileFunctions.ParseKeyClass(keyClass);
      tenantId     = SecFileFunctions.ProtectIfNeeded(setTenantId,     Folder + ".tenantId",     kc);
      appId        = SecFileFunctions.ProtectIfNeeded(setAppId,        Folder + ".appId",        kc);
      clientSecret = SecFileFunctions.ProtectIfNeeded(setClientSecret, Folder + ".clientSecret", kc);
      redirectUri  = SecFileFunctions.ProtectIfNeeded(setRedirectUri,  Folder + ".redirectUri",  kc);
      userID       = SecFileFunctions.ProtectIfNeeded(setUserID,       Folder + ".userID",       kc);
      userPass     = SecFileFunctions.ProtectIfNeeded(setUserPass,     Folder + ".userPass",     kc);
      return SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref ErrMsg);
    }

    public bool getObject(String secFileName, bool generateLogs = true)
    {
      try
      {
        // The loaded copy is separate from this instance, so the fields below are assigned only
        // after every value has been re-protected.
        if (!SecFileFunctions.TryLoadFile<SecFileAzure>(Folder, secFileName, out var stored, generateLogs))
          return false;

        // Clase preferente persistida, con heurística de relleno para ficheros
        // antiguos que no traen marcador.
        keyClass = SecFileFunctions.ResolveKeyClassMarker(stored.keyClass,
          stored.tenantId, stored.appId, stored.clientSecret, stored.redirectUri,
          stored.userID, stored.userPass);
        var kc = SecFileFunctions.ParseKeyClass(keyClass);

        var newMethod       = stored.method;
        var newTenantId     = stored.tenantId;
        var newAppId        = stored.appId;
        var newClientSecret = stored.clientSecret;
        var newRedirectUri  = stored.redirectUri;
        var newUserID       = stored.userID;
        var newUserPass     = stored.userPass;

        // Migración DENTRO de getObject. Solo escribe si hubo algo que migrar.
        bool migrate = false;
        // migrate starts false and each call receives it by reference; the object is saved back
        // only if one of the six calls sets it.
        newTenantId     = SecFileFunctions.ProtectIfNeeded(newTenantId,     ref migrate, Folder + ".tenantId",     kc);
        newAppId        = SecFileFunctions.ProtectIfNeeded(newAppId,        ref migrate, Folder + ".appId",        kc);
        newClientSecret = SecFileFunctions.ProtectIfNeeded(newClientSecret, ref migrate, Folder + ".clientSecret", kc);
        newRedirectUri  = SecFileFunctions.ProtectIfNeeded(newRedirectUri,  ref migrate, Folder + ".redirectUri",  kc);
        newUserID       = SecFileFunctions.ProtectIfNeeded(newUserID,       ref migrate, Folder + ".userID",       kc);
        newUserPass     = SecFileFunctions.ProtectIfNeeded(newUserPass,     ref migrate, Folder + ".userPass",     kc);

        // method is copied unchanged, while the other six fields take their re-protected values.
        method       = newMethod;
        tenantId     = newTenantId;
        appId        = newAppId;
        clientSecret = newClientSecret;
        redirectUri  = newRedirectUri;
        userID       = newUserID;
        userPass     = newUserPass;

        // A failed write-back is only logged through LogProtectionOutcome, and the method still
        // returns true.
        if (migrate)
        {
          String errMsg = "";
          bool saved = SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref errMsg);
          SecFileFunctions.LogProtectionOutcome(Folder, secFileName, saved, errMsg, null);
        }

        return true;
      }
      catch (Exception ex)
      {
        // Any exception becomes false; it is logged only when generateLogs is true.
        if (generateLogs) SecurityLog.LogException("SecFiles", ex, Folder + "/" + secFileName);
        return false;
      }
    }

    /// <summary>
    /// getObject loads each name that VerifyAll supplies into this same instance and may rewrite
    /// that file, so afterwards the instance holds the last file loaded.
    /// </summary>
    public bool checkEncriptAll()
    {
      return SecFileFunctions.VerifyAll(Folder, delegate(String name)
      {
        return getObject(name, true);
      });
    }

    public string TestDisplayName => "Azure AD";

    public IReadOnlyList<string> DescribeTest() => new[]
    {
      "Descifrar tenant, app y secreto",
      "Pedir un token a login.microsoftonline.com",
    };

    public async Task<SecFileTestResult> TestAsync(SecFileTestContext ctx, CancellationToken ct)
    {
      var t = new SecFileTestBuilder(ctx, TestDisplayName);
      // These locals are written by the first step and read by the second, so the two steps must
      // run in this order.
      string tenant = "", app = "", secret = "", user = "", pass = "";
      bool useClientCredentials = false;

      t.StepSync("Descifrar credenciales", delegate
      {
        // Tenant and app ID are trimmed, but secret, user and password are used exactly as
        // decrypted, and null values become empty strings.
        tenant = (TenantIdDecrypted ?? "").Trim();
        app    = (AppIdDecrypted ?? "").Trim();
        secret = ClientSecretDecrypted ?? "";
        user   = UserIDDecrypted ?? "";
        pass   = UserPassDecrypted ?? "";
        // Secret, user and password go to t.Redact before either check below can throw.
        t.Redact(secret, user, pass);

        if (tenant.Length == 0 || app.Length == 0)
          throw new InvalidOperationException("Faltan Tenant ID o App ID.");

        // Con secreto es application; sin él, ro­pc con usuario y contraseña.
        useClientCredentials = secret.Length > 0;
        // With a non-empty secret, user and password are not needed; without one, both must be
        // non-empty, or the step fails before any request is sent.
        if (!useClientCredentials && (user.Length == 0 || pass.Length == 0))
          throw new InvalidOperationException("Sin client secret hacen falta usuario y contraseña.");
      }, ct);

      // No mira `method`: la app decide con qué flujo se conecta de verdad.
      await t.StepInfo("Pedir token", async delegate (CancellationToken c)
      {
        // client_id is always sent; the grant fields added below depend on the flag set in the
        // first step, and both branches ask for the Graph .default scope.
        var form = new Dictionary<string, string>
        {
          ["client_id"] = app,
        };
        if (useClientCredentials)
        {
          form["grant_type"]    = "client_credentials";
          form["client_secret"] = secret;
          form["scope"]         = "https://graph.microsoft.com/.default";
        }
        else
        {
          form["grant_type"] = "password";
          form["username"]   = user;
          form["password"]   = pass;
          form["scope"]      = "https://graph.microsoft.com/.default";
        }

        // The tenant is escaped before it goes into the token endpoint path, so a value containing
        // a slash or a space cannot alter that path.
        string url = "https://login.microsoftonline.com/" + Uri.EscapeDataString(tenant)
                   + "/oauth2/v2.0/token";
        using (var req = new HttpRequestMessage(HttpMethod.Post, url))
        {
          // FormUrlEncodedContent sends the dictionary as an application/x-www-form-urlencoded
          // body.
          req.Content = new FormUrlEncodedContent(form);
          using (var resp = await ctx.Http.SendAsync(req, HttpCompletionOption.ResponseHeadersRead, c)
            .ConfigureAwait(false))
          {
            // The body is read only on failure; a successful token response is disposed unread, so
            // the token itself never reaches the result.
            if (!resp.IsSuccessStatusCode)
            {
              string body = await resp.Content.ReadAsStringAsync(c).ConfigureAwait(false);
              // The error body is cut to its first 300 characters: a 1,000-character body keeps
              // characters 0 to 299, and a 120-character body is kept whole.
              string preview = body.Length > 300 ? body.Substring(0, 300) : body;
              // El cuerpo trae AADSTS…, que es lo que distingue MFA de contraseña mala.
              throw new InvalidOperationException("HTTP " + (int)resp.StatusCode + ". " + preview);
            }
          }
        }
        // A successful client-credentials request is Ok, while a successful password-grant request
        // is reported only as a Warning.
        return useClientCredentials
          ? (SecFileTestSeverity.Ok, "Token emitido por client credentials.")
          : (SecFileTestSeverity.Warning, "Token emitido por ROPC (grant_type=password). No funciona con MFA y Microsoft lo está deprecando.");
      }, ct).ConfigureAwait(false);

      return t.Build();
    }
  }
}
