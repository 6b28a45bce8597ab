// Back-office server stand-in: the emergency roll call — evacuation groups (F025) and the people
// inside (F019): each worker whose last clock-in or access today is an entry, once per program.
namespace ObleVex.Server;

public static class Emergency
{
    public static void Register()
    {
        Functions.Register(25, (store, args, session) => Functions.List("GrupoEvacuacion",
            store.EvacuationGroups.OrderBy(g => g.Id).Select(g => new object[] { g.Id, g.Name })));
        Functions.Register(19, PeopleInside);
    }

    // <Emergencia>company|worker|name|program|yyyyMMddHHmmss|group|marked</Emergencia>#, the form
    // Emergencia.FromSerialized reads; program 0 presence (PRE), 1 access (ACC).
    static AppResult PeopleInside(Store store, AppArguments args, Session session)
    {
        var rows = new List<object[]>();
        foreach (var (app, program) in new[] { ("PRE", 0), ("ACC", 1) })
            foreach (var worker in store.Workers.OrderBy(w => w.Name))
            {
                var last = store.ClockInsOf(worker.Company, worker.Code, DateTime.Today, DateTime.Today.AddDays(1), app).LastOrDefault();
                if (last?.Type != "E") continue;
                rows.Add(new object[] { worker.Company, worker.Code, worker.Name, program, last.Time.ToString("yyyyMMddHHmmss"),
                    worker.EvacuationGroup == 0 ? "" : worker.EvacuationGroup, "0" });
            }
        return Functions.List("Emergencia", rows);
    }
}
