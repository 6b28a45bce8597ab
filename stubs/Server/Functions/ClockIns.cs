// Back-office server stand-in: clock-ins — incidents (F003), a supervisor's workers (F010),
// clock-in lists (F002), storing a clock-in (F005), daily totals (F006), finding a worker (F022)
// and change requests on clock-ins (F112 delete, F113 change, F114 add).
using System.Globalization;

namespace ObleVex.Server;

public static class ClockIns
{
    public static void Register()
    {
        Functions.Register(2, GetClockIns);
        Functions.Register(3, GetIncidents);
        Functions.Register(5, StoreClockIn);
        Functions.Register(6, GetDailyTotals);
        Functions.Register(10, GetWorkersOfSupervisor);
        Functions.Register(22, FindWorker);
        Functions.Register(112, (store, args, session) => Request(store, args, "DELETE"));
        Functions.Register(113, (store, args, session) => Request(store, args, "EDIT"));
        Functions.Register(114, (store, args, session) => Request(store, args, "ADD"));
    }

    // Empresa = company, -1 all companies: <incidencia>id|name</incidencia>#
    static AppResult GetIncidents(Store store, AppArguments args, Session session) =>
        Functions.List("incidencia", store.Incidents.Where(i => args.Empresa < 0 || i.Company == args.Empresa)
            .GroupBy(i => i.Id).Select(g => g.First()).OrderBy(i => i.Id).Select(i => new object[] { i.Id, i.Name }));

    // Datos[0] = user id of the supervisor: <trab>company|worker|name|userTerminal</trab>#
    static AppResult GetWorkersOfSupervisor(Store store, AppArguments args, Session session)
    {
        var userId = int.TryParse(args.Datos?.FirstOrDefault(), out var id) ? id : session.User.Id;
        return Functions.List("trab", store.WorkersOfSupervisor(userId)
            .Select(w => new object[] { w.Company, w.Code, w.Name, w.UserTerminal }));
    }

    // Empresa, Trabajador, FechaIni, FechaFin (dates); Empresa = -1 with Trabajador = a user id
    // lists every worker of that supervisor and the supervisor's own clock-ins.
    // <marcaje>yyyyMMddHHmmss|E/S|incident|terminal|company|worker|id|request</marcaje>#
    static AppResult GetClockIns(Store store, AppArguments args, Session session)
    {
        var from = args.FechaIni.Date;
        var to = args.FechaFin.Date.AddDays(1).AddTicks(-1);
        var rows = new List<(DateTime Time, object[] Fields)>();
        foreach (var (company, code) in Queried(store, args))
        {
            foreach (var c in store.ClockInsOf(company, code, from, to))
            {
                var request = store.ClockInRequests.LastOrDefault(r => r.ClockIn == c.Id);
                rows.Add((c.Time, new object[] { c.Time.ToString("yyyyMMddHHmmss"), c.Type, c.Incident, c.Terminal, c.Company, c.Worker, c.Id, RequestField(request) }));
            }
            // A requested new clock-in shows as a row of its own, without a record id.
            foreach (var r in store.ClockInRequests.Where(r => r.Kind == "ADD" && r.Company == company && r.Worker == code && r.Time >= from && r.Time <= to))
                rows.Add((r.Time, new object[] { r.Time.ToString("yyyyMMddHHmmss"), r.Type, r.Incident, "", r.Company, r.Worker, -1, RequestField(r) }));
        }
        return Functions.Ok(Functions.Rows("marcaje", rows.OrderBy(r => r.Time).Select(r => r.Fields)));
    }

    // The workers a list asks for: Empresa and Trabajador, or with Empresa = -1 the supervisor
    // whose user id is in Trabajador and that supervisor's workers.
    static IEnumerable<(int Company, string Code)> Queried(Store store, AppArguments args)
    {
        var workers = new List<(int Company, string Code)>();
        if (args.Empresa == -1 && int.TryParse(args.Trabajador, out var userId))
        {
            var user = store.Users.FirstOrDefault(u => u.Id == userId);
            if (user != null) workers.Add((user.Company, user.Worker));
            workers.AddRange(store.WorkersOfSupervisor(userId).Select(w => (w.Company, w.Code)));
        }
        else workers.Add((args.Empresa, args.Trabajador));
        return workers.Distinct();
    }

    // SolicitudId$EstadoId$yyyyMMddHHmmss$TipoMov$Incidencia$Valores; blank without a request.
    static string RequestField(ClockInRequest r) =>
        r == null ? "" : $"{r.Id}${r.State}${r.Time:yyyyMMddHHmmss}${r.Type}${r.Incident}${r.Kind};";

    // Datos[0] = Zip("<marcaje>company|worker|local time|E/S|incident|device|lat|lon|0|telework</marcaje>")
    // (an access passage as <acceso>…</acceso>). The reply carries the server time.
    static AppResult StoreClockIn(Store store, AppArguments args, Session session)
    {
        var text = Functions.Unzip(args.Datos?.FirstOrDefault() ?? "");
        // A project task (Project_Marcaje) is stored by Projects.
        if (text.Contains("<MarcajeTarea>")) return Projects.StoreTaskClockIn(store, text, session);
        var app = "PRE";
        var record = AppBaseItem(text, "marcaje");
        if (record == null) { record = AppBaseItem(text, "acceso"); app = "ACC"; }
        if (record == null) return Functions.Error("Formato de marcaje no reconocido");
        var f = record.Split('|');
        if (f.Length < 5 || !int.TryParse(f[0], out var company)) return Functions.Error("Formato de marcaje no reconocido");
        if (store.FindWorker(company, f[1]) == null) return Functions.Error("Trabajador no encontrado");
        var now = DateTime.Now;
        store.ClockIns.Add(new ClockIn
        {
            Id = Store.NextId(store.ClockIns.Select(c => c.Id)),
            Company = company,
            Worker = f[1],
            Time = ParseLocal(f[2]) ?? now,
            Type = f[3] == "S" ? "S" : "E",
            Incident = int.TryParse(f[4], out var incident) ? incident : 0,
            Terminal = f.Length > 5 ? f[5] : "",
            Latitude = f.Length > 6 ? f[6] : "NO",
            Longitude = f.Length > 7 ? f[7] : "NO",
            Remote = f.Length > 9 && f[9] == "1",
            App = app,
        });
        return Functions.OkDate(now);
    }

    // Empresa, Trabajador, FechaIni, FechaFin: one AcumuladoDiario a day up to today, summed from
    // the day's clock-ins: presence from each entry to the next exit, work where the entry has no
    // incident, absence where it has one; the worker's daily minutes are theoretical on weekdays.
    // Zip("") for no days.
    static AppResult GetDailyTotals(Store store, AppArguments args, Session session)
    {
        var text = new System.Text.StringBuilder();
        foreach (var (company, code) in Queried(store, args))
        {
            var worker = store.FindWorker(company, code);
            if (worker == null) continue;
            var daily = TimeSpan.FromMinutes(store.AllowanceOf(company, code).DailyMinutes);
            for (var day = args.FechaIni.Date; day <= args.FechaFin.Date && day <= DateTime.Today; day = day.AddDays(1))
            {
                var clockIns = store.ClockInsOf(company, code, day, day.AddDays(1).AddTicks(-1)).ToList();
                var theory = day.DayOfWeek is DayOfWeek.Saturday or DayOfWeek.Sunday ? TimeSpan.Zero : daily;
                TimeSpan presence = TimeSpan.Zero, work = TimeSpan.Zero, absence = TimeSpan.Zero;
                ClockIn entry = null;
                foreach (var c in clockIns)
                {
                    if (c.Type == "E") { entry ??= c; continue; }
                    if (entry == null) continue;
                    var span = c.Time - entry.Time;
                    presence += span;
                    if (entry.Incident == 0) work += span; else absence += span;
                    entry = null;
                }
                text.Append(new ObleVex.UtilitiesLayer.Structures.AcumuladoDiario
                {
                    Empresa = company,
                    Trabajador = code,
                    Nombre = Functions.Clean(worker.Name),
                    Fecha = day.ToString("dd/MM/yyyy"),
                    Marcajes = string.Join(" - ", clockIns.Select(c => $"{c.Type} {c.Time:HH:mm}")),
                    HorasTeo = Hours(theory),
                    HorasPresencia = Hours(presence),
                    HorasTrabajo = Hours(work),
                    HorasExtras = Hours(work > theory ? work - theory : TimeSpan.Zero),
                    HorasAusencia = Hours(absence),
                    Absentismo = theory > TimeSpan.Zero && clockIns.Count == 0,
                    Acumulado = false,
                }.ToSerialized()).Append('#');
            }
        }
        return Functions.Ok(text.ToString());
    }

    static string Hours(TimeSpan span) => $"{(int)span.TotalHours:00}:{span.Minutes:00}";

    // Empresa = -1, Datos[0] = Zip("type|value"): 1 terminal user number, 2 NIF, 3 card, QR or
    // NFC code. <Trab>company|worker|name</Trab>, or no tag when nobody matches.
    static AppResult FindWorker(Store store, AppArguments args, Session session)
    {
        var text = Functions.Unzip(args.Datos?.FirstOrDefault() ?? "");
        var bar = text.IndexOf('|');
        if (bar < 0) return Functions.Error("Formato de busqueda no reconocido");
        var value = text[(bar + 1)..].Trim();
        Func<Worker, bool> match = text[..bar] switch
        {
            "1" => w => w.UserTerminal.ToString() == value,
            "2" => w => string.Equals(w.Nif, value, StringComparison.OrdinalIgnoreCase),
            "3" => w => w.Card == value,
            _ => w => false,
        };
        var worker = store.Workers.FirstOrDefault(match);
        return Functions.Ok(worker == null ? "" : $"<Trab>{worker.Company}|{Functions.Clean(worker.Code)}|{Functions.Clean(worker.Name)}</Trab>");
    }

    // A pending request on a clock-in. Trabajador holds "|" fields:
    // delete (112): userId|…, Empresa = clock-in id;
    // change (113): userId|yyyyMMddHHmmss|E/S|incident|…, Empresa = clock-in id;
    // add (114): worker|userId|yyyyMMddHHmmss|E/S|incident|…, Empresa = company.
    static AppResult Request(Store store, AppArguments args, string kind)
    {
        var f = (args.Trabajador ?? "").Split('|');
        var request = new ClockInRequest { Id = Store.NextId(store.ClockInRequests.Select(r => r.Id)), Kind = kind };
        int first = kind == "ADD" ? 1 : 0;
        if (f.Length < first + (kind == "DELETE" ? 1 : 4) || !int.TryParse(f[first], out var userId))
            return Functions.Error("Solicitud no reconocida");
        request.RequestedBy = userId;
        if (kind == "ADD")
        {
            if (store.FindWorker(args.Empresa, f[0]) == null) return Functions.Error("Trabajador no encontrado");
            (request.Company, request.Worker) = (args.Empresa, f[0]);
        }
        else
        {
            var clockIn = store.ClockIns.FirstOrDefault(c => c.Id == args.Empresa);
            if (clockIn == null) return Functions.Error("Marcaje no encontrado");
            (request.ClockIn, request.Company, request.Worker) = (clockIn.Id, clockIn.Company, clockIn.Worker);
            (request.Time, request.Type, request.Incident) = (clockIn.Time, clockIn.Type, clockIn.Incident);
        }
        if (kind != "DELETE")
        {
            if (!DateTime.TryParseExact(f[first + 1], "yyyyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, out var time))
                return Functions.Error("Fecha no valida");
            request.Time = time;
            request.Type = f[first + 2] == "S" ? "S" : "E";
            request.Incident = int.TryParse(f[first + 3], out var incident) ? incident : 0;
        }
        store.ClockInRequests.Add(request);
        return Functions.Ok();
    }

    // The text between <tag> and </tag>, or null.
    public static string AppBaseItem(string text, string tag)
    {
        int start = text.IndexOf($"<{tag}>"), end = text.IndexOf($"</{tag}>");
        return start < 0 || end < start ? null : text.Substring(start + tag.Length + 2, end - start - tag.Length - 2);
    }

    // The app writes dates in the device culture; this machine's culture first.
    public static DateTime? ParseLocal(string text)
    {
        foreach (var culture in new[] { CultureInfo.CurrentCulture, new CultureInfo("es-ES"), new CultureInfo("en-US"), CultureInfo.InvariantCulture })
            if (DateTime.TryParse(text, culture, DateTimeStyles.None, out var time)) return time;
        return null;
    }
}
