// Back-office server stand-in: project tasks — time a worker spends on a task named by up to ten
// field values (project, task, ...), open until it is closed.
using System.Runtime.Serialization;

namespace ObleVex.Server;

public partial class Store
{
    public List<ProjectTask> ProjectTasks { get; set; } = new();

    // The tasks of a worker; company -1 with worker = a supervisor's user id: that supervisor's own
    // and those of the workers in the supervisor's charge.
    public IEnumerable<ProjectTask> TasksOf(int company, string worker)
    {
        if (company == -1 && int.TryParse(worker, out var userId))
        {
            var user = Users.FirstOrDefault(u => u.Id == userId);
            var workers = WorkersOfSupervisor(userId).Select(w => (w.Company, w.Code)).ToList();
            if (user != null) workers.Add((user.Company, user.Worker));
            return ProjectTasks.Where(t => workers.Contains((t.Company, t.Worker)));
        }
        return ProjectTasks.Where(t => t.Company == company && t.Worker == worker);
    }
}

public class ProjectTask
{
    public int Id { get; set; }
    public int Company { get; set; }
    public string Worker { get; set; }
    public DateTime Start { get; set; }
    // Null while the task is open.
    public DateTime? End { get; set; }
    public int Incident { get; set; }
    public double Latitude { get; set; } = 9999;
    public double Longitude { get; set; } = 9999;
    // The value of field 1 to 10: a ProjectField Id, or typed text.
    public string[] Fields { get; set; } = new string[10];
    // Seed only: Start is this many days before today at this hour; Until is the hour it ended.
    public int DaysAgo { get; set; }
    public string At { get; set; }
    public string Until { get; set; }

    [OnDeserialized]
    void Place(StreamingContext context)
    {
        Fields = (Fields ?? new string[0]).Select(v => string.IsNullOrWhiteSpace(v) ? null : v).Concat(new string[10]).Take(10).ToArray();
        if (Start != default || At == null) return;
        Start = DateTime.Today.AddDays(-DaysAgo).Add(TimeSpan.Parse(At));
        if (Until != null) End = DateTime.Today.AddDays(-DaysAgo).Add(TimeSpan.Parse(Until));
    }
}
