// Back-office server stand-in: doors and access — the doors a user may open and their zones
// (F008), opening a door (F009), access passages (F016), and zone occupancy (F023, F024).
using System.Globalization;

namespace ObleVex.Server;

public static class Access
{
    public static void Register()
    {
        Functions.Register(8, GetDoors);
        Functions.Register(9, OpenDoor);
        Functions.Register(16, GetAccesses);
        Functions.Register(23, GetOccupancy);
        Functions.Register(24, SetOccupancy);
    }

    static string Number(double value) => value.ToString(CultureInfo.InvariantCulture);

    // <puerta>door|board|pin|args|name|lat|lon|calendar|calendarName|maxDistance|type|zone</puerta>#
    // and <zona>zone|name</zona># for each zone that has a door.
    static AppResult GetDoors(Store store, AppArguments args, Session session)
    {
        var doors = store.Doors.OrderBy(d => d.Id).ToList();
        var zones = store.Zones.Where(z => doors.Any(d => d.Zone == z.Id)).OrderBy(z => z.Id);
        return Functions.Ok(
            Functions.Rows("puerta", doors.Select(d => new object[] { d.Id, d.Board, d.Pin, string.IsNullOrEmpty(d.Args) ? "0" : d.Args, d.Name,
                Number(d.Latitude), Number(d.Longitude), d.Calendar, d.CalendarName, d.MaxDistance, d.Type, d.Zone })) +
            Functions.Rows("zona", zones.Select(z => new object[] { z.Id, z.Name })));
    }

    // Datos[0] = Zip("door|pin|action|args|calendar|board|type"): the opening is kept as an
    // access passage of the worker through that door.
    static AppResult OpenDoor(Store store, AppArguments args, Session session)
    {
        var f = Functions.Unzip(args.Datos?.FirstOrDefault() ?? "").Split('|');
        var door = int.TryParse(f[0], out var id) ? store.Doors.FirstOrDefault(d => d.Id == id) : null;
        if (door == null) return Functions.Error("Puerta no encontrada");
        if (store.FindWorker(args.Empresa, args.Trabajador) == null) return Functions.Error("Trabajador no encontrado");
        store.ClockIns.Add(new ClockIn
        {
            Id = Store.NextId(store.ClockIns.Select(c => c.Id)),
            Company = args.Empresa,
            Worker = args.Trabajador,
            Time = DateTime.Now,
            Type = "E",
            Terminal = door.Id.ToString(),
            App = "ACC",
        });
        Console.WriteLine($"[door] {door.Name} opened for {args.Empresa}/{args.Trabajador}");
        return Functions.Ok();
    }

    // Empresa, Trabajador, FechaIni, FechaFin (dates); Empresa = -1 with Trabajador = a user id
    // lists the supervisor and every worker of that supervisor.
    // <marcaje>yyyyMMddHHmmss|E/S|incident|terminal|company|worker|id</marcaje>#
    static AppResult GetAccesses(Store store, AppArguments args, Session session)
    {
        var from = args.FechaIni.Date;
        var to = args.FechaFin.Date.AddDays(1).AddTicks(-1);
        var workers = new List<(int Company, string Code)>();
        if (args.Empresa == -1 && int.TryParse(args.Trabajador, out var userId))
        {
            var user = store.Users.FirstOrDefault(u => u.Id == userId);
            if (user != null) workers.Add((user.Company, user.Worker));
            workers.AddRange(store.WorkersOfSupervisor(userId).Select(w => (w.Company, w.Code)));
        }
        else workers.Add((args.Empresa, args.Trabajador));

        var rows = workers.Distinct().SelectMany(w => store.ClockInsOf(w.Company, w.Code, from, to, "ACC")).OrderBy(c => c.Time);
        return Functions.List("marcaje", rows.Select(c => new object[] { c.Time.ToString("yyyyMMddHHmmss"), c.Type, c.Incident, c.Terminal, c.Company, c.Worker, c.Id }));
    }

    // <Aforo>zone|name|current|max</Aforo>#
    static AppResult GetOccupancy(Store store, AppArguments args, Session session) =>
        Functions.List("Aforo", store.Zones.OrderBy(z => z.Id).Select(z => new object[] { z.Id, z.Name, z.Current, z.Max }));

    // Datos = [zone, 1 (maximum) or 2 (current), value]: Zip("1") when changed, Zip("0") when not.
    static AppResult SetOccupancy(Store store, AppArguments args, Session session)
    {
        var d = args.Datos ?? Array.Empty<string>();
        var zone = d.Length == 3 && int.TryParse(d[0], out var id) ? store.Zones.FirstOrDefault(z => z.Id == id) : null;
        if (zone == null || !int.TryParse(d[2], out var value) || value < 0) return Functions.Ok("0");
        if (d[1] == "1") zone.Max = value;
        else if (d[1] == "2") zone.Current = value;
        else return Functions.Ok("0");
        return Functions.Ok("1");
    }
}
