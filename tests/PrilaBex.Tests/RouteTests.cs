/*
 * Drives the running app's HTTP routes end to end through the shared ApiApp host. It covers
 * authentication for the configured user and both API clients, and job creation and lookup on the
 * v1 and legacy routes. It also covers workset lists limited to the token's worksets, the
 * anonymous status routes, and the docs and Razor pages. OtherModesTests starts its own AppHost
 * per test, because docs mode and login limit are fixed in Dralanex.cfg when the app starts.
 */
using System.Net;

namespace PrilaBex.Tests;

[Collection("app")]
public class RouteTests(ApiApp app)
{
    [Fact]
    public void Auth_TokenForUserAndApiClient_MeAndLegacyRoutes()
    {
        // A wrong password and a missing token both give 401.
        Assert.Equal(HttpStatusCode.Unauthorized, app.Login(AppHost.User, "wrong").StatusCode);
        Assert.Equal(HttpStatusCode.Unauthorized, app.Send(HttpMethod.Get, "api/v1/auth/me", null).StatusCode);

        var me = AppHost.Json(app.Send(HttpMethod.Get, "api/v1/auth/me", app.Token()));
        Assert.Equal(AppHost.User, me.GetProperty("userName").GetString());
        // The user's config grants only WS1, and me reports exactly that list.
        Assert.Equal("WS1", Assert.Single(me.GetProperty("worksets").EnumerateArray()).GetString());

        // An API client by id/secret gets a JWT; by its ckapi_ token it is let in directly.
        var client = AppHost.Json(app.Send(HttpMethod.Get, "api/Security/TestToken", app.Token(AppHost.Client, AppHost.ClientSecret)));
        Assert.Equal(AppHost.Client, client.GetProperty("userName").GetString());
        Assert.False(client.GetProperty("isAdmin").GetBoolean());
        var byToken = AppHost.Json(app.Send(HttpMethod.Get, "api/v1/auth/me", app.ApiToken));
        // The token client has no Worksets element in the config and reports allWorksets true.
        Assert.True(byToken.GetProperty("allWorksets").GetBoolean());
        // A token with the ckapi_ prefix that matches no stored hash is refused.
        Assert.Equal(HttpStatusCode.Unauthorized, app.Send(HttpMethod.Get, "api/v1/auth/me", "ckapi_not-a-real-token").StatusCode);
        // The legacy GetToken route refuses a wrong client secret as well.
        Assert.Equal(HttpStatusCode.Unauthorized, app.Login(AppHost.Client, "wrong", "api/Security/GetToken").StatusCode);
    }

    [Fact]
    public void Jobs_CreateQueuesTheFile_StatusAndDocumentsAnswerWhileQueued()
    {
        string token = app.Token();
        var body = new { Workset = "WS1", Extension = ".png", FileBase64 = Convert.ToBase64String("hello"u8.ToArray()) };
        // `with` copies the anonymous body with only Workset changed; WS2 is not among the user's
        // worksets, so 403.
        Assert.Equal(HttpStatusCode.Forbidden, app.Send(HttpMethod.Post, "api/v1/jobs", token, body with { Workset = "WS2" }).StatusCode);

        var created = app.Send(HttpMethod.Post, "api/v1/jobs", token, body);
        // Creation answers 202 with a Location header pointing at the new job's status route.
        Assert.Equal(HttpStatusCode.Accepted, created.StatusCode);
        string id = AppHost.Json(created).GetProperty("jobId").GetString()!;
        Assert.Equal("/api/v1/jobs/" + id, created.Headers.Location!.OriginalString);

        var status = AppHost.Json(app.Send(HttpMethod.Get, "api/v1/jobs/" + id, token));
        // Either state is accepted, since the job may already have been picked up by the time the
        // status is read.
        Assert.Contains(status.GetProperty("state").GetString(), new[] { "queued", "processing" });
        // Documents of an unfinished job give 409, while an unknown job id gives 404.
        Assert.Equal(HttpStatusCode.Conflict, app.Send(HttpMethod.Get, $"api/v1/jobs/{id}/documents", token).StatusCode);
        Assert.Equal(HttpStatusCode.NotFound, app.Send(HttpMethod.Get, "api/v1/jobs/WS1_" + Guid.NewGuid(), token).StatusCode);

        // Legacy routes over the same queue.
        var started = app.Send(HttpMethod.Post, "api/JobStart", token, body);
        Assert.Equal(HttpStatusCode.OK, started.StatusCode);
        // The legacy response names the id jobID, where the v1 route uses jobId.
        string legacyId = AppHost.Json(started).GetProperty("jobID").GetString()!;
        Assert.Equal(HttpStatusCode.Accepted, app.Send(HttpMethod.Post, "api/JobGet", token, new { JobID = legacyId }).StatusCode);
        Assert.Equal(HttpStatusCode.Accepted, app.Send(HttpMethod.Post, "api/JobGetSync", token, new { JobID = legacyId }).StatusCode);
        // With a TimeOut of 1 the synchronous start answers 202 when the job has not finished in
        // time.
        Assert.Equal(HttpStatusCode.Accepted, app.Send(HttpMethod.Post, "api/JobStartSync", token, new { body.Workset, body.Extension, body.FileBase64, TimeOut = 1 }).StatusCode);
    }

    [Fact]
    public void Worksets_ListAndDetailFollowTheTokensWorksets()
    {
        string token = app.Token();
        var list = AppHost.Json(app.Send(HttpMethod.Get, "api/v1/worksets", token));
        Assert.Equal("WS1", Assert.Single(list.EnumerateArray()).GetProperty("name").GetString());
        // Listing WS1 creates its folder under Batches.
        Assert.True(Directory.Exists(app.Root + "Batches/WS1"));   // the listed workset's folder, made by the list
        Assert.Equal(HttpStatusCode.OK, app.Send(HttpMethod.Get, "api/v1/worksets/WS1", token).StatusCode);
        Assert.Equal(HttpStatusCode.NotFound, app.Send(HttpMethod.Get, "api/v1/worksets/WS2", token).StatusCode);
        // The legacy list is a plain JSON array of names, filtered the same way.
        Assert.Equal(new[] { "WS1" }, AppHost.Json(app.Send(HttpMethod.Get, "api/WorksetGetList", token)).EnumerateArray().Select(e => e.GetString()));
    }

    [Fact]
    public void Status_AnonymousSeesStateWithoutVersion_LegacyGetStateSaysOkOrNok()
    {
        var r = app.Send(HttpMethod.Get, "api/v1/status", null);
        var status = AppHost.Json(r);
        // The status code follows the state, 200 for healthy and 503 otherwise, so the test holds
        // in either state.
        Assert.Equal(status.GetProperty("state").GetString() == "healthy" ? HttpStatusCode.OK : HttpStatusCode.ServiceUnavailable, r.StatusCode);
        // An anonymous caller gets version as JSON null.
        Assert.Equal(System.Text.Json.JsonValueKind.Null, status.GetProperty("version").ValueKind);

        var legacy = app.Send(HttpMethod.Get, "api/GetState", null);
        // The legacy route returns a JSON string, "OK" exactly when the v1 status answered 200.
        Assert.Equal(r.StatusCode == HttpStatusCode.OK ? "\"OK\"" : "\"NOK\"", legacy.Content.ReadAsStringAsync().Result);
    }

    [Fact]
    public void DocsAnonymous_AndRazorPages()
    {
        // ApiApp runs with docs mode Anonymous, so the spec is readable without a token.
        var spec = AppHost.Json(app.Send(HttpMethod.Get, "openapi/v1.json", null));
        Assert.Equal("Captika API", spec.GetProperty("info").GetProperty("title").GetString());
        Assert.True(spec.GetProperty("paths").TryGetProperty("/api/v1/auth/token", out _));
        Assert.Equal(HttpStatusCode.OK, app.Send(HttpMethod.Get, "scalar", null).StatusCode);
        Assert.Contains("PrilaBex", app.Http.GetStringAsync("").Result);
        Assert.Contains("Error", app.Http.GetStringAsync("Error").Result);
    }
}

public class OtherModesTests
{
    [Fact]
    public void DocsAuthenticated_NeedsAToken_AndLoginIsRateLimited()
    {
        // With 2 logins per minute: Token() at 420 succeeds, the wrong password at 421 is the
        // second attempt, and the next two logins get 429. The last one shows the legacy route
        // shares the same limit.
        using var app = new AppHost("Authenticated", 2);
        Assert.Equal(HttpStatusCode.Unauthorized, app.Send(HttpMethod.Get, "openapi/v1.json", null).StatusCode);
        Assert.Equal(HttpStatusCode.OK, app.Send(HttpMethod.Get, "openapi/v1.json", app.Token()).StatusCode);
        Assert.Equal(HttpStatusCode.Unauthorized, app.Login(AppHost.User, "wrong").StatusCode);
        Assert.Equal(HttpStatusCode.TooManyRequests, app.Login(AppHost.User, AppHost.UserPass).StatusCode);
        Assert.Equal(HttpStatusCode.TooManyRequests, app.Login(AppHost.User, AppHost.UserPass, "api/Security/GetToken").StatusCode);
    }

    [Fact]
    public void DocsOff_SpecAndUiAreAbsent()
    {
        using var app = new AppHost("Off", 10);
        string token = app.Token();
        // With docs Off, spec and UI are 404 even for an authenticated caller.
        Assert.Equal(HttpStatusCode.NotFound, app.Send(HttpMethod.Get, "openapi/v1.json", token).StatusCode);
        Assert.Equal(HttpStatusCode.NotFound, app.Send(HttpMethod.Get, "scalar", token).StatusCode);
    }
}
