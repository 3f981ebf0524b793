/*
 * Integration tests that start the portal against a fake controller service and check, over real
 * HTTP on loopback, its access gate, session, help links, theme overrides, impersonation, API
 * proxy and page routing. A test sets entries in _answers, then calls Portal, which builds a
 * factory whose named HttpClient sends through FakeController. FakeController passes every
 * outgoing request to AnswerAsync, which records it in _sent and answers from _answers by path.
 * Assertions then read the portal's response and, through Sent, what it forwarded. The constructor
 * points the key-file variable into the test's own temporary root, and Dispose clears it again.
 */
using System.Net;
using System.Net.Http.Json;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Hosting.Server;
using Microsoft.AspNetCore.Hosting.Server.Features;
using Microsoft.AspNetCore.Mvc.Testing;
using Microsoft.AspNetCore.TestHost;
using Microsoft.Extensions.DependencyInjection;

namespace Portal.Tests;

/// <summary>
/// Runs the portal in Development through WebApplicationFactory, on Kestrel at a loopback port (the
/// Negotiate handler needs a real server), with a temporary content root (so
/// App_Data/themes.json lands there) and the shipped wwwroot. The controller service is answered by
/// the test through the primary handler of the named HttpClient. All cases stay in this one class so
/// they run one at a time: the signing key file is named by a process-wide environment variable.
/// </summary>
public sealed class PortalTests : IDisposable
{
    /// <summary>
    /// The development user set in Portal; tests expect it as the session user and as
    /// X-Current-User and X-Actual-User on forwarded calls.
    /// </summary>
    private const string Alice = @"DEV\alice";
    /// <summary>
    /// The constructor sets this to portal-auth.key under _root, and the signing tests write a
    /// base64 key to that path.
    /// </summary>
    private const string KeyFileVariable = "REQUESTMANAGER_PORTAL_AUTH_KEY_FILE";
    // The portal's own folder, as Mvc.Testing records it beside the test assembly.
    private static readonly string WebRoot = Path.Combine(JsonSerializer.Deserialize<Dictionary<string, string>>(
        File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "MvcTestingAppManifest.json")))!.Values.Single(), "wwwroot");

    /// <summary>
    /// xUnit builds a new instance for each test case, so each case gets its own empty root. An
    /// absent themes.json or key file therefore means this case wrote none.
    /// </summary>
    private readonly string _root = Directory.CreateTempSubdirectory("portal-tests-").FullName;
    /// <summary>
    /// The server's threads write here, so AnswerAsync and Sent take a lock on it. Length is
    /// Content-Length as the fake saw it before reading the body.
    /// </summary>
    private readonly List<(HttpRequestMessage Message, string? Body, long? Length)> _sent = [];
    /// <summary>
    /// Default answers keyed by absolute path: access granted, not a demo, "F" for both
    /// permissions, and two users, one with Disabled as the string "true". Values are object
    /// because an entry may also be an Exception to throw or a TimeSpan to wait.
    /// </summary>
    private readonly Dictionary<string, object> _answers = new()
    {
        ["/administration/access/status"] = """{"authorized":true}""",
        ["/administration/version/status"] = """{"isDemo":false}""",
        ["/administration/user/permissions"] = """{"AdminSettings":"F","Impersonation":"F"}""",
        ["/administration/users"] = """[{"Username":"DEV\\bob","Disabled":false},{"Username":"carol","Disabled":"true"}]"""
    };
    /// <summary>
    /// Holds the factory from the latest Portal call so Dispose can stop it.
    /// </summary>
    private WebApplicationFactory<Program>? _factory;

    /// <summary>
    /// Until a signing test writes the file, the path names a file that does not exist.
    /// </summary>
    public PortalTests() => Environment.SetEnvironmentVariable(KeyFileVariable, Path.Combine(_root, "portal-auth.key"));

    public void Dispose()
    {
        // The server is stopped before the variable is cleared and the root, with its themes and
        // key files, is deleted.
        _factory?.Dispose();
        Environment.SetEnvironmentVariable(KeyFileVariable, null);
        Directory.Delete(_root, true);
    }

    /// <summary>
    /// Only a JSON boolean true grants access. The string "true" redirects a page to
    /// /Unauthorized.htm, the number 1 gives 403 on an app endpoint, and an array gives 503. A
    /// missing answer (the fake's 404) gives 503, yet /Unauthorized.htm is still served.
    /// </summary>
    [Theory]
    [InlineData("""{"authorized":true}""", "/InitPage.htm", HttpStatusCode.OK, null)]
    [InlineData("""{"authorized":"true"}""", "/default.htm", HttpStatusCode.Redirect, "/Unauthorized.htm")]
    [InlineData("""{"authorized":1}""", "/app/themes", HttpStatusCode.Forbidden, null)]
    [InlineData("""[true]""", "/InitPage.htm", HttpStatusCode.ServiceUnavailable, null)]
    [InlineData(null, "/app/themes", HttpStatusCode.ServiceUnavailable, null)]
    [InlineData(null, "/Unauthorized.htm", HttpStatusCode.OK, null)]
    public async Task P1_GateGrantsOnlyAJsonTrueFromTheController(string? access, string path, HttpStatusCode expected, string? location)
    {
        // Null removes the path, so the fake answers 404.
        Answer("/administration/access/status", access);

        var response = await Portal().GetAsync(path);

        Assert.Equal(expected, response.StatusCode);
        // Location is null when there is no redirect; OriginalString keeps the relative form.
        Assert.Equal(location, response.Headers.Location?.OriginalString);
        // Every controller call, including the access check, carries the development user.
        Assert.All(_sent, sent => Assert.Equal(Alice, sent.Message.Headers.GetValues("X-Current-User").Single()));
    }

    [Fact]
    public async Task P2_SessionNamesTheDevelopmentUserWithoutAskingForAccess()
    {
        // With no answers, any controller call would get 404. The empty _sent below shows the
        // session endpoint made no such call.
        _answers.Clear();

        var session = await Portal().GetFromJsonAsync<JsonElement>("/app/session");

        Assert.Equal(Alice, session.GetProperty("userName").GetString());
        Assert.Equal(Alice, session.GetProperty("actualUserName").GetString());
        Assert.False(session.GetProperty("isImpersonating").GetBoolean());
        Assert.Empty(_sent);
    }

    /// <summary>
    /// http and https are both accepted; a non-http scheme or an empty URL makes the endpoint
    /// answer 503.
    /// </summary>
    [Theory]
    [InlineData("https://help.test/fr", "http://help.test/en", HttpStatusCode.OK)]
    [InlineData("https://help.test/fr", "ftp://help.test/en", HttpStatusCode.ServiceUnavailable)]
    [InlineData("", "https://help.test/en", HttpStatusCode.ServiceUnavailable)]
    public async Task P3_HelpLinksNeedTwoAbsoluteHttpUrls(string french, string english, HttpStatusCode expected)
    {
        var response = await Portal(("HelpCenter:FrenchUrl", french), ("HelpCenter:EnglishUrl", english)).GetAsync("/app/help-links");

        Assert.Equal(expected, response.StatusCode);
        // On success both URLs come back unchanged under camel-cased names.
        if (expected == HttpStatusCode.OK)
            Assert.Equal("""{"frenchUrl":"https://help.test/fr","englishUrl":"http://help.test/en"}""", await response.Content.ReadAsStringAsync());
    }

    [Fact]
    public async Task P4_ThemeOverridesAreStoredServedAsCssAndReset()
    {
        // One client for the whole case, so later reads hit the server that stored the override.
        var portal = Portal();

        // The value " #A1B2C3 " is expected to be stored trimmed and lower-cased as "#a1b2c3".
        var put = await portal.SendAsync(Request(HttpMethod.Put, "/app/themes/dark", "themes", """{"colors":{"--color-primary":" #A1B2C3 "}}"""));

        Assert.Equal(HttpStatusCode.OK, put.StatusCode);
        Assert.Contains("#a1b2c3", File.ReadAllText(Path.Combine(_root, "App_Data", "themes.json")));
        // The CSS form is a data-theme selector with one four-space-indented declaration per line
        // and \n line endings.
        Assert.Contains("html[data-theme=\"dark\"] {\n    --color-primary: #a1b2c3;\n}", await portal.GetStringAsync("/app/theme-overrides.css"));
        var themes = await portal.GetFromJsonAsync<JsonElement>("/app/themes");
        Assert.Equal("#a1b2c3", themes.GetProperty("themes").GetProperty("dark").GetProperty("--color-primary").GetString());

        // Deleting needs the same action header; afterwards the themes object is empty.
        var delete = await portal.SendAsync(Request(HttpMethod.Delete, "/app/themes/dark", "themes"));

        Assert.Equal(HttpStatusCode.OK, delete.StatusCode);
        Assert.Equal("""{"themes":{}}""", await portal.GetStringAsync("/app/themes"));
    }

    /// <summary>
    /// Demo mode, an action header of the wrong case or none, and permission "R" all give 403.
    /// Lowercase "f" is accepted, so the permission check ignores case. An unknown theme, a non-hex
    /// colour, an unknown variable or no colours at all give 400.
    /// </summary>
    [Theory]
    [InlineData(true, "F", "themes", "dark", """{"--color-primary":"#112233"}""", HttpStatusCode.Forbidden)]
    [InlineData(false, "F", "Themes", "dark", """{"--color-primary":"#112233"}""", HttpStatusCode.Forbidden)]
    [InlineData(false, "F", null, "dark", """{"--color-primary":"#112233"}""", HttpStatusCode.Forbidden)]
    [InlineData(false, "R", "themes", "dark", """{"--color-primary":"#112233"}""", HttpStatusCode.Forbidden)]
    [InlineData(false, "f", "themes", "dark", """{"--color-primary":"#112233"}""", HttpStatusCode.OK)]
    [InlineData(false, "F", "themes", "neon", """{"--color-primary":"#112233"}""", HttpStatusCode.BadRequest)]
    [InlineData(false, "F", "themes", "dark", """{"--color-primary":"red"}""", HttpStatusCode.BadRequest)]
    [InlineData(false, "F", "themes", "dark", """{"--color-script":"#112233"}""", HttpStatusCode.BadRequest)]
    [InlineData(false, "F", "themes", "dark", """{}""", HttpStatusCode.BadRequest)]
    public async Task P4_ThemeChangesNeedNoDemoTheExactActionAndAdminSettings(bool demo, string permission, string? action, string theme, string colors, HttpStatusCode expected)
    {
        // $$ raw strings keep single braces literal; only {{ }} interpolates.
        Answer("/administration/version/status", $$"""{"isDemo":{{(demo ? "true" : "false")}}}""");
        // This permissions answer carries only AdminSettings.
        Answer("/administration/user/permissions", $$"""{"AdminSettings":"{{permission}}"}""");

        var response = await Portal().SendAsync(Request(HttpMethod.Put, "/app/themes/" + theme, action, $$"""{"colors":{{colors}}}"""));

        Assert.Equal(expected, response.StatusCode);
        // themes.json exists only after an accepted change; a rejected request writes nothing.
        Assert.Equal(expected == HttpStatusCode.OK, File.Exists(Path.Combine(_root, "App_Data", "themes.json")));
    }

    [Fact]
    public async Task P5_ImpersonationChangesTheEffectiveUserUntilCleared()
    {
        // Answers the proxied /api/requests call made below.
        _answers["/requests"] = "[]";
        var portal = Portal();

        // Disabled given as the string "true" comes back as a JSON boolean, with camel-cased
        // names.
        Assert.Equal("""[{"userName":"carol","disabled":true},{"userName":"DEV\\bob","disabled":false}]""",
            await portal.GetStringAsync("/app/impersonation/users"));
        // "bob" without a domain resolves to DEV\bob, as the session check below shows.
        var start = await portal.SendAsync(Request(HttpMethod.Post, "/app/impersonation", "impersonation", """{"userName":"bob"}"""));
        Assert.Equal(HttpStatusCode.OK, start.StatusCode);
        var session = await portal.GetFromJsonAsync<JsonElement>("/app/session");
        Assert.Equal(@"DEV\bob", session.GetProperty("userName").GetString());
        Assert.Equal(Alice, session.GetProperty("actualUserName").GetString());
        Assert.True(session.GetProperty("isImpersonating").GetBoolean());

        // The proxy names the impersonated user as current and the signed-in user as actual.
        await portal.GetAsync("/api/requests");
        var proxied = Sent("/requests").Single().Message;
        Assert.Equal(@"DEV\bob", proxied.Headers.GetValues("X-Current-User").Single());
        Assert.Equal(Alice, proxied.Headers.GetValues("X-Actual-User").Single());

        // Stopping needs the same action header.
        var stop = await portal.SendAsync(Request(HttpMethod.Delete, "/app/impersonation", "impersonation"));
        Assert.Equal(HttpStatusCode.OK, stop.StatusCode);
        Assert.False((await portal.GetFromJsonAsync<JsonElement>("/app/session")).GetProperty("isImpersonating").GetBoolean());
    }

    /// <summary>
    /// A disabled user gives 400, an unknown one 404 and a blank name 400. "dev\BOB" with "f"
    /// succeeds, so user and permission matching ignore case.
    /// </summary>
    [Theory]
    [InlineData(true, "F", "impersonation", "bob", HttpStatusCode.Forbidden)]
    [InlineData(false, "R", "impersonation", "bob", HttpStatusCode.Forbidden)]
    [InlineData(false, "F", "Impersonation", "bob", HttpStatusCode.Forbidden)]
    [InlineData(false, "F", "impersonation", "carol", HttpStatusCode.BadRequest)]
    [InlineData(false, "F", "impersonation", "dave", HttpStatusCode.NotFound)]
    [InlineData(false, "F", "impersonation", " ", HttpStatusCode.BadRequest)]
    [InlineData(false, "f", "impersonation", @"dev\BOB", HttpStatusCode.OK)]
    public async Task P5_ImpersonationRefusesDemoMissingRightsAndDisabledOrUnknownUsers(bool demo, string permission, string action, string user, HttpStatusCode expected)
    {
        Answer("/administration/version/status", $$"""{"isDemo":{{(demo ? "true" : "false")}}}""");
        Answer("/administration/user/permissions", $$"""{"Impersonation":"{{permission}}"}""");
        var portal = Portal();

        var response = await portal.SendAsync(Request(HttpMethod.Post, "/app/impersonation", action, JsonSerializer.Serialize(new { userName = user })));

        Assert.Equal(expected, response.StatusCode);
        // The session is impersonating only after a 200.
        Assert.Equal(expected == HttpStatusCode.OK, (await portal.GetFromJsonAsync<JsonElement>("/app/session")).GetProperty("isImpersonating").GetBoolean());
        // In demo mode, listing users and stopping impersonation are refused as well.
        if (demo)
        {
            Assert.Equal(HttpStatusCode.Forbidden, (await portal.GetAsync("/app/impersonation/users")).StatusCode);
            Assert.Equal(HttpStatusCode.Forbidden, (await portal.SendAsync(Request(HttpMethod.Delete, "/app/impersonation", action))).StatusCode);
        }
    }

    /// <summary>
    /// Length 0 writes no file and 16 bytes is too short; in both cases no signature headers are
    /// sent. 32 bytes gives a signed request.
    /// </summary>
    [Theory]
    [InlineData(0)]
    [InlineData(16)]
    [InlineData(32)]
    public async Task P6_ProxySendsOnlyThePortalIdentitySignedWhenAKeyFileHoldsAtLeast32Bytes(int keyLength)
    {
        var key = RandomNumberGenerator.GetBytes(keyLength);
        if (keyLength > 0)
            File.WriteAllText(Environment.GetEnvironmentVariable(KeyFileVariable)!, Convert.ToBase64String(key));
        _answers["/requests/5"] = """{"id":5}""";
        var request = Request(HttpMethod.Post, "/api/requests/5?x=1", null, """{"name":"n"}""");
        // Identity, signature and forwarding headers from the client are set to "mallory"; the
        // assertions below show they are not passed through.
        foreach (var header in new[] { "X-Current-User", "X-Actual-User", "X-RM-Proxy-Timestamp", "X-RM-Proxy-Signature", "X-Forwarded-For" })
            request.Headers.Add(header, "mallory");

        var response = await Portal().SendAsync(request);

        Assert.Equal(HttpStatusCode.OK, response.StatusCode);
        Assert.Equal("""{"id":5}""", await response.Content.ReadAsStringAsync());
        var (sent, body, length) = Sent("/requests/5").Single();
        // The /api prefix is dropped, so /api/requests/5?x=1 becomes /requests/5 with the query
        // kept.
        Assert.Equal("?x=1", sent.RequestUri!.Query);
        Assert.Equal("""{"name":"n"}""", body);
        // 12 is the UTF-8 byte count of {"name":"n"}, so the body goes out with its length set.
        Assert.Equal(12, length);
        Assert.Equal(Alice, sent.Headers.GetValues("X-Current-User").Single());
        Assert.Equal(Alice, sent.Headers.GetValues("X-Actual-User").Single());
        // The forwarded address is the test client's loopback address, not the spoofed value.
        Assert.Equal("127.0.0.1", sent.Headers.GetValues("X-Forwarded-For").Single());
        if (keyLength < 32)
        {
            Assert.False(sent.Headers.Contains("X-RM-Proxy-Timestamp") || sent.Headers.Contains("X-RM-Proxy-Signature"));
            return;
        }

        var timestamp = sent.Headers.GetValues("X-RM-Proxy-Timestamp").Single();
        // The signed text is timestamp, current user, actual user, method and path without the
        // query, joined by \n. It is hashed with HMAC-SHA256 under the raw key bytes and
        // base64-encoded. Without impersonation both users are Alice.
        var signature = HMACSHA256.HashData(key, Encoding.UTF8.GetBytes($"{timestamp}\n{Alice}\n{Alice}\nPOST\n/requests/5"));
        Assert.Equal(Convert.ToBase64String(signature), sent.Headers.GetValues("X-RM-Proxy-Signature").Single());
    }

    [Fact]
    public async Task P6_ProxyKeepsAPathThatReadsLikeAnAddressUnderTheControllerBaseAddress()
    {
        // The text after /api reads like an absolute URL.
        await Portal().GetAsync("/api/http://example.org/requests");

        // It is forwarded as a path on the controller host rather than as a request to that
        // address.
        var sent = Sent("/http://example.org/requests").Single().Message;
        Assert.Equal("controller.test", sent.RequestUri!.Host);
    }

    [Theory]
    [InlineData(false, HttpStatusCode.BadGateway, "errors.controller_unavailable")]
    [InlineData(true, HttpStatusCode.GatewayTimeout, "errors.controller_timed_out")]
    public async Task P6_ProxyAnswersForAControllerThatIsDownOrTooSlow(bool slow, HttpStatusCode expected, string error)
    {
        // A 30-second delay against a 1-second timeout should give 504; a connection failure
        // should give 502.
        _answers["/requests"] = slow ? TimeSpan.FromSeconds(30) : new HttpRequestException("Connection refused");

        var response = await Portal(("ControllerService:TimeoutSeconds", "1")).GetAsync("/api/requests");

        Assert.Equal(expected, response.StatusCode);
        Assert.Equal($$"""{"error":"{{error}}"}""", await response.Content.ReadAsStringAsync());
    }

    [Fact]
    public async Task P7_RootRedirectsToInitPageAndExtensionlessPathsFallBackToDefault()
    {
        var portal = Portal();

        var root = await portal.GetAsync("/");

        Assert.Equal(HttpStatusCode.Redirect, root.StatusCode);
        Assert.Equal("/InitPage.htm", root.Headers.Location?.OriginalString);
        // An extensionless path with no matching file is answered with default.htm from the
        // shipped wwwroot.
        Assert.Equal(File.ReadAllText(Path.Combine(WebRoot, "default.htm")), await portal.GetStringAsync("/requests/new"));
    }

    /// <summary>
    /// Builds and starts a new portal with the fixed test settings plus any given ones, and returns
    /// a client for it.
    /// </summary>
    private HttpClient Portal(params (string Key, string Value)[] settings)
    {
        _factory = new WebApplicationFactory<Program>().WithWebHostBuilder(web =>
        {
            web.UseEnvironment("Development");
            web.UseContentRoot(_root);
            web.UseWebRoot(WebRoot);
            web.UseSetting("Authentication:DevelopmentUser", Alice);
            web.UseSetting("ControllerService:BaseUrl", "http://controller.test/");
            foreach (var (key, value) in settings)
                web.UseSetting(key, value);
            // Replaces the primary handler of that named client, so the portal's calls through it
            // never leave the process.
            web.ConfigureTestServices(services => services.AddHttpClient("RequestManagerController")
                .ConfigurePrimaryHttpMessageHandler(() => new FakeController(AnswerAsync)));
        });
        // Negotiate needs a real server (Kestrel's connection items), so the portal listens on loopback.
        _factory.UseKestrel(kestrel => kestrel.Listen(IPAddress.Loopback, 0));
        _factory.StartServer();
        // Port 0 lets the system choose a port, so the bound address is read back from the server.
        var address = _factory.Services.GetRequiredService<IServer>().Features.Get<IServerAddressesFeature>()!.Addresses.Single();
        // Redirects are not followed, so tests see the 302 and its Location.
        return new HttpClient(new HttpClientHandler { AllowAutoRedirect = false }) { BaseAddress = new Uri(address) };
    }

    private void Answer(string path, string? json)
    {
        if (json is null) _answers.Remove(path);
        else _answers[path] = json;
    }

    private List<(HttpRequestMessage Message, string? Body, long? Length)> Sent(string path)
    {
        // Returns a copy taken under the lock, matching on AbsolutePath so the query is ignored.
        lock (_sent) return _sent.Where(sent => sent.Message.RequestUri!.AbsolutePath == path).ToList();
    }

    private static HttpRequestMessage Request(HttpMethod method, string path, string? action, string? json = null)
    {
        var request = new HttpRequestMessage(method, path);
        // A null action omits the header, which the gate tests treat as forbidden.
        if (action is not null) request.Headers.Add("X-RequestManager-Action", action);
        if (json is not null) request.Content = new StringContent(json, Encoding.UTF8, "application/json");
        return request;
    }

    // Answers what the test put in _answers for the request's path: JSON text, an exception to
    // throw, or a delay; any other path gets 404.
    private async Task<HttpResponseMessage> AnswerAsync(HttpRequestMessage request, CancellationToken cancellationToken)
    {
        // The length is read before the body, whose buffering would supply one.
        var length = request.Content?.Headers.ContentLength;
        // The body text is kept because the message may be unreadable once the portal is done with
        // it.
        var body = request.Content is null ? null : await request.Content.ReadAsStringAsync(cancellationToken);
        lock (_sent) _sent.Add((request, body, length));
        // A missing path gives null, which matches no case and falls through to 404. So does a
        // delay that ends without cancellation.
        switch (_answers.GetValueOrDefault(request.RequestUri!.AbsolutePath))
        {
            case Exception failure: throw failure;
            // The delay honours the token, so it ends early when the portal's timeout cancels the
            // call.
            case TimeSpan delay: await Task.Delay(delay, cancellationToken); break;
            case string json: return new HttpResponseMessage(HttpStatusCode.OK) { Content = new StringContent(json, Encoding.UTF8, "application/json") };
        }

        return new HttpResponseMessage(HttpStatusCode.NotFound);
    }

    private sealed class FakeController(Func<HttpRequestMessage, CancellationToken, Task<HttpResponseMessage>> answer) : HttpMessageHandler
    {
        /// <summary>
        /// Forwards every request unchanged to the delegate, AnswerAsync in these tests.
        /// </summary>
        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken) => answer(request, cancellationToken);
    }
}
