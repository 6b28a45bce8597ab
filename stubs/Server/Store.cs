// Back-office server stand-in: the in-memory store of the server that IxtaTec talks to.
// It is loaded from seed.json at start and lives only as long as the process; every function
// reads and changes it, nothing is written back to the file.
using Newtonsoft.Json;

namespace ObleVex.Server;

public partial class Store
{
    // Fixed credentials that RestConn sends to /api/login/authenticate for a bearer token.
    public ApiAccount Api { get; set; } = new();
    public List<Company> Companies { get; set; } = new();
    public List<User> Users { get; set; } = new();
    public List<Worker> Workers { get; set; } = new();
    public List<Incident> Incidents { get; set; } = new();
    public List<Incident> RoundIncidents { get; set; } = new();
    public List<ClockIn> ClockIns { get; set; } = new();
    public List<RequestReason> RequestReasons { get; set; } = new();
    public List<Zone> Zones { get; set; } = new();
    public List<Door> Doors { get; set; } = new();
    public List<Checkpoint> Checkpoints { get; set; } = new();
    public List<Round> Rounds { get; set; } = new();
    // Readings a guard's round accepts: 1 GPS, 2 QR, 4 NFC, added together.
    public int RoundReadMask { get; set; }
    public List<ProjectIni> ProjectIni { get; set; } = new();
    public List<ProjectField> ProjectFields { get; set; } = new();
    public List<TerminalDevice> Terminals { get; set; } = new();
    public List<EvacuationGroup> EvacuationGroups { get; set; } = new();

    // Live state, never in the seed.
    [JsonIgnore] public HashSet<string> Tokens { get; } = new();
    [JsonIgnore] public Dictionary<string, Session> Sessions { get; } = new();
    [JsonIgnore] public List<IssuedCode> Codes { get; } = new();

    public static string DefaultSeedPath()
    {
        var besideAssembly = Path.Combine(AppContext.BaseDirectory, "seed.json");
        if (File.Exists(besideAssembly)) return besideAssembly;
        return Path.Combine(Directory.GetCurrentDirectory(), "stubs", "Server", "seed.json");
    }

    public static Store Load(string path)
    {
        var store = JsonConvert.DeserializeObject<Store>(File.ReadAllText(path));
        foreach (var c in store.ClockIns)
            if (c.Time == default) c.Time = DateTime.Today.AddDays(-c.DaysAgo).Add(TimeSpan.Parse(c.At));
        return store;
    }

    public User FindUser(string login) =>
        Users.FirstOrDefault(u => string.Equals(u.Login, login?.Trim(), StringComparison.OrdinalIgnoreCase));

    public Worker FindWorker(int company, string code) =>
        Workers.FirstOrDefault(w => w.Company == company && w.Code == code);

    public Worker WorkerOf(User user) => FindWorker(user.Company, user.Worker);

    public Company FindCompany(int id) => Companies.FirstOrDefault(c => c.Id == id);

    public Session StartSession(User user)
    {
        var session = new Session { Token = Guid.NewGuid().ToString("N"), User = user, Started = DateTime.Now };
        Sessions[session.Token] = session;
        return session;
    }

    // A code the real server would mail or text to the user; here it goes to the console.
    public IssuedCode IssueCode(User user, string purpose)
    {
        var code = new IssuedCode { Code = Random.Shared.Next(10000000, 100000000).ToString(), User = user, Purpose = purpose, Expires = DateTime.Now.AddMinutes(10) };
        Codes.Add(code);
        Console.WriteLine($"[mail to {user.Email}] {purpose} code for {user.Login}: {code.Code}");
        return code;
    }

    public IEnumerable<ClockIn> ClockInsOf(int company, string worker, DateTime from, DateTime to, string app = "PRE") =>
        ClockIns.Where(c => c.Company == company && c.Worker == worker && c.App == app && c.Time >= from && c.Time <= to)
                .OrderBy(c => c.Time);

    // Today's clock-ins of a worker as "E 08:25 - S 14:03" and the minutes worked so far
    // (each entry to the next exit; an open entry counts until now).
    public (string Text, int Minutes) TodaySummary(int company, string worker)
    {
        var today = ClockInsOf(company, worker, DateTime.Today, DateTime.Today.AddDays(1)).ToList();
        var text = string.Join(" - ", today.Select(c => $"{c.Type} {c.Time:HH:mm}"));
        double minutes = 0;
        DateTime? entry = null;
        foreach (var c in today)
        {
            if (c.Type == "E") entry ??= c.Time;
            else if (entry != null) { minutes += (c.Time - entry.Value).TotalMinutes; entry = null; }
        }
        if (entry != null) minutes += (DateTime.Now - entry.Value).TotalMinutes;
        return (text, (int)minutes);
    }

    public static int NextId(IEnumerable<int> ids) => ids.DefaultIfEmpty(0).Max() + 1;
}

public class ApiAccount
{
    public string Username { get; set; }
    public string Password { get; set; }
}

public class Company
{
    public int Id { get; set; }
    public string Name { get; set; }
}

// An app account; Company and Worker link it to its worker record.
public class User
{
    public int Id { get; set; }
    public string Login { get; set; }
    // Blank: the account has no password yet (login code 4).
    public string Password { get; set; }
    public string Name { get; set; }
    public string Email { get; set; }
    public int Company { get; set; }
    public string Worker { get; set; }
    // False: the account has no licence (login code 6).
    public bool Licensed { get; set; } = true;
    public int AppType { get; set; } = 3;
    public string Modules { get; set; }
    // Button filter such as "$100$$101$"; blank shows every button the modules allow.
    public string Buttons { get; set; }
    public bool Supervisor { get; set; }
    public bool SupervisorDirect { get; set; }
    public bool DirectAccept { get; set; }
    public bool LevelZero { get; set; }
    public bool ForceGps { get; set; }
    public bool CanChangePassword { get; set; } = true;
    public bool TwoFactor { get; set; }
    // Integrator program (0 Essentials, 1 Pymes, 2 Profesional, 3 Enterprise); null: not integrator mode.
    public int? Integrator { get; set; }
    public bool EditClockIns { get; set; }
    public bool EditExpired { get; set; }
    public bool EvacuationOnline { get; set; }
    public string EvacuationOf { get; set; }
    // Incident codes the entry pages offer, such as "3,7"; blank offers all.
    public string IncidentFilter { get; set; }
    // "yyyyMMdd-yyyyMMdd" bounds of the date pickers; blank for none.
    public string DateLimit { get; set; }
}

public class Worker
{
    public int Company { get; set; }
    public string Code { get; set; }
    public string Name { get; set; }
    public string Nif { get; set; }
    // Card, QR or NFC code (an NFC tag as the decimal of its byte-reversed serial).
    public string Card { get; set; }
    public long UserTerminal { get; set; }
    public string Department { get; set; }
    public int EvacuationGroup { get; set; }
    // User ids of the supervisors of this worker.
    public List<int> Supervisors { get; set; } = new();
    public List<bool> Fingerprints { get; set; } = new();
}

public class Incident
{
    public int Company { get; set; }
    public int Id { get; set; }
    public string Name { get; set; }
}

// A clock-in (App "PRE") or an access passage (App "ACC").
public class ClockIn
{
    public int Id { get; set; }
    public int Company { get; set; }
    public string Worker { get; set; }
    public DateTime Time { get; set; }
    // Seed only: Time is this many days before today at this hour.
    public int DaysAgo { get; set; }
    public string At { get; set; }
    public string Type { get; set; } = "E";
    public int Incident { get; set; }
    public string Terminal { get; set; }
    public string App { get; set; } = "PRE";
    public string Latitude { get; set; }
    public string Longitude { get; set; }
    public bool Remote { get; set; }
}

public class RequestReason
{
    public int Company { get; set; }
    public int Id { get; set; }
    public string Name { get; set; }
    public bool ByHours { get; set; }
    public bool RequiresDocument { get; set; }
}

// An area with its occupancy; doors belong to one.
public class Zone
{
    public int Id { get; set; }
    public string Name { get; set; }
    public int Current { get; set; }
    public int Max { get; set; }
}

public class Door
{
    public int Id { get; set; }
    public int Board { get; set; }
    public int Pin { get; set; }
    public string Args { get; set; }
    public string Name { get; set; }
    public double Latitude { get; set; }
    public double Longitude { get; set; }
    public int Calendar { get; set; }
    public string CalendarName { get; set; }
    // Metres from the door within which it may be opened.
    public int MaxDistance { get; set; }
    public int Type { get; set; }
    public int Zone { get; set; }
}

public class Checkpoint
{
    public string Id { get; set; }
    public string Name { get; set; }
    public double Latitude { get; set; }
    public double Longitude { get; set; }
    // 1 GPS, 2 QR, 4 NFC.
    public int ReadType { get; set; }
}

public class Round
{
    public int Id { get; set; }
    public string Name { get; set; }
    // User ids of the guards who walk it.
    public List<int> Guards { get; set; } = new();
    public List<RoundPoint> Points { get; set; } = new();
}

public class RoundPoint
{
    public int Order { get; set; }
    public string Checkpoint { get; set; }
    public string At { get; set; }
}

public class ProjectIni
{
    public int Number { get; set; }
    public string Description { get; set; }
    public bool Use { get; set; }
    public int Digits { get; set; }
    public bool Maintenance { get; set; }
    public int MaxTime { get; set; }
    public bool CloseTasks { get; set; }
    public bool LimitToList { get; set; }
}

// One allowed value of project field number Field.
public class ProjectField
{
    public int Field { get; set; }
    public string Id { get; set; }
    public string Description { get; set; }
}

public class TerminalDevice
{
    public int Id { get; set; }
    public string Name { get; set; }
    public int ReaderType { get; set; }
}

public class EvacuationGroup
{
    public int Id { get; set; }
    public string Name { get; set; }
}

// A logged-in app; Token is the SN of the login reply, sent back as chk on every call.
public class Session
{
    public string Token { get; set; }
    public User User { get; set; }
    public DateTime Started { get; set; }
    // The login sent a two-factor code that has not been given yet.
    public bool AwaitsTwoFactor { get; set; }
}

public class IssuedCode
{
    public string Code { get; set; }
    public User User { get; set; }
    public string Purpose { get; set; }
    public DateTime Expires { get; set; }
}
