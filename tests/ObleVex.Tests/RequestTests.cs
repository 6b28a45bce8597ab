// Requests (110 worker, 111 supervisor) and notes (112 worker, 113 supervisor), from the start as a
// user goes, with the rules the app keeps: which actions each request or note offers.
using ObleVex.Forms.Resx;
using ObleVex.Server;
using ObleVex.Views.Solicitudes;
using SkiaSharp;
using Xamarin.Forms;
using Xunit;

namespace ObleVex.Tests;

/// <summary>
/// Records are read back from the server with Req and Note under Store's lock. Several fields are
/// compared as one tuple, so a single failure reports all of them. In the worker's list, row 1 is
/// request 2 and row 2 is request 1; for the supervisor, row 3 is request 1.
/// </summary>
public class RequestTests
{
    // The seed: worker 00021 (worker) has request 2 "Mudanza" rejected (in 6 days) and request 1
    // "Vacaciones de verano" waiting (in 20 days); 00022 has request 3 waiting, expired 3 days
    // ago; all answered by user 7 (supervisor). Note 1 of 00021 has one reply of user 7.
    static Harness Open(string user, string button)
    {
        var h = new Harness();
        h.Login(user);
        h.Phone.Tap(button);
        // The two request buttons lead to pages searched with imgTipoBusqueda. Any other button is
        // treated as a notes page and uses btnTodas. Either tap fills the list before the test
        // starts.
        h.Phone.Tap(button == AppResources.btnSolicitudes || button == AppResources.btnSolicitudesRevision ? "imgTipoBusqueda" : "btnTodas");
        return h;
    }

    static Request Req(Harness h, int id) { lock (h.Store) return h.Store.Requests.Single(r => r.Id == id); }
    /// <summary>
    /// Notes share the Request type with requests and live in Store.Notes.
    /// </summary>
    static Request Note(Harness h, int id) { lock (h.Store) return h.Store.Notes.Single(r => r.Id == id); }

    // The text prompt: its entry is the first element on screen (numbers count from the screen read).
    static void Prompt(Harness h, string text, string button) { _ = h.Screen; h.Phone.Type("1", text); h.Phone.Tap(button); }

    static string Picture(Harness h, int width, int height, SKEncodedImageFormat format)
    {
        // Seeding Random with 1 gives the same pixels on every run. Random noise barely
        // compresses, so a 300x200 PNG stays large. The quality of 90 affects JPEG only. The file
        // lands in the test's temp folder, named "proof." plus the format in lowercase, for
        // example proof.png.
        var random = new Random(1);
        using var bitmap = new SKBitmap(width, height);
        for (int x = 0; x < width; x++)
            for (int y = 0; y < height; y++) bitmap.SetPixel(x, y, new SKColor((byte)random.Next(256), (byte)random.Next(256), (byte)random.Next(256)));
        using var data = bitmap.Encode(format, 90);
        var path = Path.Combine(h.Home, "proof." + format.ToString().ToLowerInvariant());
        File.WriteAllBytes(path, data.ToArray());
        return path;
    }

    [Fact]
    public void WorkerListsOwnRequestsAndFiltersByState()
    {
        using var h = new Harness();
        // Request 1 is moved to state 3 before login, so it appears under the
        // documentation-pending filter while the rejected request 2 appears under Denegadas.
        lock (h.Store) Req(h, 1).State = 3;
        h.Login("worker");
        h.Phone.Tap(AppResources.btnSolicitudes);
        h.Phone.Tap("imgTipoBusqueda");
        Assert.Contains("Mudanza", h.Screen);
        Assert.Contains("Vacaciones de verano", h.Screen);
        Assert.DoesNotContain("Tramites", h.Screen);
        h.Phone.Pick("cboEstados", AppResources.Denegadas);
        Assert.Contains("Mudanza", h.Screen);
        Assert.DoesNotContain("Vacaciones de verano", h.Screen);
        h.Phone.Pick("cboEstados", AppResources.PendienteRevisiondoc);
        Assert.Contains("Vacaciones de verano", h.Screen);
        Assert.DoesNotContain("Mudanza", h.Screen);
    }

    [Fact]
    public void WorkerSendsARequestByHours()
    {
        using var h = Open("worker", AppResources.btnSolicitudes);
        h.Phone.Tap("btnNuevaSolicitud");
        h.Phone.Pick("cboMotivos", "Visita medica");
        var day = DateTime.Today.AddDays(2);
        h.Phone.Date("fechaIni", day);
        h.Phone.Toggle("chkPorHoras");
        h.Phone.Time("HoraIni", new TimeSpan(9, 0, 0));
        h.Phone.Time("HoraFin", new TimeSpan(11, 30, 0));
        h.Phone.Type("txtMensaje", "Analisis de sangre");
        h.Phone.Tap("btnAceptar");
        h.Phone.Yes();
        h.Expect("Solicitud añadida correctamente");
        var r = Req(h, 4);
        // "Visita medica" is stored as reason 3, needs a document, waits in state 0 and goes to
        // supervisor 7. Two days ahead from 9:00 to 11:30 gives Start = day + 9 h and End = day +
        // 11.5 h.
        Assert.Equal((3, 0, true, true), (r.Reason, r.State, r.ByHours, r.RequiresDocument));
        Assert.Equal((day.AddHours(9), day.AddHours(11.5)), (r.Start, r.End.Value));
        Assert.Equal(new[] { 7 }, r.NextSupervisors);
        Assert.IsType<SolicitudesPage>(h.Page);
        Assert.Contains("Analisis de sangre", h.Screen);

        // Switching to a reason without hours takes the request back to whole days.
        h.Phone.Tap("btnNuevaSolicitud");
        // Hours are switched on under "Visita medica", then the reason changes to "Asuntos
        // propios" (reason 2). The stored request must not be by hours, and it must end on the
        // picked day.
        h.Phone.Pick("cboMotivos", "Visita medica");
        h.Phone.Toggle("chkPorHoras");
        h.Phone.Pick("cboMotivos", "Asuntos propios");
        h.Phone.Date("fechaIni", day);
        h.Phone.Tap("btnAceptar");
        h.Phone.Yes();
        h.Expect("Solicitud añadida correctamente");
        r = Req(h, 5);
        Assert.Equal((2, false), (r.Reason, r.ByHours));
        Assert.Equal(day, r.End?.Date);
    }

    [Fact]
    public void WorkerAttachesAProofPhotoSentInChunks()
    {
        using var h = Open("worker", AppResources.btnSolicitudes);
        // RequiresDocument is set after the list was already loaded, so the search is tapped again
        // to reload it before row 2 (request 1) is picked.
        lock (h.Store) Req(h, 1).RequiresDocument = true;
        h.Phone.Tap("imgTipoBusqueda");
        h.Phone.Select("lstSolicitudes", 2);
        h.Phone.Tap("btnAceptarSolicitud");
        h.Phone.Tap("btnGallery");
        h.Phone.Photo(Picture(h, 300, 200, SKEncodedImageFormat.Png));
        h.Phone.Tap("btnOk");
        h.Phone.Yes();
        h.Expect(AppResources.OperacionOK);
        var r = Req(h, 1);
        // The stored document is decoded back from base64. Matching 300x200 proves the chunks were
        // joined whole, and an empty Uploads shows nothing was left staged.
        using var stored = SKBitmap.Decode(Convert.FromBase64String(r.Document));
        Assert.Equal((300, 200, "proof.png"), (stored.Width, stored.Height, r.DocumentName));
        lock (h.Store) Assert.Empty(h.Store.Uploads);
        Assert.IsType<SolicitudesPage>(h.Page);
    }

    [Fact]
    public void WorkerCancelsOwnRequestWithAReason()
    {
        using var h = Open("worker", AppResources.btnSolicitudes);
        // Row 2 is request 1. Cancelling it with a typed reason sets state 1 and adds that reason
        // as the last reply.
        h.Phone.Action("lstSolicitudes", 2, "Cancelar");
        Prompt(h, "Ya no las necesito", "Aceptar");
        h.Expect("Solicitud cancelada correctamente");
        var r = Req(h, 1);
        Assert.Equal((1, "Ya no las necesito"), (r.State, r.Replies.Last().Text));
        Assert.Contains("Anulada", h.Screen);
    }

    [Fact]
    public void WorkerRepliesToARejectedRequest()
    {
        using var h = Open("worker", AppResources.btnSolicitudes);
        h.Phone.Select("lstSolicitudes", 1);
        h.Phone.Tap("btnReplicarSolicitud");
        Prompt(h, "Puedo cambiar la fecha", "Enviar");
        h.Expect("Respuesta agregada correctamente");
        var r = Req(h, 2);
        // Replying to the rejected request 2 sends it back to state 0 and adds a second reply,
        // this one from the worker.
        Assert.Equal((0, 2, false), (r.State, r.Replies.Count, r.Replies.Last().BySupervisor));
    }

    [Fact]
    public void WorkerReadsTheThreadOfARequestAndItIsMarkedRead()
    {
        using var h = Open("worker", AppResources.btnSolicitudes);
        // Request 2 has one unread supervisor reply. Opening its thread marks that reply read, and
        // the list's count drops from 1 pending to 0.
        Assert.Contains("(2 Mensajes / 1 Pendientes)", h.Screen);
        h.Phone.Select("lstSolicitudes", 1);
        h.Phone.Tap("btnRespuestasSolicitud");
        Assert.IsType<Solicitudes_info>(h.Page);
        Assert.Contains("Ana Perez | ", h.Screen);
        Assert.Contains("Coincide con el inventario", h.Screen);
        Assert.True(Req(h, 2).Replies.Single().Read);
        h.Phone.Back();
        Assert.Contains("(2 Mensajes / 0 Pendientes)", h.Screen);
    }

    [Fact]
    public void SupervisorReviewsOnlyTheRequestsOfHisWorkersAndFiltersByName()
    {
        using var h = new Harness();
        // Request 9 belongs to a worker of company 3 who is not among the supervisor's workers, so
        // its message "Ajena" must stay hidden.
        lock (h.Store) h.Store.Requests.Add(new Request { Id = 9, Company = 3, Worker = "00041", Reason = 1, StartInDays = 5, Message = "Ajena" });
        h.Login("supervisor");
        h.Phone.Tap(AppResources.btnSolicitudesRevision);
        h.Phone.Tap("imgTipoBusqueda");
        Assert.Contains("Pablo Sanz", h.Screen);
        Assert.Contains("Luis Garcia", h.Screen);
        Assert.DoesNotContain("Ajena", h.Screen);
        // Typing "GARCIA" in capitals still matches "Luis Garcia", so the name filter ignores
        // case.
        h.Phone.Type("txtTrabajador", "GARCIA");
        Assert.Contains("Luis Garcia", h.Screen);
        Assert.DoesNotContain("Pablo Sanz", h.Screen);
    }

    [Fact]
    public void SupervisorApprovesARequest()
    {
        using var h = Open("supervisor", AppResources.btnSolicitudesRevision);
        h.Phone.Select("lstSolicitudes", 3);
        h.Phone.Tap("btnAceptarSolicitud");
        Prompt(h, "De acuerdo", "Aceptar");
        h.Expect("Solicitud aceptada correctamente");
        var r = Req(h, 1);
        // Approving moves request 1 to state 9, records supervisor 7 as its last reviser and
        // stores the typed text as the only reply, marked as from the supervisor.
        Assert.Equal((9, 7, "De acuerdo", true), (r.State, r.LastRevisedBy, r.Replies.Single().Text, r.Replies.Single().BySupervisor));
        Assert.Contains("Aceptada", h.Screen);
        Assert.False(h.Shows("btnCancelarSolicitud")); // hidden until a request is selected again
    }

    [Fact]
    public void SupervisorRejectsTheDocumentThenTheRequest()
    {
        using var h = Open("supervisor", AppResources.btnSolicitudesRevision);
        h.Phone.Select("lstSolicitudes", 3);
        h.Phone.Tap("btnCancelarSolicitud");
        // The first rejection is answered as a document rejection and leaves state 2. The second
        // round gets no choice dialog and goes straight to the prompt. That sets state 10, with
        // one reply per round.
        h.Phone.Answer(AppResources.RechazarDocumento);
        Prompt(h, "Falta el justificante", "Aceptar");
        h.Expect("Solicitud cancelada correctamente");
        Assert.Equal(2, Req(h, 1).State);
        h.Phone.Select("lstSolicitudes", 3);
        h.Phone.Tap("btnCancelarSolicitud");
        Prompt(h, "No procede", "Aceptar");
        h.Expect("Solicitud cancelada correctamente");
        Assert.Equal((10, 2), (Req(h, 1).State, Req(h, 1).Replies.Count));
    }

    [Fact]
    public void SupervisorViewsTheAttachedDocument()
    {
        using var h = new Harness();
        // The JPEG is attached to request 1 before login. On the supervisor's page,
        // btnNuevaSolicitud opens the photo viewer, and no dialog may be left waiting.
        var jpeg = Convert.ToBase64String(File.ReadAllBytes(Picture(h, 40, 30, SKEncodedImageFormat.Jpeg)));
        lock (h.Store) (Req(h, 1).Document, Req(h, 1).DocumentName, Req(h, 1).DocumentType) = (jpeg, "proof.jpg", "image/jpeg");
        h.Login("supervisor");
        h.Phone.Tap(AppResources.btnSolicitudesRevision);
        h.Phone.Tap("imgTipoBusqueda");
        h.Phone.Select("lstSolicitudes", 3);
        h.Phone.Tap("btnNuevaSolicitud");
        Assert.IsType<Solicitudes_ViewPhoto>(h.Page);
        Assert.Null(h.Dialog);
    }

    [Fact]
    public void WorkerCancelsAnAcceptedRequestOnlyBeforeItStarts()
    {
        using var h = new Harness();
        // Both requests are accepted, but request 2 starts today. It therefore offers no cancel
        // button or menu action, and Action throws for it. Request 1 starts in 20 days, so it can
        // still be cancelled: its state goes from 9 to 1 while request 2 stays at 9.
        lock (h.Store) { Req(h, 1).State = 9; Req(h, 2).State = 9; Req(h, 2).Start = DateTime.Today; }
        h.Login("worker");
        h.Phone.Tap(AppResources.btnSolicitudes);
        h.Phone.Tap("imgTipoBusqueda");
        h.Phone.Select("lstSolicitudes", 1);
        Assert.False(h.Shows("btnCancelarSolicitud"));
        Assert.Throws<ArgumentException>(() => h.Phone.Action("lstSolicitudes", 1, "Cancelar"));
        h.Phone.Action("lstSolicitudes", 2, "Cancelar");
        Prompt(h, "Cambio de planes", "Aceptar");
        h.Expect("Solicitud cancelada correctamente");
        Assert.Equal((9, 1), (Req(h, 2).State, Req(h, 1).State));
    }

    [Fact]
    public void WorkerListsNotesAndSendsOneToHisSupervisors()
    {
        using var h = Open("worker", AppResources.btnNotas);
        Assert.Contains("Necesito cambiar el turno del viernes", h.Screen);
        h.Phone.Select("lstSolicitudes", 1);
        Assert.True(h.Shows("btnRespuestasSolicitud"));
        h.Phone.Tap("btnNuevaSolicitud");
        Prompt(h, "Llegare tarde el lunes", "Enviar");
        h.Expect("Nota agregada correctamente.");
        var n = Note(h, 2);
        // A note the worker starts gets id 2, state 20 and StartedBy 0, and is sent to supervisor
        // 7.
        Assert.Equal(("00021", 20, 0), (n.Worker, n.State, n.StartedBy));
        Assert.Equal(new[] { 7 }, n.NextSupervisors);
        Assert.Contains("Llegare tarde el lunes", h.Screen);
    }

    [Fact]
    public void SupervisorSendsANoteToAllHisWorkersAndListsThem()
    {
        using var h = Open("supervisor", AppResources.btnNotasRevision);
        h.Phone.Tap("btnNuevaSolicitud");
        h.Phone.Pick("cboTrabajadores", "( TODOS )");
        h.Phone.Type("txtMensaje", "Reunion el martes");
        h.Phone.Tap("btnAceptar");
        h.Phone.Yes();
        h.Expect("Nota añadida correctamente");
        lock (h.Store)
            Assert.Equal(new[] { "00021", "00022", "00023", "00031" },
                h.Store.Notes.Where(n => n.Message == "Reunion el martes" && n.StartedBy == 7).Select(n => n.Worker).OrderBy(w => w));
        h.Phone.Tap("btnTodas");
        Assert.Contains("Pablo Sanz | ", h.Screen);
        Assert.Contains("Necesito cambiar el turno del viernes", h.Screen);
    }

    [Fact]
    public void ReadingANoteThreadMarksItRead()
    {
        using var h = Open("worker", AppResources.btnNotas);
        Assert.Contains("(2 Mensajes / 1 Pendientes)", h.Screen);
        // The menu action opens the thread. Reading the single reply from user 7 marks it read on
        // the server.
        h.Phone.Action("lstSolicitudes", 1, "Respuestas");
        Assert.IsType<Notas_info>(h.Page);
        Assert.Contains("Hablalo con el jefe de turno", h.Screen);
        Assert.True(Note(h, 1).Replies.Single().Read);
    }

    [Fact]
    public void SupervisorRepliesAndClosesTheConversation()
    {
        using var h = Open("supervisor", AppResources.btnNotasRevision);
        h.Phone.Select("lstSolicitudes", 1);
        h.Phone.Tap("btnReplicarSolicitud");
        _ = h.Screen;
        // The reply prompt holds two elements counted from the screen read just before: the text
        // entry, then the switch that closes the conversation. Once closed, the note is in state
        // 21 and offers no reply, either as a button or in the row's actions.
        h.Phone.Type("1", "Hablamos en persona");
        h.Phone.Toggle("2");
        h.Phone.Tap("Enviar");
        h.Expect("Respuesta agregada correctamente.");
        var n = Note(h, 1);
        Assert.Equal((21, "Hablamos en persona", true), (n.State, n.Replies.Last().Text, n.Replies.Last().BySupervisor));
        h.Phone.Select("lstSolicitudes", 1);
        Assert.False(h.Shows("btnReplicarSolicitud"));
        Assert.Throws<ArgumentException>(() => h.Phone.Action("lstSolicitudes", 1, "Replicar"));
    }
}
