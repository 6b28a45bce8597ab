// Project tasks (405, 406, the task entry page), bookings in their demo mode (997, 996) and the
// transit yard (998), from the start as a user goes.
using ObleVex.Forms.Resx;
using ObleVex.Server;
using ObleVex.ViewModels;
using ObleVex.Views.General;
using ObleVex.Views.Project;
using ObleVex.Views.Reservas;
using ObleVex.Views.Transito;
using Xunit;

namespace ObleVex.Tests;

/// <summary>
/// Each test builds its own Harness, either through Worker or directly, and disposes it with using.
/// Tests that change the server's data do it inside a lock on Store, because the in-process server
/// reads and writes the same objects.
/// </summary>
public class ProjectTests
{
    // The seed's worker has task 1 (Web corporativa-Analisis) closed two days ago and task 2
    // (App de pedidos-Desarrollo) open since yesterday.
    static Harness Worker(string modules = null)
    {
        // Null keeps the worker's modules from the seed. Otherwise the module string is written
        // into the server's user before Login runs.
        var h = new Harness();
        if (modules != null) lock (h.Store) h.Store.FindUser("worker").Modules = modules;
        h.Login("worker");
        return h;
    }

    /// <summary>
    /// Single throws when the id is missing or appears twice, so a task the app never created fails
    /// the test here. The lock matches Harness's rule for reading Store.
    /// </summary>
    static ProjectTask Task(Harness h, int id) { lock (h.Store) return h.Store.ProjectTasks.Single(t => t.Id == id); }

    /// <summary>
    /// Reaches the entry page the way a user does, through the production list's new-task button.
    /// Later steps expect EntradaTareasPage on screen.
    /// </summary>
    static void OpenEntryPage(Harness h)
    {
        h.Phone.Tap(AppResources.btnProduccion);
        h.Phone.Tap("btnNuevaTarea");
        Assert.IsType<EntradaTareasPage>(h.Page);
    }

    [Fact]
    public void OpenTasksShowWithTheirTimeAndOneIsFinished()
    {
        using var h = Worker();
        h.Phone.Tap(AppResources.btnProduccion);
        Assert.IsType<ProjectListPage>(h.Page);
        Assert.Contains("App de pedidos-Desarrollo", h.Screen);
        Assert.Contains("Web corporativa-Analisis | 02:30:00", h.Screen);
        // Task 2 is the worker's only open task in the seed, so it owns the single Fin button. Yes
        // confirms, Expect closes the OK alert, and the last checks cover both the server record
        // and the screen.
        h.Phone.Tap("Fin");
        h.Phone.Yes();
        h.Expect(AppResources.OperacionOK);
        Assert.NotNull(Task(h, 2).End);
        Assert.DoesNotContain("(button) Fin", h.Screen);
    }

    [Fact]
    public void TaskListShowsTheTasksStartedBetweenTheDates()
    {
        using var h = Worker();
        h.Phone.Tap(AppResources.btnProduccionList);
        Assert.IsType<MarcajesProjectListPage>(h.Page);
        // With the start set to yesterday, task 2 (opened yesterday) is listed and task 1 is not,
        // since it closed two days ago.
        h.Phone.Date("fechaIni", DateTime.Today.AddDays(-1));
        h.Phone.Tap("btnBuscar");
        Assert.Contains("App de pedidos-Desarrollo", h.Screen);
        Assert.DoesNotContain("Web corporativa", h.Screen);
    }

    [Fact]
    public void SupervisorListsTheTasksOfAllWorkersByName()
    {
        using var h = new Harness();
        h.Login("supervisor");
        h.Phone.Tap(AppResources.btnProduccionList);
        h.Phone.Pick("cboTrabajadores", "Todos");
        h.Phone.Date("fechaIni", DateTime.Today.AddDays(-2));
        h.Phone.Tap("btnBuscar");
        // The names are read from the view model rather than the screen, so both the order and the
        // exact text are compared. The same worker appears twice because two of his tasks fall in
        // the range.
        var list = h.OnLoop(() => ((MarcajesProjectListVM)h.Page.BindingContext).Marcajes.Select(m => m.Nombre).ToList());
        Assert.Equal(new[] { "Luis Garcia", "( Ana Perez )", "Luis Garcia" }, list);
    }

    [Fact]
    public void NewTaskEntryStartsAndStopsATaskThatThenShowsInTheList()
    {
        using var h = Worker();
        OpenEntryPage(h);
        h.Phone.Type("txtCampo01", "P100");
        h.Phone.Pick("cboCampo02", "Pruebas");
        h.Phone.Pick("cboIncidencias", "Formacion");
        h.Phone.Tap("btnInicioTarea");
        Assert.Contains("creado correctamente", h.Screen);
        // The new task is expected as id 4, the next one after the seed's tasks. Its first two
        // fields hold the typed project code and "T03", the code behind the picked "Pruebas". The
        // picked incident is stored as 3.
        var task = Task(h, 4);
        Assert.Equal(new[] { "P100", "T03" }, task.Fields.Take(2));
        Assert.Equal(3, task.Incident);
        Assert.Null(task.End);

        // Going back and refreshing makes the list reload, so the new task shows. The entry page
        // is then reopened to stop it with the same project and task. Only task 4 gets an end;
        // task 2 stays open.
        h.Phone.Back();
        h.Phone.Tap("btnRefresh");
        Assert.Contains("Web corporativa-Pruebas", h.Screen);
        h.Phone.Tap("btnNuevaTarea");
        h.Phone.Type("txtCampo01", "P100");
        h.Phone.Pick("cboCampo02", "Pruebas");
        h.Phone.Tap("btnFinTarea");
        Assert.NotNull(Task(h, 4).End);
        Assert.Null(Task(h, 2).End);
    }

    [Fact]
    public void EntryFieldLevelsComeFromIniUpToTheFirstListLevel()
    {
        using var h = Worker();
        OpenEntryPage(h);
        // Level 1 is typed text (no list maintained), level 2 the first level kept as a list.
        Assert.True(h.Shows("txtCampo01") && h.Shows("cboCampo02"), h.Screen);
        Assert.False(h.Shows("cboCampo01") || h.Shows("txtCampo02") || h.Shows("txtCampo03") || h.Shows("cboCampo03"));
        Assert.Contains("Proyecto", h.Screen);
        Assert.Contains("Tarea", h.Screen);

        // With no level kept as a list, every configured level is typed text and the page still opens.
        lock (h.Store) h.Store.ProjectIni.Single(i => i.Number == 2).Maintenance = false;
        // Going back and tapping again rebuilds the entry page, so it reads the levels after the
        // server-side change above.
        h.Phone.Back();
        h.Phone.Tap("btnNuevaTarea");
        Assert.IsType<EntradaTareasPage>(h.Page);
        Assert.True(h.Shows("txtCampo01") && h.Shows("txtCampo02"), h.Screen);
        Assert.False(h.Shows("cboCampo02") || h.Shows("txtCampo03"));
    }

    [Fact]
    public void WithoutTheProjectModuleTheEntryPageRunsOnItsDemoLevels()
    {
        // "$PRE$" replaces the worker's modules, so the project module is absent. The final Pick
        // fails unless the demo list offers "Proyecto Sur".
        using var h = Worker("$PRE$");
        OpenEntryPage(h);
        Assert.True(h.Shows("cboCampo01"), h.Screen);
        Assert.False(h.Shows("txtCampo01") || h.Shows("cboCampo02"));
        h.Phone.Pick("cboCampo01", "Proyecto Sur");
    }

    [Fact]
    public void EntryPageReopensTheLastClosedTaskThenClosesAllOpenOnes()
    {
        using var h = Worker();
        OpenEntryPage(h);
        // Reopen names the most recently closed task in its confirmation and clears its end on
        // Yes. Close-all then lists every open task, one per line; the "\r" is stripped so the
        // check holds with either line ending. After that, closing one task finds none.
        h.Phone.Tap("btnReabrirTarea");
        Assert.Contains("Web corporativa-Analisis", h.Dialog);
        h.Phone.Yes();
        Assert.Null(Task(h, 1).End);

        h.Phone.Tap("btnCerrarTareas");
        Assert.Contains("Web corporativa-Analisis\nApp de pedidos-Desarrollo", h.Dialog.Replace("\r", ""));
        h.Phone.Yes();
        Assert.NotNull(Task(h, 1).End);
        Assert.NotNull(Task(h, 2).End);

        h.Phone.Tap("btnCerrarTarea");
        h.Expect("No se han encontrado tareas.");
    }

    [Fact]
    public void BookingsInDemoModeListBookViewAndShowThePlan()
    {
        using var h = Worker();
        h.Phone.Tap(AppResources.btnReservas);
        h.Phone.Tap("Parking Barcelona");
        Assert.IsType<ReservasListPage>(h.Page);
        // Row 2 opens a booking that is already taken. The new booking's button label includes the
        // resource picked through the slot, type and zone filters. Because demo mode answers with
        // two alerts in a row, Expect runs twice.
        h.Phone.Select("lstReservas", 2);
        Assert.IsType<ReservaInfo>(h.Page);
        Assert.Contains("Reservada", h.Screen);
        h.Phone.Tap("btnSalir");

        h.Phone.Tap("btnNuevaReserva");
        h.Phone.Pick("btnSelectFranja", "Mañana");
        h.Phone.Pick("btnSelectTipo", "Coche Eléctrico");
        h.Phone.Pick("btnSelectZona", "Sótano -1");
        h.Phone.Select("lstRecursos", 1);
        h.Phone.Tap("Reservar 'Z02P006'");
        h.Expect(AppResources.RecursoAddReservaIsDemo);
        h.Expect("OK");
        Assert.IsType<ReservasListPage>(h.Page);

        h.Phone.Tap("btnNuevaReserva");
        h.Phone.Tap("lblVerPlano");
        Assert.IsType<ImageZoomPage>(h.Page);
        // An empty Errors list shows that opening the plan raised nothing on the phone.
        Assert.Empty(h.Phone.Errors);
    }

    [Fact]
    public void BookingAdminFiltersByZoneAndTheMainPageOpensByItsId()
    {
        using var h = Worker();
        h.Phone.Tap(AppResources.btnReservas);
        h.Phone.Tap("Admin");
        Assert.IsType<ReservasSup>(h.Page);
        h.Phone.Pick("btnSelectZona", "Sótano -1");
        h.Phone.Tap(AppResources.Vaciar);
        Assert.Empty(h.Phone.Errors);

        // Open(996) goes through the dispatcher by id, with no button involved, and must land on
        // the booking list.
        h.Open(996);
        Assert.IsType<ReservasListPage>(h.Page);
        Assert.Contains("Z01P001", h.Screen);
    }

    [Fact]
    public void TransitYardListsFiltersByPhaseAndWarehouseAndShowsATransit()
    {
        using var h = Worker();
        h.Open(998);
        Assert.IsType<TransitoListPage>(h.Page);
        // Row 2 is a transit whose screen shows plate 8793KGP, its cargo and a table of its
        // phases.
        h.Phone.Select("lstMarcajes", 2);
        Assert.IsType<TransitoInfoPage>(h.Page);
        Assert.Contains("8793KGP", h.Screen);
        Assert.Contains("Naranjas", h.Screen);
        Assert.Contains("| Peso |", h.Screen); // its phase history
        h.Phone.Back();

        // Filters stack: the phase filter keeps 1712HVK and drops 2565XDJ, and the warehouse
        // filter then leaves 1582GYH. Vaciar clears only the warehouse, so 1712HVK comes back
        // while the phase filter stays.
        h.Phone.Pick("btnSelectFase", "Carga");
        Assert.DoesNotContain("2565XDJ", h.Screen);
        Assert.Contains("1712HVK", h.Screen);
        h.Phone.Pick("btnSelectAlmacen", "Aragon 2C");
        Assert.DoesNotContain("1712HVK", h.Screen);
        Assert.Contains("1582GYH", h.Screen);
        h.Phone.Tap(AppResources.Vaciar); // the warehouse
        Assert.Contains("1712HVK", h.Screen);
    }
}
