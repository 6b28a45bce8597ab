// Back-office server stand-in: what doors, occupancy and guard rounds leave in the store — the
// check-ins of guards at round checkpoints and the SOS alerts they raise. Door openings are kept
// as access passages (ClockIn with App "ACC").
namespace ObleVex.Server;

public partial class Store
{
    public List<RoundCheckIn> RoundCheckIns { get; set; } = new();
    public List<SosAlert> SosAlerts { get; set; } = new();
}

public class RoundCheckIn
{
    public int Round { get; set; }
    public int Order { get; set; }
    public string Checkpoint { get; set; }
    public int Company { get; set; }
    public string Guard { get; set; }
    // As the guard's phone wrote it: date and time of the visit, position, incident, comment.
    public DateTime Time { get; set; }
    public string Latitude { get; set; }
    public string Longitude { get; set; }
    public int Incident { get; set; }
    public string Comment { get; set; }
    public DateTime Received { get; set; }
}

public class SosAlert
{
    public int Company { get; set; }
    public string Guard { get; set; }
    public DateTime Time { get; set; }
}
