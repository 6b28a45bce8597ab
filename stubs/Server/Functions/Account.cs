// Back-office server stand-in: the account — a worker's data and balances (F004), password change
// (F017), password recovery codes (F045 send, F046 check, also the two-factor code of a login) and
// today's clock-ins of the integrator home (F060).
using System.Globalization;

namespace ObleVex.Server;

public static class Account
{
    // What password recovery sends in place of the current password; the code then vouches.
    const string RecoveryMarker = "NotMakeAutoCheck";

    public static void Register()
    {
        Functions.Register(4, WorkerInfo);
        Functions.Register(17, ChangePassword, needsSession: false);
        Functions.Register(45, SendRecoveryCode, needsSession: false);
        Functions.Register(46, CheckCode, needsSession: false);
        Functions.Register(60, Today);
    }

    // Empresa, Trabajador: <Trabajador>company|name|worker|name|dep|name|sec|name|cat|name|userTerminal</Trabajador>#
    // <AgendaInfo>25 fields</AgendaInfo># — hours of this month and of this year to date, and holidays
    // and days off given, taken and pending, this year's and those carried over.
    static AppResult WorkerInfo(Store store, AppArguments args, Session session)
    {
        var worker = store.FindWorker(args.Empresa, args.Trabajador);
        if (worker == null) return Functions.Error("Trabajador no encontrado");
        var a = store.AllowanceOf(worker.Company, worker.Code);
        var today = DateTime.Today;
        var month = store.Hours(worker.Company, worker.Code, new DateTime(today.Year, today.Month, 1), today);
        var year = store.Hours(worker.Company, worker.Code, new DateTime(today.Year, 1, 1), today);
        var limit = DateTime.ParseExact($"{today.Year}-{a.CarryUntil}", "yyyy-MM-dd", CultureInfo.InvariantCulture).ToString("dd/MM/yyyy");
        static object[] Days(int thisYear, int lastYear, int[] d) =>
            new object[] { thisYear, d[0], d[1], d[0] - d[1], lastYear, d[2], d[3], d[2] - d[3] };
        var agenda = new object[]
        {
            limit, limit,
            HoursText(month.Due), HoursText(month.Worked), HoursText(month.Worked - month.Due),
            $"{month.From:dd/MM/yyyy} - {today:dd/MM/yyyy}",
            HoursText(year.Worked - year.Due), $"{year.From:dd/MM/yyyy} - {today:dd/MM/yyyy}",
            DateTime.Now.ToString("dd/MM/yyyy HH:mm"),
        }.Concat(Days(today.Year, today.Year - 1, a.Holidays)).Concat(Days(today.Year, today.Year - 1, a.DaysOff));
        var trabajador = new object[]
        {
            worker.Company, store.FindCompany(worker.Company)?.Name, worker.Code, worker.Name,
            0, worker.Department, 0, "", 0, "", worker.UserTerminal,
        };
        return Functions.Ok(Functions.Rows("Trabajador", new[] { trabajador }) + Functions.Rows("AgendaInfo", new[] { agenda }));
    }

    static string HoursText(int minutes) =>
        $"{(minutes < 0 ? "-" : "")}{Math.Abs(minutes) / 60}:{Math.Abs(minutes) % 60:00}";

    // Datos = [worker flag, Zip(current), Zip(new), Zip(recovery code)]. The account is the
    // worker's (flag "1": Empresa, Trabajador) or the user's (Empresa = user id); with the
    // recovery marker as the current password it is the one the code was sent to.
    static AppResult ChangePassword(Store store, AppArguments args, Session session)
    {
        var d = args.Datos ?? Array.Empty<string>();
        if (d.Length < 3) return Functions.Error("Parámetros incorrectos");
        string current = Functions.Unzip(d[1]), next = Functions.Unzip(d[2]);
        if (string.IsNullOrWhiteSpace(next)) return Functions.Error("Escriba la nueva contraseña");
        User user;
        if (current == RecoveryMarker)
        {
            var code = store.FindCode(d.Length > 3 ? Functions.Unzip(d[3]) : "", "recovery");
            if (code == null) return Functions.Error("No se ha encontrado el código o el tiempo ha expirado");
            store.Codes.Remove(code);
            user = code.User;
        }
        else
        {
            user = d[0] == "1"
                ? store.Users.FirstOrDefault(u => u.Company == args.Empresa && u.Worker == args.Trabajador)
                : store.Users.FirstOrDefault(u => u.Id == args.Empresa);
            if (user == null) return Functions.Error("Usuario no encontrado");
            if (user.Password != current) return Functions.Error("La contraseña actual no es correcta");
        }
        user.Password = next;
        Console.WriteLine($"[account] password of {user.Login} changed");
        return Functions.Ok();
    }

    // Trabajador = the login name: a recovery code goes to the user's mail (the console).
    static AppResult SendRecoveryCode(Store store, AppArguments args, Session session)
    {
        var user = store.FindUser(args.Trabajador);
        if (user == null) return Functions.Error("Usuario no encontrado");
        // An app asking for one has left the two-factor page of its login, if it was on one.
        if (session != null) session.AwaitsTwoFactor = false;
        store.IssueCode(user, "recovery");
        return Functions.Ok();
    }

    // Trabajador = a code: "0" unknown or expired; else "1|1" for a worker's account, "1|0" for a
    // user's. A session whose login sent a two-factor code checks that user's two-factor code
    // alone, and only once; any other call checks a recovery code.
    static AppResult CheckCode(Store store, AppArguments args, Session session)
    {
        var twoFactor = session?.AwaitsTwoFactor == true;
        var code = store.FindCode(args.Trabajador, twoFactor ? "two-factor" : "recovery");
        if (code != null && twoFactor)
        {
            if (code.User != session.User) code = null;
            else { store.Codes.Remove(code); session.AwaitsTwoFactor = false; }
        }
        if (code == null) return Functions.Ok("0");
        return Functions.Ok(code.User.Company >= 0 && !code.User.Supervisor ? "1|1" : "1|0");
    }

    // Empresa, Trabajador: <user>today's clock-ins|minutes worked|company - department</user>
    static AppResult Today(Store store, AppArguments args, Session session)
    {
        var worker = store.FindWorker(args.Empresa, args.Trabajador);
        if (worker == null) return Functions.Error("Trabajador no encontrado");
        var (text, minutes) = store.TodaySummary(worker.Company, worker.Code);
        return Functions.Ok($"<user>{Functions.Clean(text)}|{minutes}|{Functions.Clean($"{store.FindCompany(worker.Company)?.Name} - {worker.Department}")}</user>");
    }
}
