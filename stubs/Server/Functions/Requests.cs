// Back-office server stand-in: requests (solicitudes) — cancel (F100), mark read (F101), change
// state (F102: accept, reject, reject the document, the worker's reply), a worker's and a
// supervisor's lists (F103, F104), one request (F105), reasons (F106), the reply thread (F107),
// a new request (F108), and the proof document: upload in chunks (F111), attach (F109), fetch
// (F110).
using System.Globalization;
using System.Text;
using ObleVex.UtilitiesLayer.Structures;

namespace ObleVex.Server;

public static class Requests
{
    public static void Register()
    {
        Functions.Register(100, Cancel);
        Functions.Register(101, (store, args, session) => MarkRead(store.Requests, args, session));
        Functions.Register(102, ChangeState);
        Functions.Register(103, GetOfWorker);
        Functions.Register(104, GetOfSupervisor);
        Functions.Register(105, (store, args, session) => Functions.List("Solicitud", Visible(store, store.Requests, args.Empresa, session)
            .Select(r => Row(store, r, session.User))));
        Functions.Register(106, (store, args, session) => Functions.List("Motivo", store.RequestReasons.Where(m => m.Company == args.Empresa)
            .Select(m => new object[] { m.Id, m.Name, m.ByHours ? 1 : 0, 0, 0 })));
        Functions.Register(107, (store, args, session) => Thread(store, store.Requests, args, session));
        Functions.Register(108, Add);
        Functions.Register(109, AttachDocument);
        Functions.Register(110, GetDocument);
        Functions.Register(111, UploadChunk);
    }

    // The record the app parses with Solicitud.FromSerialized (26 fields); with a reply, the
    // reply's item of the thread.
    public static object[] Row(Store store, Request r, User viewer, Reply reply = null)
    {
        var worker = store.FindWorker(r.Company, r.Worker);
        var reason = store.RequestReasons.FirstOrDefault(m => m.Company == r.Company && m.Id == r.Reason);
        var supervisors = string.Join(", ", r.NextSupervisors.Select(id => store.FindUserById(id)?.Name).Where(n => n != null));
        var author = reply == null ? null : store.FindUserById(reply.User)?.Name ?? worker?.Name;
        bool owner = store.IsOwner(viewer, r);
        string applyDate = r.ByHours
            ? $"{r.Start:dd/MM/yyyy HH:mm} - {r.End ?? r.Start:HH:mm}"
            : $"{r.Start:dd/MM/yyyy} - {r.End ?? r.Start:dd/MM/yyyy}";
        return new object[]
        {
            reply == null ? "" : r.Id,                                                  // 0 IdParent
            r.NextSupervisors.Count == 0 ? "" : "," + string.Join(",", r.NextSupervisors) + ",", // 1
            reply == null && !owner && r.State == 0 && r.NextSupervisors.Contains(viewer.Id) ? 1 : 0, // 2 PorRevisar
            reply?.BySupervisor == true ? reply.User : -1,                              // 3 RespuestaBySupervisor
            reply == null ? r.Replies.Count : 0,                                        // 4 Count
            reply == null ? (r.StartedBy == 0 ? 1 : 0) : (reply.BySupervisor ? 0 : 1),  // 5 Vista
            reply?.State ?? r.State,                                                    // 6 Estado
            reply == null ? supervisors : reply.BySupervisor ? author : "",             // 7 SupervisorName
            r.LastRevisedBy,                                                            // 8
            r.ByHours ? 1 : 0,                                                          // 9
            applyDate,                                                                  // 10 GetApplyDate
            reply == null ? r.Replies.Count(x => x.BySupervisor == owner && !x.Read) : 0, // 11 Pendientes
            reply?.Text ?? r.Message,                                                   // 12 Mensaje
            r.Start.ToString("yyyyMMddHHmm"),                                           // 13 ApplyDateStart
            store.FindCompany(r.Company)?.Name,                                         // 14
            reason?.Name,                                                               // 15 TipoDesc
            r.Reason,                                                                   // 16 Tipo
            (reply?.Time ?? r.Created).ToString("yyyyMMddHHmmss"),                      // 17 Fecha
            author ?? worker?.Name,                                                     // 18 Nombre
            r.Worker,                                                                   // 19 Productor
            r.Company,                                                                  // 20 Empresa
            r.Id,                                                                       // 21 Id
            r.End?.ToString("yyyyMMddHHmm"),                                            // 22 ApplyDateEnd
            reply == null && r.Document != null ? 1 : 0,                                // 23 ExisteDocumento
            r.RequiresDocument ? 1 : 0,                                                 // 24 RequiereDoc
            supervisors,                                                                // 25 AsignadoA
        };
    }

    // The request or note with that id if the session's user is its worker or a supervisor of it.
    public static IEnumerable<Request> Visible(Store store, List<Request> list, int id, Session session) =>
        list.Where(r => r.Id == id && (store.IsOwner(session.User, r) || store.IsSupervisorOf(session.User, r)));

    // Empresa = id: the replies, oldest first.
    public static AppResult Thread(Store store, List<Request> list, AppArguments args, Session session)
    {
        var r = Visible(store, list, args.Empresa, session).FirstOrDefault();
        if (r == null) return Functions.Error("Solicitud no encontrada");
        return Functions.List("Solicitud", r.Replies.OrderBy(x => x.Time).Select(x => Row(store, r, session.User, x)));
    }

    // Empresa = id: the replies of the other side are read.
    public static AppResult MarkRead(List<Request> list, AppArguments args, Session session)
    {
        var r = list.FirstOrDefault(x => x.Id == args.Empresa);
        if (r == null) return Functions.Error("Solicitud no encontrada");
        bool owner = r.Company == session.User.Company && r.Worker == session.User.Worker;
        foreach (var x in r.Replies.Where(x => x.BySupervisor == owner)) x.Read = true;
        return Functions.Ok();
    }

    // The list with <Config>1|</Config> when the user may still answer expired requests.
    static AppResult ListOf(Store store, IEnumerable<Request> requests, DateTime from, DateTime to, string states, Session session)
    {
        int? state = states == "255" || !int.TryParse(states, out var s) ? null : s;
        var rows = requests.Where(r => (r.End ?? r.Start) >= from.Date && r.Start < to.Date.AddDays(1) && (state == null || r.State == state))
            .OrderBy(r => r.Start).Select(r => Row(store, r, session.User));
        return Functions.Ok($"<Config>{(session.User.EditExpired ? 1 : 0)}|</Config>#" + Functions.Rows("Solicitud", rows));
    }

    // Empresa, Trabajador, FechaIni, Datos[0] = state or "255" for all.
    static AppResult GetOfWorker(Store store, AppArguments args, Session session) =>
        ListOf(store, store.Requests.Where(r => r.Company == args.Empresa && r.Worker == args.Trabajador),
            args.FechaIni, DateTime.MaxValue.AddDays(-1), args.Datos?.FirstOrDefault(), session);

    // Empresa, Trabajador = state or "255", FechaIni, FechaFin, Datos[0] = user id of the supervisor.
    static AppResult GetOfSupervisor(Store store, AppArguments args, Session session)
    {
        var user = int.TryParse(args.Datos?.FirstOrDefault(), out var id) ? store.FindUserById(id) ?? session.User : session.User;
        return ListOf(store, store.Requests.Where(r => !store.IsOwner(user, r) && store.IsSupervisorOf(user, r)),
            args.FechaIni, args.FechaFin, args.Trabajador, session);
    }

    // Empresa = id, Trabajador = the reason. The worker may cancel a waiting request, or an
    // accepted one that starts after today.
    static AppResult Cancel(Store store, AppArguments args, Session session)
    {
        var r = store.Requests.FirstOrDefault(x => x.Id == args.Empresa);
        if (r == null || !store.IsOwner(session.User, r)) return Functions.Error("Solicitud no encontrada");
        if (string.IsNullOrWhiteSpace(args.Trabajador)) return Functions.Error("Indique el motivo");
        if (!(r.State == 0 || (r.State == 9 && r.Start.Date > DateTime.Today)))
            return Functions.Error("La solicitud ya no se puede cancelar");
        r.State = 1;
        r.Replies.Add(new Reply { User = session.User.Id, Text = args.Trabajador, State = 1 });
        return Functions.Ok();
    }

    // Empresa = id, Trabajador = the text, Datos[0] = "state|nextSupervisors|userId|direct".
    // A supervisor accepts (9), rejects (10) or rejects the document (2) unless the request is
    // cancelled, already so, or expired (allowed with EditExpired); an acceptance that is not
    // direct passes on to the supervisor's own supervisors. The worker answers a rejected
    // request (0), which waits again.
    static AppResult ChangeState(Store store, AppArguments args, Session session)
    {
        var r = store.Requests.FirstOrDefault(x => x.Id == args.Empresa);
        var f = (args.Datos?.FirstOrDefault() ?? "").Split('|');
        if (r == null) return Functions.Error("Solicitud no encontrada");
        if (!int.TryParse(f[0], out var state) || f.Length < 4) return Functions.Error("Estado no valido");
        if (string.IsNullOrWhiteSpace(args.Trabajador)) return Functions.Error("Indique el motivo");
        var next = Ids(f[1]);
        var user = session.User;
        bool bySupervisor = state != 0;
        if (state == 0)
        {
            if (!store.IsOwner(user, r)) return Functions.Error("Solicitud no encontrada");
            if (r.State != 10) return Functions.Error("Solo se puede replicar una solicitud rechazada");
            r.State = 0;
            if (next.Count > 0) r.NextSupervisors = next;
        }
        else if (state == 9 || state == 10 || state == 2)
        {
            if (store.IsOwner(user, r) || !store.IsSupervisorOf(user, r)) return Functions.Error("No es supervisor de esta solicitud");
            if (r.State == 1 || r.State == state) return Functions.Error("La solicitud ya esta " + (r.State == 1 ? "anulada" : "en ese estado"));
            if (r.Expired && !user.EditExpired) return Functions.Error("La solicitud ha caducado");
            r.LastRevisedBy = user.Id;
            if (state == 9 && f[3] == "0" && next.Count > 0) r.NextSupervisors = next;
            else r.State = state;
        }
        else return Functions.Error("Estado no valido");
        r.Replies.Add(new Reply { User = user.Id, BySupervisor = bySupervisor, Text = args.Trabajador, State = state });
        return Functions.Ok();
    }

    // Empresa, Trabajador, Datos = [Solicitud.ToSerializedString(), "1" to accept it directly].
    static AppResult Add(Store store, AppArguments args, Session session)
    {
        var sol = new Solicitud();
        string error = "";
        if (!sol.FromSerialized(args.Datos?.FirstOrDefault(), ref error)) return Functions.Error("Solicitud no valida " + error);
        var worker = store.FindWorker(args.Empresa, args.Trabajador);
        if (worker == null) return Functions.Error("Trabajador no encontrado");
        var reason = store.RequestReasons.FirstOrDefault(m => m.Company == args.Empresa && m.Id == sol.Tipo);
        if (reason == null) return Functions.Error("Motivo no valido");
        if (sol.ApplyDateStart == null) return Functions.Error("Indique la fecha");
        bool direct = args.Datos.ElementAtOrDefault(1) == "1" && session.User.DirectAccept;
        var next = Ids(sol.NextSupervisor);
        store.Requests.Add(new Request
        {
            Id = Store.NextId(store.Requests.Select(r => r.Id)),
            Company = worker.Company,
            Worker = worker.Code,
            Reason = reason.Id,
            Start = sol.ApplyDateStart.Value,
            End = sol.ApplyDateEnd,
            ByHours = sol.ByHours,
            Message = Functions.Clean(sol.Mensaje),
            State = direct ? 9 : 0,
            NextSupervisors = next.Count > 0 ? next : worker.Supervisors.ToList(),
            RequiresDocument = reason.RequiresDocument,
        });
        return Functions.Ok();
    }

    // Datos = [previous token or "", the next piece of Zip(Base64 of the file)]; the reply is the
    // token (plain text) that the next piece and F109 send back.
    static AppResult UploadChunk(Store store, AppArguments args, Session session)
    {
        var token = args.Datos?.ElementAtOrDefault(0);
        if (string.IsNullOrEmpty(token)) store.Uploads[token = Guid.NewGuid().ToString("N")] = new StringBuilder();
        if (!store.Uploads.TryGetValue(token, out var text)) return Functions.Error("Envio no encontrado");
        text.Append(args.Datos.ElementAtOrDefault(1));
        return new AppResult { IsError = false, ResultString = token };
    }

    // Empresa = id, Trabajador = content type, Datos = [file name, token, supervisors]. The
    // worker's document replaces any earlier one; a request waiting for it waits again.
    static AppResult AttachDocument(Store store, AppArguments args, Session session)
    {
        var r = store.Requests.FirstOrDefault(x => x.Id == args.Empresa);
        if (r == null || !store.IsOwner(session.User, r)) return Functions.Error("Solicitud no encontrada");
        var token = args.Datos?.ElementAtOrDefault(1) ?? "";
        if (!store.Uploads.Remove(token, out var text)) return Functions.Error("Envio no encontrado");
        var base64 = Functions.Unzip(text.ToString());
        Convert.FromBase64String(base64);
        (r.Document, r.DocumentType, r.DocumentName) = (base64, Functions.Clean(args.Trabajador), Functions.Clean(args.Datos[0]));
        if (r.State == 2) r.State = 0;
        return Functions.Ok();
    }

    // Empresa = id: ResultString "name|content type", ResultObject the Base64 of the file.
    static AppResult GetDocument(Store store, AppArguments args, Session session)
    {
        var r = Visible(store, store.Requests, args.Empresa, session).FirstOrDefault();
        if (r?.Document == null) return Functions.Error("La solicitud no tiene documento");
        return new AppResult { IsError = false, ResultString = $"{r.DocumentName}|{r.DocumentType}", ResultObject = r.Document };
    }

    // ",7,12," -> [7, 12]
    public static List<int> Ids(string text) =>
        (text ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries)
            .Select(t => int.TryParse(t, NumberStyles.Integer, CultureInfo.InvariantCulture, out var id) ? id : 0).Where(id => id > 0).ToList();
}
