// Back-office server stand-in: core functions — login (F001), error and log reports from the
// app (F000, F999) and the API version (F998).
namespace ObleVex.Server;

public static class Core
{
    public static void Register()
    {
        Functions.Register(0, (store, args, session) => Log("app error", args, session), needsSession: false);
        Functions.Register(1, Login, needsSession: false);
        Functions.Register(998, (store, args, session) => Functions.Ok("1"), needsSession: false);
        Functions.Register(999, (store, args, session) => Log("app log", args, session), needsSession: false);
    }

    // Datos[0] = Zip(text) sent by IxtaTec.SetError / LogInfo.
    static AppResult Log(string kind, AppArguments args, Session session)
    {
        var text = args.Datos?.FirstOrDefault() ?? "";
        try { text = Functions.Unzip(text); } catch (Exception) { }
        Console.WriteLine($"[{kind} from {session?.User.Login ?? "-"}] {text}");
        return Functions.Ok();
    }

    // Datos[0] = Zip("user|password|deviceId"). The reply is Zip("<user>29 fields</user>"), or a
    // bare result code: 1 unknown user or wrong password, 3 unreadable request, 4 user without
    // password, 6 account without licence.
    static AppResult Login(Store store, AppArguments args, Session _)
    {
        string text;
        try { text = Functions.Unzip(args.Datos?.FirstOrDefault() ?? ""); } catch (Exception) { return Result(3); }
        int first = text.IndexOf('|'), last = text.LastIndexOf('|');
        if (first < 0) return Result(3);
        var login = text[..first];
        var password = last > first ? text[(first + 1)..last] : text[(first + 1)..];

        var user = store.FindUser(login);
        if (user == null) return Result(1);
        if (string.IsNullOrEmpty(user.Password)) return Result(4);
        if (user.Password != password) return Result(1);
        if (!user.Licensed) return Result(6);

        var session = store.StartSession(user);
        if (user.TwoFactor) { session.AwaitsTwoFactor = true; store.IssueCode(user, "two-factor"); }
        return new AppResult { IsError = false, ResultString = Functions.Zip("<user>" + Profile(store, session) + "</user>") };
    }

    static AppResult Result(int code) => new AppResult { IsError = false, ResultString = code.ToString() };

    // The login profile, field by field as IxtaTec.Login reads it.
    public static string Profile(Store store, Session session)
    {
        var u = session.User;
        var worker = store.WorkerOf(u);
        var (today, minutes) = store.TodaySummary(u.Company, u.Worker);
        static string Flag(bool b) => b ? "1" : "0";
        var fields = new object[]
        {
            u.Company,                                      // 0 company
            u.Worker,                                       // 1 worker code
            u.Id,                                           // 2 user id
            u.Name ?? worker?.Name,                         // 3 name
            "",                                             // 4 not read
            u.AppType,                                      // 5 app type
            u.Modules,                                      // 6 modules
            session.Token,                                  // 7 SN, sent back as chk
            Flag(u.Supervisor),                             // 8
            u.Buttons,                                      // 9 button filter
            Flag(u.ForceGps),                               // 10
            Flag(u.CanChangePassword),                      // 11
            worker == null || worker.Supervisors.Count == 0 ? "" : "," + string.Join(",", worker.Supervisors) + ",", // 12 supervisors of
            Flag(u.SupervisorDirect),                       // 13
            Flag(u.DirectAccept),                           // 14
            "",                                             // 15 host signal
            u.IncidentFilter,                               // 16
            u.EvacuationOf,                                 // 17
            u.Integrator?.ToString() ?? "",                 // 18 integrator program
            Flag(u.EditExpired),                            // 19
            Flag(u.EvacuationOnline),                       // 20
            Flag(u.LevelZero),                              // 21
            Flag(u.TwoFactor),                              // 22
            u.DateLimit,                                    // 23
            today,                                          // 24 today's clock-ins
            minutes,                                        // 25 minutes worked today
            $"{store.FindCompany(u.Company)?.Name} - {worker?.Department}", // 26
            "",                                             // 27 photo
            Flag(u.EditClockIns),                           // 28
        };
        return string.Join("|", fields.Select(Functions.Clean));
    }
}
