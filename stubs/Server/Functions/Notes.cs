// Back-office server stand-in: notes (notas), conversations between a worker and the worker's
// supervisors — a worker's and a supervisor's lists (F120, F121), the reply thread (F122), a new
// note (F123), a reply that may close it (F124) and marking it read (F125). Records as for
// requests (Requests.Row).
using System.Globalization;

namespace ObleVex.Server;

public static class Notes
{
    public static void Register()
    {
        Functions.Register(120, (store, args, session) => ListOf(store, store.Notes.Where(n => n.Company == args.Empresa && n.Worker == args.Trabajador), args, session));
        Functions.Register(121, (store, args, session) =>
        {
            var user = store.FindUserById(args.Empresa) ?? session.User;
            return ListOf(store, store.Notes.Where(n => !store.IsOwner(user, n) && store.IsSupervisorOf(user, n)), args, session);
        });
        Functions.Register(122, (store, args, session) => Requests.Thread(store, store.Notes, args, session));
        Functions.Register(123, Add);
        Functions.Register(124, AddReply);
        Functions.Register(125, (store, args, session) => Requests.MarkRead(store.Notes, args, session));
    }

    // Conversations with something said since FechaIni, the newest started first.
    static AppResult ListOf(Store store, IEnumerable<Request> notes, AppArguments args, Session session) =>
        Functions.List("Solicitud", notes.Where(n => n.LastActivity >= args.FechaIni.Date).OrderByDescending(n => n.Created)
            .Select(n => Requests.Row(store, n, session.User)));

    // Empresa, Trabajador, Datos[0] = "message|state|id|supervisors|dd/MM/yyyy". From the worker
    // itself: to the worker's supervisors. From a supervisor: to that worker of theirs, or with
    // Trabajador "-1" to each of them.
    static AppResult Add(Store store, AppArguments args, Session session)
    {
        var f = (args.Datos?.FirstOrDefault() ?? "").Split('|');
        if (f.Length < 5) return Functions.Error("Nota no valida");
        var message = Functions.Clean(string.Join(" ", f.Take(f.Length - 4))).Trim();
        if (message.Length == 0) return Functions.Error("El mensaje es obligatorio");
        var digits = new string(f[^1].Where(char.IsDigit).ToArray());
        var day = DateTime.TryParseExact(digits, "ddMMyyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out var d) ? d : DateTime.Today;
        var user = session.User;
        List<Worker> workers;
        List<int> supervisors;
        if (args.Empresa == user.Company && args.Trabajador == user.Worker)
        {
            var own = store.WorkerOf(user);
            supervisors = Requests.Ids(f[^2]);
            if (supervisors.Count == 0) supervisors = own?.Supervisors.ToList() ?? new();
            if (own == null || supervisors.Count == 0) return Functions.Error("No tiene supervisores");
            workers = new() { own };
        }
        else
        {
            var mine = store.WorkersOfSupervisor(user.Id).ToList();
            workers = args.Trabajador == "-1" ? mine : mine.Where(w => w.Company == args.Empresa && w.Code == args.Trabajador).ToList();
            if (workers.Count == 0) return Functions.Error("Trabajador no encontrado");
            supervisors = new() { user.Id };
        }
        foreach (var w in workers)
            store.Notes.Add(new Request
            {
                Id = Store.NextId(store.Notes.Select(n => n.Id)),
                Company = w.Company,
                Worker = w.Code,
                Start = day,
                Message = message,
                State = 20,
                NextSupervisors = supervisors.ToList(),
                StartedBy = supervisors.Contains(user.Id) ? user.Id : 0,
            });
        return Functions.Ok();
    }

    // Empresa = id, Trabajador = the text, Datos[0] = "nextSupervisor|userId|state"; state 21,
    // from a supervisor only, closes the conversation, and a closed one takes no more replies.
    static AppResult AddReply(Store store, AppArguments args, Session session)
    {
        var n = Requests.Visible(store, store.Notes, args.Empresa, session).FirstOrDefault();
        if (n == null) return Functions.Error("Nota no encontrada");
        if (n.State == 21) return Functions.Error("La conversacion esta cerrada");
        if (string.IsNullOrWhiteSpace(args.Trabajador)) return Functions.Error("El mensaje es obligatorio");
        var f = (args.Datos?.FirstOrDefault() ?? "").Split('|');
        var state = int.TryParse(f.ElementAtOrDefault(2), out var s) ? s : 20;
        bool owner = store.IsOwner(session.User, n);
        if (state == 21 && owner) return Functions.Error("Solo un supervisor puede cerrar la conversacion");
        n.State = state == 21 ? 21 : 20;
        n.Replies.Add(new Reply { User = session.User.Id, BySupervisor = !owner, Text = Functions.Clean(args.Trabajador), State = n.State });
        return Functions.Ok();
    }
}
