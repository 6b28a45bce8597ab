// Back-office server stand-in: requests (solicitudes) and notes (notas) with their reply threads,
// and the proof documents uploaded for requests.
using System.Text;
using Newtonsoft.Json;

namespace ObleVex.Server;

public partial class Store
{
    public List<Request> Requests { get; set; } = new();
    public List<Request> Notes { get; set; } = new();
    // Documents being uploaded in chunks (F111): token -> the text received so far.
    [JsonIgnore] public Dictionary<string, StringBuilder> Uploads { get; } = new();

    public User FindUserById(int id) => Users.FirstOrDefault(u => u.Id == id);

    // The worker who asked (a request) or whose conversation it is (a note).
    public bool IsOwner(User user, Request r) => user.Company == r.Company && user.Worker == r.Worker;

    // A supervisor of the worker, or one the request was passed on to.
    public bool IsSupervisorOf(User user, Request r) =>
        r.NextSupervisors.Contains(user.Id) || FindWorker(r.Company, r.Worker)?.Supervisors.Contains(user.Id) == true;
}

// A request, or a conversation when it is kept in Notes. State holds the app's
// Solicitud.Estado_Solicitud: 0 Espera, 1 Anulada, 2 PendienteDoc, 3 RevisarDoc, 9 Aceptada,
// 10 Rechazada, 20 Nota, 21 NotaFinalizada.
public class Request
{
    public int Id { get; set; }
    public int Company { get; set; }
    public string Worker { get; set; }
    // Request reason (RequestReason.Id); 0 for notes.
    public int Reason { get; set; }
    public DateTime Created { get; set; } = DateTime.Now;
    public DateTime Start { get; set; }
    public DateTime? End { get; set; }
    public bool ByHours { get; set; }
    public string Message { get; set; }
    public int State { get; set; }
    // User ids of the supervisors who answer it next.
    public List<int> NextSupervisors { get; set; } = new();
    public int LastRevisedBy { get; set; } = -1;
    public bool RequiresDocument { get; set; }
    // User id of a supervisor who started a note; 0 when the worker did.
    public int StartedBy { get; set; }
    public List<Reply> Replies { get; set; } = new();
    public string DocumentName { get; set; }
    public string DocumentType { get; set; }
    // Base64 of the file bytes.
    public string Document { get; set; }
    // Seed only: the start and end this many days from today.
    public int StartInDays { set => Start = DateTime.Today.AddDays(value); }
    public int EndInDays { set => End = DateTime.Today.AddDays(value); }

    public DateTime LastActivity => Replies.Count == 0 ? Created : Replies.Max(x => x.Time);

    // As the app counts it: whole days to the start, rounded half to even, below zero.
    public bool Expired => Math.Round((Start - DateTime.Now).TotalDays, MidpointRounding.ToEven) < 0;
}

public class Reply
{
    public DateTime Time { get; set; } = DateTime.Now;
    // User id of the author.
    public int User { get; set; }
    public bool BySupervisor { get; set; }
    public string Text { get; set; }
    // The state the request or note took with this reply.
    public int State { get; set; }
    // Read by the other side (the worker for a supervisor's reply, and the other way round).
    public bool Read { get; set; }
}
