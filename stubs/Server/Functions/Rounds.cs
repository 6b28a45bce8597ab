// Back-office server stand-in: guard rounds — the rounds assigned to a guard with their pass
// times and checkpoints (F011), a check-in at a checkpoint (F012), round incidents (F013), the
// readings the rounds accept (F014) and SOS alerts (F015).
using System.Globalization;

namespace ObleVex.Server;

public static class Rounds
{
    public static void Register()
    {
        Functions.Register(11, GetRounds);
        Functions.Register(12, StoreCheckIn);
        Functions.Register(13, (store, args, session) => Functions.List("incidencia",
            store.RoundIncidents.Where(i => i.Company == args.Empresa).OrderBy(i => i.Id).Select(i => new object[] { i.Id, i.Name })));
        Functions.Register(14, (store, args, session) => Functions.Ok($"{store.RoundReadMask}#"));
        Functions.Register(15, Sos);
    }

    // Datos[0] = user id of the guard. Each round is one instance a day, whose RondaUID is the
    // round's id: <HoraPaso>order|checkpoint|round|HHmm|roundUID</HoraPaso>#,
    // <PuntoControl>checkpoint|name|lat|lon|readType</PuntoControl>#, <Ronda>round|name</Ronda>#
    static AppResult GetRounds(Store store, AppArguments args, Session session)
    {
        var userId = int.TryParse(args.Datos?.FirstOrDefault(), out var id) ? id : session.User.Id;
        var rounds = store.Rounds.Where(r => r.Guards.Contains(userId)).OrderBy(r => r.Id).ToList();
        var used = rounds.SelectMany(r => r.Points).Select(p => p.Checkpoint).Distinct().ToList();
        return Functions.Ok(
            Functions.Rows("HoraPaso", rounds.SelectMany(r => r.Points.OrderBy(p => p.Order)
                .Select(p => new object[] { p.Order, p.Checkpoint, r.Id, p.At.Replace(":", ""), r.Id }))) +
            Functions.Rows("PuntoControl", store.Checkpoints.Where(c => used.Contains(c.Id)).Select(c => new object[] {
                c.Id, c.Name, c.Latitude.ToString(CultureInfo.InvariantCulture), c.Longitude.ToString(CultureInfo.InvariantCulture), c.ReadType })) +
            Functions.Rows("Ronda", rounds.Select(r => new object[] { r.Id, r.Name })));
    }

    // Datos[0] = Zip("<VIG_MARCAJE>roundUID|checkpoint|yyyyMMdd|HHmm|lat|lon|order|round|incident|comment</VIG_MARCAJE>#").
    // The checkpoint must be the round's point of that order. The reply carries the server time.
    static AppResult StoreCheckIn(Store store, AppArguments args, Session session)
    {
        var record = ClockIns.AppBaseItem(Functions.Unzip(args.Datos?.FirstOrDefault() ?? ""), "VIG_MARCAJE");
        var f = record?.Split('|');
        if (f == null || f.Length < 10 || !int.TryParse(f[0], out var roundId) || !int.TryParse(f[6], out var order))
            return Functions.Error("Formato de marcaje de ronda no reconocido");
        var round = store.Rounds.FirstOrDefault(r => r.Id == roundId);
        if (round == null) return Functions.Error("Ronda no encontrada");
        var point = round.Points.FirstOrDefault(p => p.Order == order);
        if (point == null || point.Checkpoint != f[1]) return Functions.Error($"El punto {f[1]} no es el punto {order} de la ronda");
        var now = DateTime.Now;
        DateTime.TryParseExact(f[2] + f[3], "yyyyMMddHHmm", CultureInfo.InvariantCulture, DateTimeStyles.None, out var time);
        store.RoundCheckIns.Add(new RoundCheckIn
        {
            Round = roundId, Order = order, Checkpoint = f[1], Company = args.Empresa, Guard = args.Trabajador,
            Time = time == default ? now : time, Latitude = f[4], Longitude = f[5],
            Incident = int.TryParse(f[8], out var incident) ? incident : 0, Comment = f[9], Received = now,
        });
        return Functions.OkDate(now);
    }

    static AppResult Sos(Store store, AppArguments args, Session session)
    {
        var worker = store.FindWorker(args.Empresa, args.Trabajador);
        if (worker == null) return Functions.Error("Vigilante no encontrado");
        store.SosAlerts.Add(new SosAlert { Company = args.Empresa, Guard = args.Trabajador, Time = DateTime.Now });
        Console.WriteLine($"[SOS] {worker.Name} ({args.Empresa}/{args.Trabajador}) pide ayuda");
        return Functions.Ok();
    }
}
