// Back-office server stand-in: project tasks — the field set-up (F090), task lists (F091, F093),
// opening and closing tasks (F092) and a task started or stopped from the app (F005 with a
// <MarcajeTarea> record, through ClockIns). Records are written and read by the app's own
// Project_Ini and Project_Marcaje; the <Campo> rows of Project_Field are written here.
using ObleVex.UtilitiesLayer.Structures;

namespace ObleVex.Server;

public static class Projects
{
    public static void Register()
    {
        Functions.Register(90, GetSetup);
        Functions.Register(91, GetTasks);
        Functions.Register(92, OpenClose);
        Functions.Register(93, GetLastTasks);
    }

    // <Ini>…</Ini># per field level, <Campo>…</Campo># per allowed value, then the incidents of
    // the user's company as <Incidencia>id|name</Incidencia>#.
    static AppResult GetSetup(Store store, AppArguments args, Session session)
    {
        var ini = store.ProjectIni.OrderBy(i => i.Number).Select(i => new Project_Ini
        {
            Numero = i.Number, Descripcion = Functions.Clean(i.Description), Usar = i.Use, NumDigitos = i.Digits,
            Mantenimiento = i.Maintenance, TiempoMaximo = i.MaxTime > 0, CerrarTareas = i.CloseTasks, LimitToList = i.LimitToList,
        }.ToSerialized() + "#");
        var fields = Functions.Rows("Campo", store.ProjectFields.OrderBy(f => f.Field).Select(f => new object[] { f.Field, f.Id, f.Description }));
        var incidents = Functions.Rows("Incidencia", store.Incidents.Where(i => i.Company == session.User.Company)
            .OrderBy(i => i.Id).Select(i => new object[] { i.Id, i.Name }));
        return Functions.Ok(string.Concat(ini) + fields + incidents);
    }

    // Empresa, Trabajador, FechaIni, FechaFin, Datos[0] = a GetLastTareaInfoTipoEnum value, or
    // blank for every task started between the dates.
    static AppResult GetTasks(Store store, AppArguments args, Session session) =>
        Reply(Choose(store.TasksOf(args.Empresa, args.Trabajador), args.Datos?.FirstOrDefault(), args.FechaIni, args.FechaFin));

    // Empresa, Trabajador, Datos[0] = a GetLastTareaInfoTipoEnum value; type 4 covers the last
    // seven days.
    static AppResult GetLastTasks(Store store, AppArguments args, Session session) =>
        Reply(Choose(store.TasksOf(args.Empresa, args.Trabajador), args.Datos?.FirstOrDefault(), DateTime.Today.AddDays(-7), DateTime.Today));

    // 1 the last closed task, 2 the last open one, 3 every open one, 4 every open one and those
    // closed between the dates; otherwise those started between the dates.
    static IEnumerable<ProjectTask> Choose(IEnumerable<ProjectTask> tasks, string type, DateTime from, DateTime to)
    {
        from = from.Date;
        to = to.Date.AddDays(1).AddTicks(-1);
        return type switch
        {
            "1" => tasks.Where(t => t.End != null).OrderByDescending(t => t.End).Take(1),
            "2" => tasks.Where(t => t.End == null).OrderByDescending(t => t.Start).Take(1),
            "3" => tasks.Where(t => t.End == null),
            "4" => tasks.Where(t => t.End == null || (t.End >= from && t.End <= to)),
            _ => tasks.Where(t => t.Start >= from && t.Start <= to),
        };
    }

    static AppResult Reply(IEnumerable<ProjectTask> tasks) =>
        Functions.Ok(string.Concat(tasks.OrderBy(t => t.Start).Select(t => ToRecord(t).ToSerialized() + "#")));

    static Project_Marcaje ToRecord(ProjectTask t)
    {
        var m = new Project_Marcaje
        {
            Id = t.Id, Empresa = t.Company, Trabajador = t.Worker, TipoMov = t.End == null ? "E" : "S",
            FHInicial = t.Start, FHFinal = t.End, IncidenciaId = t.Incident, Latitud = t.Latitude, Longitud = t.Longitude,
        };
        for (int i = 0; i < 10; i++) typeof(Project_Marcaje).GetProperty($"Campo{i + 1}").SetValue(m, t.Fields[i]);
        return m;
    }

    // Empresa, Trabajador, Datos = ["0" to reopen or "1" to close, task ids separated by commas].
    static AppResult OpenClose(Store store, AppArguments args, Session session)
    {
        if (args.Datos == null || args.Datos.Length < 2) return Functions.Error("Faltan datos");
        var close = args.Datos[0] != "0";
        var tasks = new List<ProjectTask>();
        foreach (var id in args.Datos[1].Split(',', StringSplitOptions.RemoveEmptyEntries))
        {
            var task = store.TasksOf(args.Empresa, args.Trabajador).FirstOrDefault(t => t.Id.ToString() == id.Trim());
            if (task == null) return Functions.Error($"Tarea {id} no encontrada");
            if (close == (task.End != null)) return Functions.Error(close ? $"La tarea {id} ya está cerrada" : $"La tarea {id} ya está abierta");
            tasks.Add(task);
        }
        if (tasks.Count == 0) return Functions.Error("Faltan datos");
        foreach (var task in tasks) task.End = close ? DateTime.Now : null;
        return Functions.Ok();
    }

    // F005 with Zip(Project_Marcaje.ToSerialized()): "E" starts a task with the given fields, "S"
    // ends the worker's open task with the same fields. A value of a level limited to its list
    // must be one of that list.
    public static AppResult StoreTaskClockIn(Store store, string text, Session session)
    {
        var m = new Project_Marcaje();
        m.FromSerialized(text);
        if (store.FindWorker(m.Empresa, m.Trabajador) == null) return Functions.Error("Trabajador no encontrado");
        var fields = new[] { m.Campo1, m.Campo2, m.Campo3, m.Campo4, m.Campo5, m.Campo6, m.Campo7, m.Campo8, m.Campo9, m.Campo10 }
            .Select(v => string.IsNullOrWhiteSpace(v) ? null : Functions.Clean(v.Trim())).ToArray();
        foreach (var level in store.ProjectIni.Where(i => i.Use && i.LimitToList && i.Number is >= 1 and <= 10))
        {
            var value = fields[level.Number - 1];
            if (value != null && !store.ProjectFields.Any(f => f.Field == level.Number && f.Id == value))
                return Functions.Error($"{level.Description}: {value} no existe");
        }
        var now = DateTime.Now;
        if (m.TipoMov == "S")
        {
            var task = store.TasksOf(m.Empresa, m.Trabajador).Where(t => t.End == null && t.Fields.SequenceEqual(fields)).OrderByDescending(t => t.Start).FirstOrDefault();
            if (task == null) return Functions.Error("No hay ninguna tarea abierta con esos datos");
            task.End = m.FHFinal ?? now;
            return Functions.OkDate(now);
        }
        if (m.TipoMov != "E") return Functions.Error("Tipo de marcaje no reconocido");
        store.ProjectTasks.Add(new ProjectTask
        {
            Id = Store.NextId(store.ProjectTasks.Select(t => t.Id)),
            Company = m.Empresa, Worker = m.Trabajador, Start = m.FHInicial ?? now, Incident = m.IncidenciaId,
            Latitude = m.Latitud, Longitude = m.Longitud, Fields = fields,
        });
        return Functions.OkDate(now);
    }
}
