// Back-office server stand-in: the table of function codes that /api/app/dowork (and /login for
// F001) answers. Each job area is a static class in this folder with a
// `public static void Register()` that calls Functions.Register for its codes; the table finds
// those classes itself, so an area is added by adding its file.
using System.Reflection;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile;

namespace ObleVex.Server;

public static class Functions
{
    record Entry(Func<Store, AppArguments, Session, AppResult> Function, bool NeedsSession);

    static readonly Dictionary<int, Entry> table = new();

    static Functions()
    {
        foreach (var type in typeof(Functions).Assembly.GetTypes())
            if (type.IsAbstract && type.IsSealed && type != typeof(Functions))
                type.GetMethod("Register", BindingFlags.Public | BindingFlags.Static, Type.EmptyTypes)?.Invoke(null, null);
    }

    // needsSession: the call must carry the chk of a login; without one the reply asks the app
    // to log in again (ErrNotLoggedIn) and the function is not run.
    public static void Register(int code, Func<Store, AppArguments, Session, AppResult> function, bool needsSession = true) =>
        table[code] = new Entry(function, needsSession);

    public static AppResult Call(Store store, AppArguments args)
    {
        if (!table.TryGetValue(args.Funcion, out var entry))
            return Error($"Funcion {args.Funcion} no disponible en el servidor");
        store.Sessions.TryGetValue(args.chk ?? "", out var session);
        if (entry.NeedsSession && session == null)
            return new AppResult { IsError = true, ErrNotLoggedIn = true, ResultString = "Usuario no validado" };
        try
        {
            return entry.Function(store, args, session);
        }
        catch (Exception ex)
        {
            Console.WriteLine($"[F{args.Funcion:000}] {ex}");
            return Error(ex.Message);
        }
    }

    // Replies.
    public static AppResult Ok() => new AppResult { IsError = false };

    public static AppResult Ok(string text) => new AppResult { IsError = false, ResultString = Zip(text) };

    // A date the app reads from ResultObject: local time without an offset.
    public static AppResult OkDate(DateTime time) =>
        new AppResult { IsError = false, ResultObject = DateTime.SpecifyKind(time, DateTimeKind.Unspecified) };

    public static AppResult Error(string message) => new AppResult { IsError = true, ResultString = Clean(message) };

    // A list reply: each row as <tag>f0|f1|...</tag> followed by '#'.
    public static AppResult List(string tag, IEnumerable<IEnumerable<object>> rows) => Ok(Rows(tag, rows));

    public static string Rows(string tag, IEnumerable<IEnumerable<object>> rows) =>
        string.Concat(rows.Select(r => $"<{tag}>{string.Join("|", r.Select(Clean))}</{tag}>#"));

    public static string Zip(string text) => CompressionUtilities.ZipCompress_NoBase64(text);

    public static string Unzip(string text) => CompressionUtilities.ZipDeCompress_NoBase64(text);

    // Text fields never hold the separators of the wire format nor quotes.
    public static string Clean(object value) =>
        new string((Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture) ?? "")
            .Where(ch => ch != '|' && ch != '#' && ch != '\'' && ch != '"').ToArray());
}
