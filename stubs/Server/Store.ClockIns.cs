// Back-office server stand-in: clock-in change requests (add, change, delete) sent from the
// clock-in list; each stays pending in the store and shows on its row in later lists.
namespace ObleVex.Server;

public partial class Store
{
    public List<ClockInRequest> ClockInRequests { get; set; } = new();

    // The workers a supervisor user is in charge of.
    public IEnumerable<Worker> WorkersOfSupervisor(int userId) =>
        Workers.Where(w => w.Supervisors.Contains(userId)).OrderBy(w => w.Name);
}

public class ClockInRequest
{
    public int Id { get; set; }
    // The clock-in it changes or deletes; 0 for a new one.
    public int ClockIn { get; set; }
    public int Company { get; set; }
    public string Worker { get; set; }
    // "ADD", "EDIT" or "DELETE".
    public string Kind { get; set; }
    public DateTime Time { get; set; }
    public string Type { get; set; }
    public int Incident { get; set; }
    // 0 waiting, 1 cancelled, 9 accepted, 10 denied.
    public int State { get; set; }
    public int RequestedBy { get; set; }
}
