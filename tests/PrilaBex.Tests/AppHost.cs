/*
 * Starts the built PrilaBex app as a child process for HTTP tests. The constructor finds the
 * repository by walking up to build.sh and copies out/PrilaBex into a fresh temp folder. It then
 * writes a Dralanex.cfg with a root folder, a free loopback port, one user and two API clients,
 * and polls api/v1/status until the app answers. Login, Token, Send and Json wrap HttpClient calls
 * as blocking calls for the tests. Dispose kills the process tree and deletes the temp folder.
 * ApiApp fixes docs mode and login limit and is shared through the "app" collection, so those
 * tests talk to one running process.
 */
using System.Diagnostics;
using System.Net;
using System.Net.Http.Json;
using System.Net.Sockets;
using System.Text.Json;

namespace PrilaBex.Tests;

/// <summary>
/// The real app as a user starts it: a copy of out/PrilaBex with its own Dralanex.cfg (root folder,
/// HTTP on a free loopback port, no HTTPS), run with `dotnet PrilaBex.dll`.
/// </summary>
public class AppHost : IDisposable
{
    /// <summary>
    /// These plain values are what tests send; the config below stores only their hashes.
    /// </summary>
    public const string User = "alice", UserPass = "alice-pass-1", Client = "svc-test", ClientSecret = "svc-secret-1";
    public readonly string Dir, Root, ApiToken;
    public readonly HttpClient Http;
    private readonly Process _app;

    public AppHost(string docsMode, int loginsPerMinute)
    {
        string repo = AppContext.BaseDirectory;
        while (!File.Exists(Path.Combine(repo, "build.sh"))) repo = Path.GetDirectoryName(repo.TrimEnd('/'))!;
        Dir = Directory.CreateTempSubdirectory("prilabex-").FullName;
        string app = Path.Combine(Dir, "app");
        // Copies every file with its relative layout, so each host runs its own app folder and its
        // own Dralanex.cfg.
        foreach (string f in Directory.GetFiles(Path.Combine(repo, "out", "PrilaBex"), "*", SearchOption.AllDirectories))
        {
            string to = Path.Combine(app, Path.GetRelativePath(Path.Combine(repo, "out", "PrilaBex"), f));
            Directory.CreateDirectory(Path.GetDirectoryName(to)!);
            File.Copy(f, to);
        }
        // Root ends in "/" because the paths below are built by plain concatenation.
        Root = Path.Combine(Dir, "root") + "/";
        Directory.CreateDirectory(Root + "Batches");
        // Two worksets exist but the user is given only WS1, which lets tests check refused access
        // to WS2.
        File.WriteAllText(Root + "Batches/WS1.xml", "<Workset />");
        File.WriteAllText(Root + "Batches/WS2.xml", "<Workset />");

        int port;
        // Binding port 0 makes the OS pick a free loopback port; the listener is disposed so the
        // app can bind it.
        using (var l = new TcpListener(IPAddress.Loopback, 0)) { l.Start(); port = ((IPEndPoint)l.LocalEndpoint).Port; }
        // API clients: one by id/secret (PasswordHasher form, as typed in the config) and one by token (ApiKeyHasher).
        ApiToken = Functions.Security.ApiKeyHasher.NewToken();
        // APIPortHttps 0 leaves HTTPS off; docs mode and the login limit come from the constructor
        // arguments.
        File.WriteAllText(Path.Combine(app, "Dralanex.cfg"), $"""
            <?xml version="1.0" encoding="utf-8"?>
            <ThDralanexConfig>
              <GeneralWorkingPath>{Root}</GeneralWorkingPath>
              <APIPortHttp>{port}</APIPortHttp>
              <APIPortHttps>0</APIPortHttps>
              <APIDocsMode>{docsMode}</APIDocsMode>
              <APILoginRateLimitPerMinute>{loginsPerMinute}</APILoginRateLimitPerMinute>
              <AuthenticationMode>Internal</AuthenticationMode>
              <AuthenticationDralanexUsers>
                <ThDralanexUser><UserID>{User}</UserID><UserPass>{Functions.Security.PasswordHasher.Hash(UserPass)}</UserPass><UserName>Alice</UserName><UserWorksets>WS1</UserWorksets></ThDralanexUser>
              </AuthenticationDralanexUsers>
              <APIClients>
                <ThApiClient><ClientId>{Client}</ClientId><ClientSecret>{Functions.Security.PasswordHasher.Hash(ClientSecret)}</ClientSecret><Enabled>true</Enabled><Worksets>WS1</Worksets></ThApiClient>
                <ThApiClient><ClientId>svc-token</ClientId><ClientSecret>{Functions.Security.ApiKeyHasher.Hash(ApiToken)}</ClientSecret><Enabled>true</Enabled></ThApiClient>
              </APIClients>
            </ThDralanexConfig>
            """);

        var psi = new ProcessStartInfo("dotnet", "PrilaBex.dll") { WorkingDirectory = app, RedirectStandardOutput = true, RedirectStandardError = true };
        // The master-key file lives in the temp folder, so each host has its own and Dispose
        // deletes it with the rest.
        psi.Environment["DRALANEX_MASTERKEY_PATH"] = Path.Combine(Dir, "master.dpapi");
        psi.Environment["ASPNETCORE_ENVIRONMENT"] = "Production";
        _app = Process.Start(psi)!;
        // Both redirected streams are read and discarded, so the child never blocks on a full
        // output pipe.
        _app.OutputDataReceived += (_, _) => { };
        _app.ErrorDataReceived += (_, _) => { };
        _app.BeginOutputReadLine();
        _app.BeginErrorReadLine();
        Http = new HttpClient { BaseAddress = new Uri($"http://127.0.0.1:{port}/"), Timeout = TimeSpan.FromSeconds(60) };
        // Polls every 300 ms for up to 90 seconds, and any HTTP response counts as ready.
        // Connection errors are swallowed only before the deadline, after which the last one
        // propagates. An exited process stops the wait at once with its exit code.
        for (var until = DateTime.UtcNow.AddSeconds(90); ; Thread.Sleep(300))
        {
            if (_app.HasExited) throw new InvalidOperationException("PrilaBex exited with code " + _app.ExitCode);
            try { Http.GetAsync("api/v1/status").GetAwaiter().GetResult(); break; }
            catch (HttpRequestException) when (DateTime.UtcNow < until) { }
        }
    }

    /// <summary>
    /// The route parameter lets tests send the same credentials to the legacy token route.
    /// </summary>
    public HttpResponseMessage Login(string user, string pass, string route = "api/v1/auth/token") =>
        Http.PostAsJsonAsync(route, new { UserName = user, UserPass = pass }).GetAwaiter().GetResult();

    /// <summary>
    /// Fails the test unless login returns 200, then returns the "token" property of the JSON body.
    /// </summary>
    public string Token(string user = User, string pass = UserPass)
    {
        var r = Login(user, pass);
        Assert.Equal(HttpStatusCode.OK, r.StatusCode);
        return Json(r).GetProperty("token").GetString()!;
    }

    public HttpResponseMessage Send(HttpMethod m, string route, string? token, object? body = null)
    {
        // A null body sends no content and a null token sends no Authorization header, for
        // anonymous calls.
        var req = new HttpRequestMessage(m, route) { Content = body == null ? null : JsonContent.Create(body) };
        if (token != null) req.Headers.Authorization = new("Bearer", token);
        return Http.SendAsync(req).GetAwaiter().GetResult();
    }

    public static JsonElement Json(HttpResponseMessage r) => JsonDocument.Parse(r.Content.ReadAsStringAsync().GetAwaiter().GetResult()).RootElement;

    public void Dispose()
    {
        Http.Dispose();
        // Kill(true) stops the whole process tree, then waits up to 10 seconds for it to exit.
        if (!_app.HasExited) { _app.Kill(true); _app.WaitForExit(10000); }
        _app.Dispose();
        // A failed delete is ignored so cleanup cannot fail a test.
        try { Directory.Delete(Dir, true); } catch (IOException) { }
    }
}

/// <summary>The app most tests share: docs public, login limit out of the way.</summary>
public sealed class ApiApp() : AppHost("Anonymous", 100);

[CollectionDefinition("app")]
public sealed class AppCollection : ICollectionFixture<ApiApp> { }
