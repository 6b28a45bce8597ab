// Back-office server stand-in: the REST endpoints that IxtaTec and RestConn call.
//   GET  /api/app/getfechahora     -> Zip("yyyyMMddHHmmss")
//   POST /api/app/login?str=...    -> Zip("<user>...</user>") or a result code (F001)
//   POST /api/app/dowork           -> AppResult JSON for the function code of the AppArguments
//   POST /api/login/authenticate   -> a bearer token; /api/app calls without a valid one get 401
// Start: dotnet run --project stubs/Server -- --urls http://127.0.0.1:5080
using System.Globalization;
using Microsoft.AspNetCore.Builder;
using Newtonsoft.Json;

namespace ObleVex.Server;

public static class ServerApp
{
    public static void Main(string[] args) => Create(args).Run();

    // Builds the server with a store loaded from seedPath (default: seed.json beside the
    // assembly); tests pass "--urls http://127.0.0.1:0" and a copy of the seed, then Start() it.
    public static WebApplication Create(string[] args, string seedPath = null)
    {
        var builder = WebApplication.CreateBuilder(args);
        builder.Logging.AddFilter("Microsoft.AspNetCore", LogLevel.Warning);
        builder.Services.AddSingleton(Store.Load(seedPath ?? Store.DefaultSeedPath()));
        var app = builder.Build();
        var store = app.Services.GetRequiredService<Store>();

        app.Use(async (context, next) =>
        {
            if (context.Request.Path.StartsWithSegments("/api/app") && !HasToken(store, context.Request.Headers.Authorization.ToString()))
            {
                context.Response.StatusCode = StatusCodes.Status401Unauthorized;
                return;
            }
            await next();
        });

        app.MapPost("/api/login/authenticate", async (HttpRequest request) =>
        {
            var account = JsonConvert.DeserializeObject<ApiAccount>(await ReadBody(request));
            if (account?.Username != store.Api.Username || account?.Password != store.Api.Password) return Results.Unauthorized();
            var token = Guid.NewGuid().ToString("N");
            lock (store) store.Tokens.Add(token);
            return Results.Json(token);
        });

        app.MapGet("/api/app/getfechahora", () => Results.Text(Functions.Zip(DateTime.Now.ToString("yyyyMMddHHmmss"))));

        // The payload also sits raw (not URL-encoded) in ?str=, so it is read from the body.
        app.MapPost("/api/app/login", async (HttpRequest request) =>
        {
            var datos = JsonConvert.DeserializeObject<string[]>(await ReadBody(request));
            var args = new AppArguments { Funcion = 1, Datos = datos };
            AppResult result;
            lock (store) result = Functions.Call(store, args);
            return Results.Text(result.ResultString);
        });

        app.MapPost("/api/app/dowork", async (HttpRequest request) =>
        {
            var args = JsonConvert.DeserializeObject<AppArguments>(await ReadBody(request), ArgumentSettings);
            AppResult result;
            lock (store) result = Functions.Call(store, args);
            return Results.Text(JsonConvert.SerializeObject(result, ResultSettings), "application/json");
        });

        return app;
    }

    static bool HasToken(Store store, string authorization)
    {
        if (!authorization.StartsWith("Bearer ")) return false;
        lock (store) return store.Tokens.Contains(authorization["Bearer ".Length..].Trim());
    }

    static async Task<string> ReadBody(HttpRequest request)
    {
        using var reader = new StreamReader(request.Body);
        return await reader.ReadToEndAsync();
    }

    // RestConn turns every " of a dowork reply into ', so a ' inside a value is escaped.
    static readonly JsonSerializerSettings ResultSettings = new() { StringEscapeHandling = StringEscapeHandling.EscapeHtml };

    static readonly JsonSerializerSettings ArgumentSettings = new() { DateParseHandling = DateParseHandling.None, Converters = { new ClockDateConverter() } };

    // Dates come as ISO text with or without an offset; the date and time as written are kept,
    // the offset is dropped.
    class ClockDateConverter : JsonConverter<DateTime>
    {
        public override DateTime ReadJson(JsonReader reader, Type objectType, DateTime existingValue, bool hasExistingValue, JsonSerializer serializer)
        {
            var text = reader.Value?.ToString();
            if (string.IsNullOrEmpty(text)) return default;
            return text.Length >= 19
                ? DateTime.ParseExact(text[..19], "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
                : DateTime.Parse(text, CultureInfo.InvariantCulture);
        }

        public override void WriteJson(JsonWriter writer, DateTime value, JsonSerializer serializer) => writer.WriteValue(value);
    }
}
