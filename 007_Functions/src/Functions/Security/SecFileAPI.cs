/*
 * Stores and reads a generic API credential file in the "API" folder, where the URL, JSON body and
 * header values are kept in protected form and decrypted only on demand through the JsonIgnore
 * getters, HeaderDecrypted and DecryptedHeaders. saveConfig protects clear values with the
 * instance's current keyClass and writes the whole object through SaveAtomic. getObject loads a
 * stored copy, resolves its key class and re-protects every value through the ref overload of
 * ProtectIfNeeded. It writes the file back only when one of those calls reports something to
 * migrate. TestAsync runs two ordered steps: decrypt and validate, then send one HTTP request
 * built from the decrypted values and map its status code to a result.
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
  // Fichero de credenciales de API genérica (carpeta "API").
  [Serializable]
  [SupportedOSPlatform("windows")]
  public class SecFileAPI : ISecFileTestable
  {
    /// <summary>
    /// Folder is the directory name passed to SecFileFunctions and also prefixes each field label
    /// given to Decrypt and ProtectIfNeeded, such as "API.url" or "API.header[Authorization]".
    /// </summary>
    private const string Folder = "API";
    private const SecretOrigin Origin = SecretOrigin.SecFileCbc;

    public String keyClass { get; set; }
    public String url      { get; set; }
    public String json     { get; set; }
    public List<headersBase> headers { get; set; }

    /// <summary>
    /// Neither getter is serialized, and each read calls Decrypt again on the stored value.
    /// </summary>
    [JsonIgnore] public String UrlDecrypted  => Secrets.Decrypt(url,  Origin, Folder + ".url");
    [JsonIgnore] public String JsonDecrypted => Secrets.Decrypt(json, Origin, Folder + ".json");

    // Busca un header por nombre y lo descifra.
    public String HeaderDecrypted(String headerKey)
    {
      // A null header list and a name with no match both yield null; the match ignores case, null
      // entries are skipped through h?.key, and the first matching entry wins.
      if (headers == null) return null;
      foreach (var h in headers)
        if (string.Equals(h?.key, headerKey, StringComparison.OrdinalIgnoreCase))
          return Secrets.Decrypt(h.value, Origin, Folder + ".header[" + h.key + "]");
      return null;
    }

    public void createDirs()
    {
      SecFileFunctions.createDirs(Folder);
    }

    public List<String> getList()
    {
      return SecFileFunctions.getList(Folder);
    }

    /// <summary>
    /// Protection uses the keyClass already on the instance, so an earlier getObject or assignment
    /// decides it; the fields are overwritten before SaveAtomic runs, so the instance holds the new
    /// protected values even if the save fails.
    /// </summary>
    public bool saveConfig(String secFileName, String oUrl,
      List<headersBase> oHeaders, String oJson, ref String ErrMsg)
    {
      var kc = SecFileFunctions.ParseKeyClass(keyClass);
      url     = SecFileFunctions.ProtectIfNeeded(oUrl,  Folder + ".url",  kc);
      json    = SecFileFunctions.ProtectIfNeeded(oJson, Folder + ".json", kc);
      headers = CloneProtected(oHeaders, kc);
      return SecFileFunctions.SaveAtomic(Folder, secFileName, this, ref ErrMsg);
    }

    /// <summary>
    /// New headersBase objects are built rather than changing the caller's list, so the clear
    /// values passed in stay clear; null entries are dropped, and a null list stays null instead of
    /// becoming empty.
    /// </summary>
    private static List<headersBase> CloneProtected(List<headersBase> clearHeaders,
        SecFileKeyClass kc)
    {
      if (clearHeaders == null) return null;
      var stored = new List<headersBase>(clearHeaders.Count);
      for (int i = 0; i < clearHeaders.Count; i++)
      {
        var h = clearHeaders[i];
        if (h == null) continue;
        stored.Add(new headersBase()
        {
          key   = h.key,
          value = SecFileFunctions.ProtectIfNeeded(h.value, Folder + ".header[" + h.key + "]", kc),
        });
      }
      return stored;
    }

    public bool getObject(String secFileName, bool generateLogs = true)
    {
      try
      {
        // The loaded copy is separate from this instance, so the protected fields below are
        // assigned only after every value has been re-protected.
        if (!SecFileFunctions.TryLoadFile<SecFileAPI>(Folder, secFileName, out var stored, generateLogs))
          return false;

        // Clase preferente persistida, con heurística de relleno para ficheros
        // antiguos que no traen marcador.
        keyClass = SecFileFunctions.ResolveKeyClassMarker(stored.keyClass, stored.url, stored.json);
        var kc = SecFileFunctions.ParseKeyClass(keyClass);

        var newUrl    = stored.url;
        var newJson   = stored.json;
        List<headersBase> newHeaders = null;
        if (stored.headers != null)
        {
          // Headers are copied into new objects so the loop below can rewrite their values; null
          // entries are dropped here, so a migration save leaves them out of the file.
          newHeaders = new List<headersBase>(stored.headers.Count);
          foreach (var h in stored.headers)
            if (h != null)
              newHeaders.Add(new headersBase() { key = h.key, value = h.value });
        }

        // Migración DENTRO de getObject. Solo escribe si hubo algo que migrar.
        bool migrate = false;
        // migrate starts false and is passed by reference to each call; the object is saved back
        // only if one of these calls sets it.
        newUrl  = SecFileFunctions.ProtectIfNeeded(newUrl,  ref migrate, Folder + ".url",  kc);
        newJson = SecFileFunctions.ProtectIfNeeded(newJson, ref migrate, Folder + ".json", kc);
        if (newHeaders != null)
          foreach (var h in newHeaders)
            h.value = SecFileFunctions.ProtectIfNeeded(h.value, ref migrate,
              Folder + ".header[" + h.key + "]", kc);

        url     = newUrl;
        json    = newJson;
        headers = newHeaders;

        // A failed write-back is only logged through LogProtectionOutcome, and the load still
        // returns true with the in-memory values.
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
        // Any exception from loading, protection or the save turns into false; it is logged only
        // when generateLogs is true.
        if (generateLogs) SecurityLog.LogException("SecFiles", ex, Folder + "/" + secFileName);
        return false;
      }
    }

    // Todo el descifrado en un sitio, para reutilizarlo en la prueba sin leer el fichero dos veces.
    public Dictionary<string, string> DecryptedHeaders()
    {
      // Keys compare without case, so headers that differ only by case collapse into one entry and
      // the later one wins, unlike HeaderDecrypted, which returns the first; entries with a null
      // or empty key are skipped.
      var d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
      if (headers == null) return d;
      foreach (var h in headers)
        if (h != null && !string.IsNullOrEmpty(h.key))
          d[h.key] = Secrets.Decrypt(h.value, Origin, Folder + ".header[" + h.key + "]");
      return d;
    }

    public bool checkEncriptAll()
    {
      // getObject loads each name that VerifyAll supplies into this same instance and may rewrite
      // that file, so afterwards the instance holds the last file loaded.
      return SecFileFunctions.VerifyAll(Folder, delegate(String name)
      {
        return getObject(name, true);
      });
    }

    public string TestDisplayName => "API genérica";

    public IReadOnlyList<string> DescribeTest() => new[]
    {
      "Descifrar URL, cuerpo y headers",
      (string.IsNullOrWhiteSpace(json) ? "GET" : "POST") + " contra la URL configurada",
      "⚠ Si la API tiene efectos, esta prueba los produce",
    };

    public async Task<SecFileTestResult> TestAsync(SecFileTestContext ctx, CancellationToken ct)
    {
      var t = new SecFileTestBuilder(ctx, TestDisplayName);

      // These locals are filled by the first step and read by the second, so the two steps must
      // keep this order.
      string url = "";
      string body = "";
      var headerValues = new Dictionary<string, string>();

      t.StepSync("Descifrar configuración", delegate
      {
        url = (UrlDecrypted ?? "").Trim();
        body = JsonDecrypted ?? "";
        headerValues = DecryptedHeaders();
        // Every header value goes to t.Redact before either check below can throw.
        foreach (var h in headerValues)
          t.Redact(h.Value);

        // An empty URL and a relative one such as "/v1/status" are both rejected here, before any
        // request is built.
        if (url.Length == 0)
          throw new InvalidOperationException("Falta la URL.");
        if (!Uri.TryCreate(url, UriKind.Absolute, out _))
          throw new InvalidOperationException("La URL no es absoluta.");
      }, ct);

      await t.StepInfo("Llamar a la API", async delegate (CancellationToken c)
      {
        // A body that is empty or only whitespace gives a GET with no content; anything else goes
        // out as a POST with a UTF-8 application/json body.
        bool hasBody = !string.IsNullOrWhiteSpace(body);
        var method = hasBody ? HttpMethod.Post : HttpMethod.Get;

        using (var req = new HttpRequestMessage(method, url))
        {
          if (hasBody)
            req.Content = new StringContent(body, System.Text.Encoding.UTF8, "application/json");

          // Cabeceras inválidas no se traducen en error del conjunto: van como pide el fichero.
          foreach (var h in headerValues)
          {
            // Headers the request collection refuses, such as Content-Type, are retried on the
            // content headers; a GET has no content, so such a header is dropped without any
            // error.
            if (req.Headers.TryAddWithoutValidation(h.Key, h.Value)) continue;
            if (req.Content != null)
              req.Content.Headers.TryAddWithoutValidation(h.Key, h.Value);
          }

          using (var resp = await ctx.Http.SendAsync(req, HttpCompletionOption.ResponseHeadersRead, c)
            .ConfigureAwait(false))
          {
            int code = (int)resp.StatusCode;
            // Any 2xx status is Ok, 401 and 403 fail the step as a rejected credential, and 404 is
            // only a Warning; every other code fails with its number and reason phrase, for
            // example "HTTP 500 Internal Server Error.".
            if (resp.IsSuccessStatusCode) return (SecFileTestSeverity.Ok, "HTTP " + code + ".");
            if (code == (int)System.Net.HttpStatusCode.Unauthorized
             || code == (int)System.Net.HttpStatusCode.Forbidden)
              throw new InvalidOperationException("HTTP " + code + ": la credencial fue rechazada.");
            if (code == (int)System.Net.HttpStatusCode.NotFound)
              return (SecFileTestSeverity.Warning, "HTTP 404: la credencial pasó, pero la URL no existe.");
            throw new InvalidOperationException("HTTP " + code + " " + resp.ReasonPhrase + ".");
          }
        }
      }, ct).ConfigureAwait(false);

      return t.Build();
    }

    [Serializable]
    public class headersBase
    {
      public String key   { get; set; }
      public String value { get; set; }
    }

  }
}
