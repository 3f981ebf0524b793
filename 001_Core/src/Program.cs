/*
 * Hosts a web front end that authenticates users with Negotiate, gates HTML pages and /app
 * endpoints through an access check against a controller service, and relays /api requests to that
 * service. Middleware order matters: forwarded headers are applied before rate limiting, and
 * sessions are enabled before the access gate and the endpoints that read "ImpersonatedUser".
 * Impersonation lives only in the session; outbound calls carry it as X-Current-User beside the
 * Negotiate name in X-Actual-User. Helpers query the controller's administration routes through
 * GetAdminJsonAsync, which signs each call with SignProxyRequest and turns failures into null.
 */
using System.Globalization;
using System.Net;
using System.Net.Http.Headers;
using System.Security.Cryptography;
using System.Text;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Authentication.Negotiate;
using Microsoft.AspNetCore.HttpOverrides;
using Microsoft.AspNetCore.RateLimiting;
using RequestManager.WebUI.Core;

var builder = WebApplication.CreateBuilder(args);

// Negotiate is the default scheme, so UseAuthentication fills context.User from it, and each
// Challenge call below asks the browser to start that handshake.
builder.Services
    .AddAuthentication(NegotiateDefaults.AuthenticationScheme)
    .AddNegotiate();
builder.Services.AddAuthorization();
// Session data is held in process memory, so impersonation choices are lost on restart and are not
// shared between server instances.
builder.Services.AddDistributedMemoryCache();
builder.Services.AddSession(options =>
{
    options.Cookie.HttpOnly = true;
    options.Cookie.IsEssential = true;
    options.Cookie.Name = ".RequestManager.Session";
    options.Cookie.SameSite = SameSiteMode.Strict;
    options.Cookie.SecurePolicy = CookieSecurePolicy.SameAsRequest;
    // Clamped to at least one minute: a configured 0 or negative value becomes 1, and a missing
    // key gives 30.
    var sessionIdleMinutes = Math.Max(1, builder.Configuration.GetValue<int>("Session:IdleTimeoutMinutes", 30));
    options.IdleTimeout = TimeSpan.FromMinutes(sessionIdleMinutes);
});
builder.Services.AddSingleton<ThemeConfigurationStore>();
builder.Services.Configure<ForwardedHeadersOptions>(options =>
{
    // The client address, host and scheme are rewritten from X-Forwarded-* headers only for
    // requests from addresses the middleware accepts as proxies; with the default ForwardLimit of
    // 1, only the last hop is applied.
    options.ForwardedHeaders = ForwardedHeaders.XForwardedFor | ForwardedHeaders.XForwardedHost | ForwardedHeaders.XForwardedProto;
    options.ForwardLimit = builder.Configuration.GetValue<int>("ForwardedHeaders:ForwardLimit", 1);

    // Entries that do not parse as IP addresses are skipped silently, so a mistyped proxy is
    // treated as unknown and its forwarded headers are ignored.
    var knownProxies = builder.Configuration.GetSection("ForwardedHeaders:KnownProxies").Get<string[]>() ?? [];
    foreach (var proxy in knownProxies)
    {
        if (System.Net.IPAddress.TryParse(proxy, out var address))
            options.KnownProxies.Add(address);
    }
});
// Floors keep the limiter usable: a permit limit below 10 becomes 10 and a window below one second
// becomes one. The defaults allow 600 requests per 60 seconds per client address.
var permitLimit = Math.Max(10, builder.Configuration.GetValue<int>("RateLimiting:GlobalPermitLimit", 600));
var windowSeconds = Math.Max(1, builder.Configuration.GetValue<int>("RateLimiting:GlobalWindowSeconds", 60));
builder.Services.AddRateLimiter(options =>
{
    options.RejectionStatusCode = StatusCodes.Status429TooManyRequests;
    // Each remote IP gets its own fixed window, and requests with no address share the single
    // "unknown" partition. QueueLimit 0 means that with the defaults, the 601st request in a
    // window is rejected at once instead of waiting.
    options.GlobalLimiter = System.Threading.RateLimiting.PartitionedRateLimiter.Create<HttpContext, string>(context =>
        System.Threading.RateLimiting.RateLimitPartition.GetFixedWindowLimiter(
            context.Connection.RemoteIpAddress?.ToString() ?? "unknown",
            _ => new System.Threading.RateLimiting.FixedWindowRateLimiterOptions
            {
                AutoReplenishment = true,
                PermitLimit = permitLimit,
                QueueLimit = 0,
                Window = TimeSpan.FromSeconds(windowSeconds)
            }));
    // Rejections return 429 with the same JSON shape WriteErrorAsync uses, carrying an error key
    // rather than a message.
    options.OnRejected = async (context, cancellationToken) =>
    {
        context.HttpContext.Response.ContentType = "application/json; charset=utf-8";
        await context.HttpContext.Response.WriteAsJsonAsync(new { error = "errors.too_many_requests" }, cancellationToken);
    };
});
// This named client serves both the /api relay and GetAdminJsonAsync. The configure delegate runs
// when a client is created, so a missing BaseUrl throws at the first outbound call, not at
// startup.
builder.Services.AddHttpClient("RequestManagerController", client =>
{
    var baseUrl = builder.Configuration["ControllerService:BaseUrl"]
        ?? throw new InvalidOperationException("ControllerService:BaseUrl is not configured. / ControllerService:BaseUrl n’est pas configuré.");
    var timeoutSeconds = Math.Max(1, builder.Configuration.GetValue<int>("ControllerService:TimeoutSeconds", 30));
    // Trimming and then appending one slash guarantees exactly one trailing slash, so relative
    // paths such as "requests/5" are appended below the base path instead of replacing its last
    // segment: a base ending in /rm becomes /rm/.
    client.BaseAddress = new Uri(baseUrl.TrimEnd('/') + "/");
    client.Timeout = TimeSpan.FromSeconds(timeoutSeconds);
});

var app = builder.Build();
// Runs first so that RemoteIpAddress and the scheme are corrected before HTTPS redirection, rate
// limiting and the relayed X-Forwarded-For value read them.
app.UseForwardedHeaders();

// Outside development, unhandled exceptions serve the static error page, and HSTS and HTTPS
// redirection apply. In development none of these run.
if (!app.Environment.IsDevelopment())
{
    app.UseExceptionHandler("/error.htm");
    app.UseHsts();
    app.UseHttpsRedirection();
}

// Sets security headers on every response before later middleware or handlers can write. The
// policy allows scripts only from this origin and inline styles only when their hash matches a
// listed value, so editing such an inline style means updating its hash here.
app.Use(async (context, next) =>
{
    context.Response.Headers["X-Content-Type-Options"] = "nosniff";
    context.Response.Headers["Referrer-Policy"] = "same-origin";
    context.Response.Headers["X-Frame-Options"] = "SAMEORIGIN";
    context.Response.Headers["Content-Security-Policy"] =
        "default-src 'self'; " +
        "script-src 'self'; " +
        "style-src 'self' " +
        "'sha256-fBvvjoqecxUWjtxub3YOfQ08f7YwpwTFb77X3SM2hKI=' " +
        "'sha256-+HI/yxxEMo4MrCGhcl+X7WahsjihqlyFx7BoaS+krro=' " +
        "'sha256-OwhylXSTRAOkE2v7pND2YAHPbMFE64EUi9XNESP4yQA=' " +
        "'sha256-EESPMrYOtl5OemOlCbOFeX2VF6tpuqKv5q7AO/xIiWA='; " +
        "font-src 'self'; " +
        "img-src 'self' data:; " +
        "connect-src 'self'; " +
        "object-src 'none'; " +
        "base-uri 'self'; " +
        "frame-ancestors 'self'";

    // Responses under /app carry per-user data, so they are marked uncacheable.
    if (context.Request.Path.StartsWithSegments("/app"))
    {
        context.Response.Headers.CacheControl = "no-store, no-cache, must-revalidate";
        context.Response.Headers.Pragma = "no-cache";
    }

    await next();
});
// The rate limiter runs before authentication, so rejected requests never reach the Negotiate
// handshake. The session must be in place before the access gate and the endpoints that read it.
app.UseRateLimiter();
app.UseAuthentication();
app.UseAuthorization();
app.UseSession();

// Access gate for .htm pages and /app endpoints. Everything else, such as scripts, styles and
// /api, passes through; the /api relay does its own user check below. /app/session is exempt, so
// it answers even for users the controller denies.
app.Use(async (context, next) =>
{
    var path = context.Request.Path.Value ?? string.Empty;
    var isProtectedApi = context.Request.Path.StartsWithSegments("/app")
        && !path.Equals("/app/session", StringComparison.OrdinalIgnoreCase);
    // The four error pages are exempt, so a denied user can be redirected to Unauthorized.htm
    // without being redirected again, and error pages still render when the controller is down.
    var isPage = path.EndsWith(".htm", StringComparison.OrdinalIgnoreCase)
        && !path.Equals("/Unauthorized.htm", StringComparison.OrdinalIgnoreCase)
        && !path.Equals("/error.htm", StringComparison.OrdinalIgnoreCase)
        && !path.Equals("/ConfigurationError.htm", StringComparison.OrdinalIgnoreCase)
        && !path.Equals("/LicenseError.htm", StringComparison.OrdinalIgnoreCase);

    if (!isProtectedApi && !isPage)
    {
        await next();
        return;
    }

    // A request with no authenticated identity (and, in development, no configured
    // DevelopmentUser) gets a 401 challenge instead of a page.
    var actualUserName = GetActualUserName(context, context.RequestServices.GetRequiredService<Microsoft.Extensions.Configuration.IConfiguration>(), context.RequestServices.GetRequiredService<IWebHostEnvironment>());
    if (string.IsNullOrWhiteSpace(actualUserName))
    {
        await context.ChallengeAsync(NegotiateDefaults.AuthenticationScheme);
        return;
    }

    // Authorization must not depend on the optional impersonation session value.
    using var access = await GetAdminJsonAsync(
        context.RequestServices.GetRequiredService<IHttpClientFactory>(),
        "/administration/access/status",
        actualUserName,
        context.RequestAborted);
    // A failed call, a failing status or a non-object reply yields 503 with no body, so while the
    // controller is unreachable every gated page and /app call is refused.
    if (access is null || access.RootElement.ValueKind != System.Text.Json.JsonValueKind.Object)
    {
        context.Response.StatusCode = StatusCodes.Status503ServiceUnavailable;
        return;
    }
    // Only a JSON literal true passes; a string "true", the number 1 or a missing property all
    // count as denied. Pages get a redirect and API calls a bare 403.
    if (!access.RootElement.TryGetProperty("authorized", out var authorized) || authorized.ValueKind != System.Text.Json.JsonValueKind.True)
    {
        if (isPage)
            context.Response.Redirect("/Unauthorized.htm");
        else
            context.Response.StatusCode = StatusCodes.Status403Forbidden;

        return;
    }

    await next();
});
// Static files are served after the gate, so a .htm page is returned only once the gate has let it
// through. In development, caching is disabled so edited assets reload.
app.UseStaticFiles(new StaticFileOptions
{
    OnPrepareResponse = context =>
    {
        if (app.Environment.IsDevelopment())
            context.Context.Response.Headers.CacheControl = "no-store, no-cache, must-revalidate";
    }
});

// Both help URLs must be absolute http or https. Otherwise the endpoint returns 503 with a problem
// body, so a relative path or another scheme is never handed to the client.
app.MapGet("/app/help-links", (IConfiguration configuration) =>
{
    var french = configuration["HelpCenter:FrenchUrl"];
    var english = configuration["HelpCenter:EnglishUrl"];
    if (!Uri.TryCreate(french, UriKind.Absolute, out var frenchUri)
        || !Uri.TryCreate(english, UriKind.Absolute, out var englishUri)
        || (frenchUri.Scheme != Uri.UriSchemeHttps && frenchUri.Scheme != Uri.UriSchemeHttp)
        || (englishUri.Scheme != Uri.UriSchemeHttps && englishUri.Scheme != Uri.UriSchemeHttp))
    {
        return Results.Problem("The Help Center URLs are not configured as valid HTTP or HTTPS URLs.", statusCode: StatusCodes.Status503ServiceUnavailable);
    }

    return Results.Ok(new { frenchUrl = frenchUri.AbsoluteUri, englishUrl = englishUri.AbsoluteUri });
});

// Reports both identities; userName is the impersonated name whenever the session holds a
// non-blank value. authenticationType falls back to "Development" in development, where
// GetActualUserName may have used the configured user.
app.MapGet("/app/session", (Microsoft.AspNetCore.Http.HttpContext context, Microsoft.Extensions.Configuration.IConfiguration configuration, IWebHostEnvironment environment) =>
{
    var actual = GetActualUserName(context, configuration, environment);
    if (string.IsNullOrWhiteSpace(actual)) return Results.Challenge(authenticationSchemes: [NegotiateDefaults.AuthenticationScheme]);
    var impersonated = context.Session.GetString("ImpersonatedUser");
    return Results.Ok(new
    {
        userName = string.IsNullOrWhiteSpace(impersonated) ? actual : impersonated,
        actualUserName = actual,
        impersonatedUserName = impersonated,
        isImpersonating = !string.IsNullOrWhiteSpace(impersonated),
        authenticationType = context.User.Identity?.AuthenticationType ?? (environment.IsDevelopment() ? "Development" : "Unknown")
    });
});

// Any user with an identity may read the themes; the write endpoints below add demo, header and
// permission checks.
app.MapGet("/app/themes", async (HttpContext context, IConfiguration configuration, IWebHostEnvironment environment, ThemeConfigurationStore store) =>
{
    if (string.IsNullOrWhiteSpace(GetActualUserName(context, configuration, environment)))
        return Results.Challenge(authenticationSchemes: [NegotiateDefaults.AuthenticationScheme]);
    return Results.Ok(new { themes = await store.GetAsync(context.RequestAborted) });
});

// Renders the stored themes through ThemeConfigurationStore.ToCss, so pages can link the result
// like a static stylesheet.
app.MapGet("/app/theme-overrides.css", async (HttpContext context, IConfiguration configuration, IWebHostEnvironment environment, ThemeConfigurationStore store) =>
{
    if (string.IsNullOrWhiteSpace(GetActualUserName(context, configuration, environment)))
        return Results.Challenge(authenticationSchemes: [NegotiateDefaults.AuthenticationScheme]);
    var themes = await store.GetAsync(context.RequestAborted);
    return Results.Text(ThemeConfigurationStore.ToCss(themes), "text/css; charset=utf-8");
});

// Theme writes use the effective user, so while impersonating, the AdminSettings check is made for
// the impersonated account. The checks run in order: demo mode denies everyone, then the request
// must carry X-RequestManager-Action: themes, then the controller must grant AdminSettings. An
// ArgumentException from the store becomes a 400 with its message as the error.
app.MapPut("/app/themes/{themeName}", async (string themeName, ThemeUpdateRequest request, HttpContext context, IConfiguration configuration, IWebHostEnvironment environment, IHttpClientFactory clientFactory, ThemeConfigurationStore store) =>
{
    var effectiveUserName = GetEffectiveUserName(context, configuration, environment, "ImpersonatedUser");
    if (string.IsNullOrWhiteSpace(effectiveUserName))
        return Results.Challenge(authenticationSchemes: [NegotiateDefaults.AuthenticationScheme]);
    if (await IsDemoAsync(clientFactory, effectiveUserName, context.RequestAborted))
        return Results.Forbid();
    var hasAdminSettings = HasRequestAction(context.Request, "themes") && await HasAdminSettingsAsync(clientFactory, effectiveUserName, context.RequestAborted);
    if (!hasAdminSettings)
        return Results.Forbid();
    try
    {
        var themes = await store.UpdateAsync(themeName, request.Colors, context.RequestAborted);
        return Results.Ok(new { themes });
    }
    catch (ArgumentException exception)
    {
        return Results.BadRequest(new { error = exception.Message });
    }
});

// Uses the same checks in the same order as the PUT above; the store's result is returned under
// themes.
app.MapDelete("/app/themes/{themeName}", async (string themeName, HttpContext context, IConfiguration configuration, IWebHostEnvironment environment, IHttpClientFactory clientFactory, ThemeConfigurationStore store) =>
{
    var effectiveUserName = GetEffectiveUserName(context, configuration, environment, "ImpersonatedUser");
    if (string.IsNullOrWhiteSpace(effectiveUserName))
        return Results.Challenge(authenticationSchemes: [NegotiateDefaults.AuthenticationScheme]);
    if (await IsDemoAsync(clientFactory, effectiveUserName, context.RequestAborted))
        return Results.Forbid();
    var hasAdminSettings = HasRequestAction(context.Request, "themes") && await HasAdminSettingsAsync(clientFactory, effectiveUserName, context.RequestAborted);
    if (!hasAdminSettings)
        return Results.Forbid();
    try
    {
        var themes = await store.ResetAsync(themeName, context.RequestAborted);
        return Results.Ok(new { themes });
    }
    catch (ArgumentException exception)
    {
        return Results.BadRequest(new { error = exception.Message });
    }
});

// The list is fetched with the actual user's rights, so an admin who is already impersonating
// still needs the Impersonation permission on their own account. Entries without a Username are
// dropped, the rest are sorted ignoring case, and disabled users are kept but flagged.
app.MapGet("/app/impersonation/users", async (HttpContext context, IConfiguration configuration, IWebHostEnvironment environment, IHttpClientFactory clientFactory) =>
{
    var actualUserName = GetActualUserName(context, configuration, environment);
    if (string.IsNullOrWhiteSpace(actualUserName))
        return Results.Challenge(authenticationSchemes: [NegotiateDefaults.AuthenticationScheme]);
    if (await IsDemoAsync(clientFactory, actualUserName, context.RequestAborted))
        return Results.Forbid();
    var canImpersonate = await IsImpersonationAllowedAsync(clientFactory, actualUserName, context.RequestAborted);
    if (!canImpersonate)
        return Results.Forbid();

    using var users = await GetAdminJsonAsync(clientFactory, "/administration/users", actualUserName, context.RequestAborted);
    // A failed call or a non-array reply maps to 502, since the controller answered badly or not
    // at all.
    if (users is null || users.RootElement.ValueKind != System.Text.Json.JsonValueKind.Array)
        return Results.Problem(title: "Unable to load users", statusCode: StatusCodes.Status502BadGateway);

    var result = users.RootElement.EnumerateArray()
        .Select(user => new
        {
            userName = GetStringProperty(user, "Username"),
            disabled = IsDisabled(user, "Disabled")
        })
        .Where(user => !string.IsNullOrWhiteSpace(user.userName))
        .OrderBy(user => user.userName, StringComparer.OrdinalIgnoreCase)
        .ToArray();
    return Results.Ok(result);
});

app.MapPost("/app/impersonation", async (HttpContext context, IConfiguration configuration, IWebHostEnvironment environment, IHttpClientFactory clientFactory) =>
{
    var actualUserName = GetActualUserName(context, configuration, environment);
    if (string.IsNullOrWhiteSpace(actualUserName))
        return Results.Challenge(authenticationSchemes: [NegotiateDefaults.AuthenticationScheme]);

    if (await IsDemoAsync(clientFactory, actualUserName, context.RequestAborted))
        return Results.Forbid();

    var canImpersonate = HasRequestAction(context.Request) && await IsImpersonationAllowedAsync(clientFactory, actualUserName, context.RequestAborted);
    if (!canImpersonate) return Results.Forbid();
    var request = await context.Request.ReadFromJsonAsync<ImpersonationRequest>(context.RequestAborted);
    // A missing body or a blank or whitespace-only name gives 400; the name is trimmed before
    // matching.
    var requestedUserName = request?.UserName?.Trim();
    if (string.IsNullOrWhiteSpace(requestedUserName))
        return Results.BadRequest(new { error = "impersonation.user_required" });

    using var users = await GetAdminJsonAsync(clientFactory, "/administration/users", actualUserName, context.RequestAborted);
    // default(JsonElement) has ValueKind Undefined, so a failed list fetch or no match falls
    // through to 404 rather than 502.
    var user = users is not null && users.RootElement.ValueKind == System.Text.Json.JsonValueKind.Array
        ? users.RootElement.EnumerateArray().FirstOrDefault(candidate => IsSameAccount(GetStringProperty(candidate, "Username"), requestedUserName))
        : default;
    var resolvedUserName = user.ValueKind == System.Text.Json.JsonValueKind.Object ? GetStringProperty(user, "Username") : null;
    if (string.IsNullOrWhiteSpace(resolvedUserName))
        return Results.NotFound(new { error = "impersonation.user_not_found" });
    // Disabled targets are refused even though the listing endpoint shows them.
    if (IsDisabled(user, "Disabled"))
        return Results.BadRequest(new { error = "impersonation.user_disabled" });

    // Only the session changes; the Negotiate identity stays as it is, and every later /api call
    // sends this name as X-Current-User.
    context.Session.SetString("ImpersonatedUser", resolvedUserName);
    app.Logger.LogInformation("Impersonation activated. Actor: {Actor}; Target: {Target}", actualUserName, resolvedUserName);
    return Results.Ok(new { userName = resolvedUserName, actualUserName = actualUserName, isImpersonating = true });
});

// Stopping impersonation still honors demo mode and needs the impersonation action header.
// Removing an absent key does nothing, and the log then records "(none)".
app.MapDelete("/app/impersonation", async (HttpContext context, IConfiguration configuration, IWebHostEnvironment environment) =>
{
    var actualUserName = GetActualUserName(context, configuration, environment);
    if (string.IsNullOrWhiteSpace(actualUserName))
        return Results.Challenge(authenticationSchemes: [NegotiateDefaults.AuthenticationScheme]);

    if (await IsDemoAsync(context.RequestServices.GetRequiredService<IHttpClientFactory>(), actualUserName, context.RequestAborted))
        return Results.Forbid();

    // Restoring the actual user does not require impersonation rights.
    if (!HasRequestAction(context.Request)) return Results.Forbid();
    var previousUserName = context.Session.GetString("ImpersonatedUser");
    context.Session.Remove("ImpersonatedUser");
    app.Logger.LogInformation("Impersonation cleared. Actor: {Actor}; Previous target: {Target}", actualUserName, previousUserName ?? "(none)");
    return Results.Ok(new { userName = actualUserName, actualUserName = actualUserName, isImpersonating = false });
});

// Relay for everything under /api: the request is replayed to the controller with its method,
// body, query, filtered headers and signed identity headers, and the reply is streamed back.
app.Map(new PathString("/api"), proxyApp =>
{
    proxyApp.Run(async context =>
    {
        var actualUserName = GetActualUserName(context, context.RequestServices.GetRequiredService<Microsoft.Extensions.Configuration.IConfiguration>(), context.RequestServices.GetRequiredService<IWebHostEnvironment>());
        if (string.IsNullOrWhiteSpace(actualUserName))
        {
            await context.ChallengeAsync(NegotiateDefaults.AuthenticationScheme);
            return;
        }

        // A non-blank session value replaces the actual user as the current user; both names are
        // sent, so the controller sees who is acting for whom.
        var impersonatedUserName = context.Session.GetString("ImpersonatedUser");
        var currentUserName = string.IsNullOrWhiteSpace(impersonatedUserName) ? actualUserName : impersonatedUserName;
        var clientFactory = context.RequestServices.GetRequiredService<IHttpClientFactory>();
        var client = clientFactory.CreateClient("RequestManagerController");

        // Map("/api") moves "/api" into PathBase, so Path holds only the remainder. Trimming the
        // leading slash and prefixing "./" keeps it relative to the controller base address, even
        // when the remainder reads like an absolute address. For example, "/api/requests/5"
        // becomes "./requests/5".
        var relativePath = context.Request.Path.Value?.TrimStart('/') ?? string.Empty;
        var targetUri = "./" + relativePath + context.Request.QueryString;
        using var requestMessage = new HttpRequestMessage(new HttpMethod(context.Request.Method), targetUri);

        // The body is streamed, not buffered. POST, PUT and PATCH always get content, even when
        // empty, and Content-Type is copied only when the client sent one.
        if (HasRequestBody(context.Request))
        {
            requestMessage.Content = new StreamContent(context.Request.Body);
            if (context.Request.ContentLength is long contentLength)
                requestMessage.Content.Headers.ContentLength = contentLength;
            if (!string.IsNullOrWhiteSpace(context.Request.ContentType))
                requestMessage.Content.Headers.ContentType = MediaTypeHeaderValue.Parse(context.Request.ContentType);
        }

        // Client-supplied identity, signature and X-Forwarded-For headers are never copied by
        // CopyRequestHeaders; the relay sets its own values here instead.
        CopyRequestHeaders(context.Request, requestMessage);
        requestMessage.Headers.Remove("X-Current-User");
        requestMessage.Headers.TryAddWithoutValidation("X-Current-User", currentUserName);
        requestMessage.Headers.Remove("X-Actual-User");
        requestMessage.Headers.TryAddWithoutValidation("X-Actual-User", actualUserName);
        // Signing follows the identity headers and uses the same two names, so the signature
        // covers exactly the identities sent.
        SignProxyRequest(requestMessage, currentUserName, actualUserName);

        // X-Forwarded-For carries a single address, the one left after UseForwardedHeaders, rather
        // than the client's whole chain.
        if (context.Connection.RemoteIpAddress is not null)
        {
            requestMessage.Headers.Remove("X-Forwarded-For");
            requestMessage.Headers.TryAddWithoutValidation("X-Forwarded-For", context.Connection.RemoteIpAddress.ToString());
        }

        try
        {
            // ResponseHeadersRead lets the body stream through unbuffered. Status and headers are
            // copied before any body bytes, because writing the body starts the response.
            using var responseMessage = await client.SendAsync(requestMessage, HttpCompletionOption.ResponseHeadersRead, context.RequestAborted);
            context.Response.StatusCode = (int)responseMessage.StatusCode;
            CopyResponseHeaders(responseMessage, context.Response);
            await responseMessage.Content.CopyToAsync(context.Response.Body, context.RequestAborted);
        }
        catch (OperationCanceledException) when (!context.RequestAborted.IsCancellationRequested)
        {
            await WriteErrorAsync(context, HttpStatusCode.GatewayTimeout, "errors.controller_timed_out");
        }
        catch (HttpRequestException)
        {
            // Connection failures become 502. WriteErrorAsync does nothing once the response has
            // started, so a failure mid-body leaves the status and partial body as already sent.
            await WriteErrorAsync(context, HttpStatusCode.BadGateway, "errors.controller_unavailable");
        }
    });
});

// The root redirects to the start page, and other unmatched paths are answered with default.htm.
app.MapGet("/", () => Results.Redirect("/InitPage.htm"));
app.MapFallbackToFile("default.htm");

app.Run();

// Returns false when the controller call fails or the reply is not an object, so any outage denies
// impersonation.
static async Task<bool> IsImpersonationAllowedAsync(IHttpClientFactory clientFactory, string actualUserName, CancellationToken cancellationToken)
{
    using var permissions = await GetAdminJsonAsync(clientFactory, "/administration/user/permissions?user=" + Uri.EscapeDataString(actualUserName), actualUserName, cancellationToken);
    if (permissions is null || permissions.RootElement.ValueKind != System.Text.Json.JsonValueKind.Object)
        return false;
    return HasPermission(permissions.RootElement, "Impersonation");
}

// True only for an object reply whose isDemo is the JSON literal true. A failed call reports
// not-demo, leaving the later checks to decide.
static async Task<bool> IsDemoAsync(IHttpClientFactory clientFactory, string userName, CancellationToken cancellationToken)
{
    using var status = await GetAdminJsonAsync(clientFactory, "/administration/version/status", userName, cancellationToken);
    return status is not null
        && status.RootElement.ValueKind == System.Text.Json.JsonValueKind.Object
        && status.RootElement.TryGetProperty("isDemo", out var isDemo)
        && isDemo.ValueKind == System.Text.Json.JsonValueKind.True;
}

// Same lookup as IsImpersonationAllowedAsync, but for AdminSettings and for the given user, whom
// callers pass as the effective user.
static async Task<bool> HasAdminSettingsAsync(IHttpClientFactory clientFactory, string userName, CancellationToken cancellationToken)
{
    using var permissions = await GetAdminJsonAsync(clientFactory, "/administration/user/permissions?user=" + Uri.EscapeDataString(userName), userName, cancellationToken);
    return permissions is not null
        && permissions.RootElement.ValueKind == System.Text.Json.JsonValueKind.Object
        && HasPermission(permissions.RootElement, "AdminSettings");
}

// Administration lookups act as the given user in both identity headers. The leading slash is
// trimmed so "/administration/users" resolves under the configured base path. A failing status, a
// transport failure or an HttpClient timeout returns null, while a caller cancellation is
// rethrown. The caller owns and disposes the returned document.
static async Task<System.Text.Json.JsonDocument?> GetAdminJsonAsync(IHttpClientFactory clientFactory, string path, string userName, CancellationToken cancellationToken)
{
    var client = clientFactory.CreateClient("RequestManagerController");
    using var request = new HttpRequestMessage(HttpMethod.Get, path.TrimStart('/'));
    request.Headers.TryAddWithoutValidation("X-Current-User", userName);
    request.Headers.TryAddWithoutValidation("X-Actual-User", userName);
    SignProxyRequest(request, userName, userName);
    try
    {
        using var response = await client.SendAsync(request, cancellationToken);
        if (!response.IsSuccessStatusCode) return null;
        await using var stream = await response.Content.ReadAsStreamAsync(cancellationToken);
        return await System.Text.Json.JsonDocument.ParseAsync(stream, cancellationToken: cancellationToken);
    }
    catch (HttpRequestException) { return null; }
    catch (OperationCanceledException) when (!cancellationToken.IsCancellationRequested) { return null; }
}

// Permission names match ignoring case. A permission holds only when its value is a string equal
// to "F" ignoring case; any other kind or value counts as absent. Duplicate names are checked in
// turn, so one matching entry is enough.
static bool HasPermission(System.Text.Json.JsonElement permissions, string permissionName)
{
    foreach (var property in permissions.EnumerateObject())
    {
        if (!property.Name.Equals(permissionName, StringComparison.OrdinalIgnoreCase)) continue;
        if (property.Value.ValueKind == System.Text.Json.JsonValueKind.String
            && property.Value.GetString() is { } value
            && value.Equals("F", StringComparison.OrdinalIgnoreCase)) return true;
    }

    return false;
}

// Adds timestamp and HMAC-SHA256 headers for the controller to verify. The key path comes from
// REQUESTMANAGER_PORTAL_AUTH_KEY_FILE or a fixed location under the common application data
// folder. A missing or unreadable file, bad Base64 or a key shorter than 32 bytes leaves the
// request unsigned rather than failing it.
static void SignProxyRequest(HttpRequestMessage request, string currentUser, string actualUser)
{
    // A client may choose its own X-Forwarded-For, but it cannot create this
    // HMAC without the shared key stored outside the portal folder.
    request.Headers.Remove("X-RM-Proxy-Timestamp");
    // Existing values are removed first, so a request never carries a stale or second signature.
    request.Headers.Remove("X-RM-Proxy-Signature");

    var keyPath = Environment.GetEnvironmentVariable("REQUESTMANAGER_PORTAL_AUTH_KEY_FILE");
    if (string.IsNullOrWhiteSpace(keyPath))
    {
        keyPath = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "RequestManager",
            "PortalAuth",
            "portal-auth.key");
    }

    if (!File.Exists(keyPath)) return;

    try
    {
        var keyBytes = Convert.FromBase64String(File.ReadAllText(keyPath).Trim());
        if (keyBytes.Length < 32) return;

        // Unix seconds are formatted with the invariant culture, so the digits are the same under
        // any server locale.
        var timestamp = DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString(CultureInfo.InvariantCulture);
        // Resolving against a fixed local origin turns both relative and absolute request URIs
        // into an absolute path with no query, which is then lowercased: "./requests/5?x=1" gives
        // "/requests/5".
        var path = new Uri(new Uri("http://localhost/"), request.RequestUri!).AbsolutePath.ToLowerInvariant();
        var payload = timestamp + "\n" + currentUser.Trim() + "\n" + actualUser.Trim() + "\n" + request.Method.Method.ToUpperInvariant() + "\n" + path;
        using var hmac = new HMACSHA256(keyBytes);
        request.Headers.TryAddWithoutValidation("X-RM-Proxy-Timestamp", timestamp);
        request.Headers.TryAddWithoutValidation("X-RM-Proxy-Signature", Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(payload))));
    }
    catch (IOException) { }
    catch (UnauthorizedAccessException) { }
    catch (FormatException) { }
}

static bool HasRequestAction(HttpRequest request, string action = "impersonation") =>
    request.Headers.TryGetValue("X-RequestManager-Action", out var values)
    && values.Count == 1
    && values[0]?.Equals(action, StringComparison.Ordinal) == true;

static string? GetEffectiveUserName(HttpContext context, IConfiguration configuration,
    IWebHostEnvironment environment, string impersonatedUserSessionKey)
{
    // Impersonation changes application identity, never the Negotiate result.
    var actualUserName = GetActualUserName(context, configuration, environment);
    // Returns null when there is no actual user; otherwise returns the session's impersonated name
    // if present, else the actual name.
    return string.IsNullOrWhiteSpace(actualUserName)
        ? null
        : context.Session.GetString(impersonatedUserSessionKey) ?? actualUserName;
}

// The first property whose name matches ignoring case wins. A non-string value comes back as its
// JSON text, so the number 42 gives "42"; a missing property gives null.
static string? GetStringProperty(System.Text.Json.JsonElement element, string propertyName)
{
    foreach (var property in element.EnumerateObject())
    {
        if (property.Name.Equals(propertyName, StringComparison.OrdinalIgnoreCase))
            return property.Value.ValueKind == System.Text.Json.JsonValueKind.String
                ? property.Value.GetString()
                : property.Value.ToString();
    }

    return null;
}

// The first matching property decides: JSON true, or a string that bool.TryParse reads as true
// (such as "True"), means disabled. Anything else, including 1 or a missing property, means
// enabled.
static bool IsDisabled(System.Text.Json.JsonElement element, string propertyName)
{
    foreach (var property in element.EnumerateObject())
    {
        if (property.Name.Equals(propertyName, StringComparison.OrdinalIgnoreCase))
            return property.Value.ValueKind == System.Text.Json.JsonValueKind.True
                || (property.Value.ValueKind == System.Text.Json.JsonValueKind.String
                    && bool.TryParse(property.Value.GetString(), out var parsed)
                    && parsed);
    }

    return false;
}

static bool IsSameAccount(string? left, string? right)
{
    if (string.IsNullOrWhiteSpace(left) || string.IsNullOrWhiteSpace(right)) return false;
    if (left.Trim().Equals(right.Trim(), StringComparison.OrdinalIgnoreCase)) return true;

    // Domain-qualified values identify the same effective account when either
    // side carries the account name.
    var leftName = left[(left.LastIndexOf('\\') + 1)..].Trim();
    var rightName = right[(right.LastIndexOf('\\') + 1)..].Trim();
    return leftName.Equals(rightName, StringComparison.OrdinalIgnoreCase);
}

// Only an authenticated identity with a non-blank name counts. Outside development there is no
// fallback; in development, the trimmed Authentication:DevelopmentUser setting is used when no
// identity is present.
static string? GetActualUserName(HttpContext context, IConfiguration configuration, IWebHostEnvironment environment)
{
    var identity = context.User.Identity?.IsAuthenticated == true ? context.User.Identity.Name : null;
    if (!string.IsNullOrWhiteSpace(identity)) return identity;
    if (!environment.IsDevelopment()) return null;

    var developmentUser = configuration["Authentication:DevelopmentUser"];
    return string.IsNullOrWhiteSpace(developmentUser) ? null : developmentUser.Trim();
}

// True for a positive Content-Length, any Transfer-Encoding header, or POST, PUT and PATCH
// whatever their length. A GET or DELETE with no length and no Transfer-Encoding is sent without
// content.
static bool HasRequestBody(HttpRequest request) =>
    request.ContentLength.GetValueOrDefault() > 0
    || request.Headers.ContainsKey("Transfer-Encoding")
    || HttpMethods.IsPost(request.Method)
    || HttpMethods.IsPut(request.Method)
    || HttpMethods.IsPatch(request.Method);

// Skips hop-by-hop headers, Host (HttpClient sets it from the target), and the headers the relay
// sets itself; Content-Length and Content-Type belong on the content object. Headers that
// HttpRequestMessage rejects as request headers are retried as content headers, which only takes
// effect when a body was attached.
static void CopyRequestHeaders(HttpRequest source, HttpRequestMessage destination)
{
    foreach (var header in source.Headers)
    {
        if (IsHopByHopHeader(header.Key) || header.Key.Equals("Host", StringComparison.OrdinalIgnoreCase) || header.Key.Equals("X-Current-User", StringComparison.OrdinalIgnoreCase) || header.Key.Equals("X-Actual-User", StringComparison.OrdinalIgnoreCase) || header.Key.Equals("X-RM-Proxy-Timestamp", StringComparison.OrdinalIgnoreCase) || header.Key.Equals("X-RM-Proxy-Signature", StringComparison.OrdinalIgnoreCase) || header.Key.Equals("X-Forwarded-For", StringComparison.OrdinalIgnoreCase) || header.Key.Equals("Content-Length", StringComparison.OrdinalIgnoreCase) || header.Key.Equals("Content-Type", StringComparison.OrdinalIgnoreCase))
            continue;

        if (!destination.Headers.TryAddWithoutValidation(header.Key, header.Value.ToArray()))
            destination.Content?.Headers.TryAddWithoutValidation(header.Key, header.Value.ToArray());
    }
}

// Copies both message and content headers, overwriting on duplicate names and dropping hop-by-hop
// headers. The final removal keeps Kestrel in charge of response framing.
static void CopyResponseHeaders(HttpResponseMessage source, HttpResponse destination)
{
    foreach (var header in source.Headers)
    {
        if (!IsHopByHopHeader(header.Key))
            destination.Headers[header.Key] = header.Value.ToArray();
    }

    foreach (var header in source.Content.Headers)
    {
        if (!IsHopByHopHeader(header.Key))
            destination.Headers[header.Key] = header.Value.ToArray();
    }

    destination.Headers.Remove("transfer-encoding");
}

// The fixed set of connection-level headers that apply to a single hop and are never forwarded in
// either direction.
static bool IsHopByHopHeader(string name) =>
    name.Equals("Connection", StringComparison.OrdinalIgnoreCase)
    || name.Equals("Keep-Alive", StringComparison.OrdinalIgnoreCase)
    || name.Equals("Proxy-Authenticate", StringComparison.OrdinalIgnoreCase)
    || name.Equals("Proxy-Authorization", StringComparison.OrdinalIgnoreCase)
    || name.Equals("TE", StringComparison.OrdinalIgnoreCase)
    || name.Equals("Trailer", StringComparison.OrdinalIgnoreCase)
    || name.Equals("Transfer-Encoding", StringComparison.OrdinalIgnoreCase)
    || name.Equals("Upgrade", StringComparison.OrdinalIgnoreCase);

// Writes a JSON error body only if nothing has been sent yet. Clear drops headers already copied
// from the controller, so the error reply does not carry them.
static async Task WriteErrorAsync(HttpContext context, HttpStatusCode statusCode, string errorKey)
{
    if (context.Response.HasStarted) return;

    context.Response.Clear();
    context.Response.StatusCode = (int)statusCode;
    context.Response.ContentType = "application/json; charset=utf-8";
    await System.Text.Json.JsonSerializer.SerializeAsync(context.Response.Body, new { error = errorKey }, cancellationToken: context.RequestAborted);
}
