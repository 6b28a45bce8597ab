// Clock-ins from the start as a user goes: the list and its change requests, clocking in now, a
// supervisor clocking in a worker, daily totals, the emergency roll call, fingerprint enrolment and
// the month agenda, with the server's store checked after each.
using ObleVex.Forms.Resx;
using ObleVex.Server;
using ObleVex.Views.Marcajes;
using ObleVex.Views.MediosAcceso;
using Xamarin.Forms;
using Xunit;

namespace ObleVex.Tests;

public class ClockInTests
{
    // The seed: yesterday 00021 (worker, Luis Garcia) clocked E 08:02, S 14:05, E 15:00 (incident
    // 1 Medico), S 17:30; the supervisor (user 7) has 00021, 00022, 00023 and 00031 (company 2).
    static readonly DateTime Yesterday = DateTime.Today.AddDays(-1);

    static List<ClockIn> Today(Harness h, string worker)
    {
        lock (h.Store) return h.Store.ClockIns.Where(c => c.Worker == worker && c.App == "PRE" && c.Time.Date == DateTime.Today).ToList();
    }

    // The fingerprint capture and the clock tick on timers: let them run until done.
    static void Until(Harness h, Func<bool> done)
    {
        for (int i = 0; i < 100 && !done(); i++) { Thread.Sleep(100); h.Phone.RunUntilIdle(); }
        Assert.True(done(), h.Screen);
    }

    static Harness ListFrom(string user, DateTime from)
    {
        var h = new Harness();
        h.Login(user);
        h.Phone.Tap(AppResources.btnMarcajes);
        h.Phone.Date("fechaIni", from);
        return h;
    }

    [Fact]
    public void SupervisorListsAWorkersClockInsWithIncidentNames()
    {
        using var h = ListFrom("supervisor", Yesterday);
        h.Phone.Pick("cboTrabajadores", "Luis Garcia");
        h.Phone.Tap("btnBuscar");
        Assert.Contains($"3. {Yesterday:dd/MM/yyyy} 15:00 | 1 - Medico", h.Screen);
        Assert.DoesNotContain("07:55", h.Screen); // another worker's
    }

    // "Todos" asks for every worker of the supervisor, the supervisor included, each row carrying
    // its own company and worker so the page can name it; another company's row is kept too.
    [Fact]
    public void SupervisorAllFilterListsEveryWorker()
    {
        using var h = ListFrom("supervisor", Yesterday);
        h.Phone.Pick("cboTrabajadores", "<< Todos >>");
        h.Phone.Tap("btnBuscar");
        var screen = h.Screen;
        Assert.Contains($"10. {Yesterday:dd/MM/yyyy} 18:00", screen);
        Assert.Contains($"{Yesterday:dd/MM/yyyy} 08:30", screen);
        Assert.Contains("1 - Medico", screen);
        Assert.DoesNotContain("11. ", screen);
    }

    [Fact]
    public void WorkerRequestsToChangeDeleteAndAddClockIns()
    {
        using var h = ListFrom("worker", Yesterday);
        h.Phone.Tap("btnBuscar");
        h.Phone.Action("lstMarcajes", 1, AppResources.Modificar);
        h.Phone.Time("cboHora", new TimeSpan(8, 0, 0));
        h.Phone.Pick("cboIncidencias", "3 - Formacion");
        h.Phone.Tap("btnEnviar");
        h.Expect(AppResources.SolEdiMarcaje_OK);
        h.Phone.Action("lstMarcajes", 2, AppResources.Eliminar);
        h.Phone.Yes();
        h.Expect(AppResources.SolDelMarcaje_OK);
        h.Phone.Tap("btnNuevoMarcaje");
        h.Phone.Date("cboFecha", Yesterday);
        h.Phone.Time("cboHora", new TimeSpan(20, 15, 0));
        h.Phone.Tap("imgSalida");
        h.Phone.Tap("btnEnviar");
        h.Expect(AppResources.SolEdiMarcaje_OK);

        lock (h.Store)
            Assert.Equal(new[] { "EDIT 1 08:00 E 3", "DELETE 2 14:05 S 0", "ADD 0 20:15 S 0" },
                h.Store.ClockInRequests.Select(r => $"{r.Kind} {r.ClockIn} {r.Time:HH:mm} {r.Type} {r.Incident}"));
        h.Phone.Tap("btnBuscar");
        var screen = h.Screen;
        Assert.Contains($"1. {Yesterday:dd/MM/yyyy} 08:02 | {AppResources.Sol_Est_Espera}", screen);
        Assert.Contains($"2. {Yesterday:dd/MM/yyyy} 14:05 | {AppResources.Sol_Est_Espera}", screen);
        Assert.Contains($"5. {Yesterday:dd/MM/yyyy} 20:15 | {AppResources.Sol_Est_Espera}", screen);
    }

    // Without GPS forced a clock-in still waits for the app's GPS timer to read a fix (every 45 s
    // from the login page on): a failed last reading refuses it; the list then holds the one sent.
    [Fact]
    public void WorkerClocksOutNowAndTheListHoldsIt()
    {
        using var h = new Harness();
        h.Login("worker");
        h.Phone.GpsOff();
        h.GpsTimerTick();
        h.Phone.Tap(AppResources.btnIntroMarcajes);
        h.Phone.Tap("btnEnviar");
        // The worker's clock-ins need no GPS, so a failed reading does not block them.
        Assert.Equal("NO", Assert.Single(Today(h, "00021")).Latitude);

        h.Phone.Back();
        h.Phone.Tap(AppResources.btnIntroMarcajes);
        h.Phone.Tap("btnSalida");
        h.Phone.Pick("cboIncidencias", "7 - Visita a cliente");
        h.Phone.Tap("btnEnviar");
        Assert.Contains(AppResources.MarcajeCreadoOk, h.Screen);
        var stored = Today(h, "00021").Single(c => c.Type == "S");
        Assert.Equal(("S", 7, "NO", false), (stored.Type, stored.Incident, stored.Latitude, stored.Remote));

        h.Phone.Menu();
        h.Phone.Select("ListViewMenu", 2);
        h.Phone.Tap("btnBuscar");
        Assert.Contains($"2. {stored.Time:dd/MM/yyyy HH:mm} | 7 - Visita a cliente", h.Screen);
    }

    [Fact]
    public void IntegratorClocksInTeleworking()
    {
        using var h = new Harness();
        h.Login("integrator");
        h.Phone.Tap(AppResources.btnIntroMarcajes);
        h.Phone.Toggle("chkTeletrabajo");
        h.GpsTimerTick();
        h.Phone.Tap("btnEnviar");
        var stored = Assert.Single(Today(h, "00031"));
        Assert.Equal(("E", true), (stored.Type, stored.Remote));
    }

    // A profile that forces GPS: with no fix the page shows its message and opens not; with one
    // the clock-in carries the position.
    [Fact]
    public void ForcedGpsClockInNeedsAFix()
    {
        using var h = new Harness();
        lock (h.Store) h.Store.FindUser("worker").ForceGps = true;
        h.Login("worker");
        h.Phone.GpsOff();
        h.Phone.Tap(AppResources.btnIntroMarcajes);
        h.Expect(AppResources.GPS_NotEnabled);
        Assert.IsNotType<FrmIntroMarcajes>(h.Page);

        h.Phone.Gps(41.3851, 2.1734);
        h.Phone.Tap(AppResources.btnIntroMarcajes);
        h.Phone.Tap("btnEnviar");
        var stored = Assert.Single(Today(h, "00021"));
        Assert.Equal(41.3851, double.Parse(stored.Latitude.Replace(',', '.'), System.Globalization.CultureInfo.InvariantCulture));
    }

    [Fact]
    public void SupervisorClocksInWorkersByIdNifListAndQr()
    {
        using var h = new Harness();
        h.Login("supervisor");
        h.Phone.Tap(AppResources.btnIntroMarcajesSup);
        h.Phone.Tap("imgTipoId");
        h.Phone.Type("txtIdTrab", "21");
        h.Phone.Tap("btnIdOK");
        h.Phone.Tap("btnEnviar");
        Assert.Contains("Marcaje creado correctamente con fecha/hora", h.Screen);
        Assert.Single(Today(h, "00021"));

        h.Phone.Tap("imgTipoNIF");
        h.Phone.Type("txtNIFTrab", "33333333p");
        h.Phone.Tap("btnNIFOK");
        h.Phone.Tap("imgSalida");
        h.Phone.Tap("btnEnviar");
        Assert.Equal("S", Assert.Single(Today(h, "00022")).Type);

        h.Phone.Tap("imgTipoBusqueda");
        h.Phone.Pick("cboTrabajador", "Marta Ruiz");
        h.Phone.Pick("cboIncidencias", "4 - Gestion externa"); // her company's incidents
        h.Phone.Tap("btnEnviar");
        var other = Assert.Single(Today(h, "00031"));
        Assert.Equal((2, 4), (other.Company, other.Incident));

        h.Phone.Tap("imgTipoQR");
        h.Phone.Tap("btnQR");
        h.Phone.Scan("1023");
        h.Expect("Carmen Lopez (00023)");
        Assert.Single(Today(h, "00023"));
    }

    // The NFC reader reads on until cancelled; a tag is the decimal of its byte-reversed serial.
    [Fact]
    public void SupervisorClocksInAWorkerByNfc()
    {
        using var h = new Harness();
        h.Login("supervisor");
        h.Phone.Tap(AppResources.btnIntroMarcajesSup);
        h.Phone.Tap("imgTipoNFC");
        h.Phone.Timeout = TimeSpan.FromSeconds(2);
        h.Phone.Tap("btnNFC");
        h.Phone.Nfc("04D1E2F3");
        Until(h, () => Today(h, "00021").Count == 1);
        Assert.Empty(h.Phone.Errors);
    }

    [Fact]
    public void UnknownWorkerIsReported()
    {
        using var h = new Harness();
        h.Login("supervisor");
        h.Phone.Tap(AppResources.btnIntroMarcajesSup);
        h.Phone.Tap("imgTipoNIF");
        h.Phone.Type("txtNIFTrab", "99999999X");
        h.Phone.Tap("btnNIFOK");
        h.Expect("No se ha encontrado el trabajador");
        Assert.False(h.OnLoop(() => h.Page.FindByName<Button>("btnEnviar").IsEnabled));
    }

    [Fact]
    public void DailyTotalsAreSummedFromTheDaysClockIns()
    {
        using var h = new Harness();
        h.Login("worker");
        h.Phone.Tap(AppResources.btnMarcajesSEI);
        h.Phone.Date("fechaIni", Yesterday);
        h.Phone.Tap("btnBuscar");
        var theory = Yesterday.DayOfWeek is DayOfWeek.Saturday or DayOfWeek.Sunday ? "00:00" : "08:00";
        Assert.Contains($"| {theory} | 08:33 | 06:03 | 00:00 | 02:30 | E 08:02 - S 14:05 - E 15:00 - S 17:30", h.Screen);
    }

    // People inside are those whose last clock-in today is an entry; a mark stays on the phone
    // when the page is left and opened again the same day.
    [Fact]
    public void EmergencyRollCallListsPeopleInsideAndKeepsMarks()
    {
        using var h = new Harness();
        lock (h.Store)
            foreach (var (worker, at, type) in new[] { ("00021", 8, "E"), ("00022", 8, "E"), ("00022", 9, "S") })
                h.Store.ClockIns.Add(new ClockIn { Id = 100 + at, Company = 1, Worker = worker, Time = DateTime.Today.AddHours(at), Type = type });
        h.Login("supervisor");
        h.Phone.Tap(AppResources.btnEmergencia);
        h.Phone.Pick("cboProgramaSel", "Advanced Press");
        h.Phone.Tap("btnBuscar");
        Assert.Contains($"1. Luis Garcia | {DateTime.Today:dd/MM/yyyy} 08:00 | P | Planta baja", h.Screen);
        Assert.DoesNotContain("Pablo Sanz", h.Screen);
        _ = h.Screen;
        h.Phone.Toggle("5");

        h.Phone.Tap("btnShowFilter");
        h.Phone.Pick("cboTipoSel", "No marcados");
        h.Phone.Tap("btnBuscar");
        Assert.DoesNotContain("Luis Garcia", h.Screen);

        h.Phone.Menu();
        h.Phone.Select("ListViewMenu", 4);
        h.Phone.Pick("cboProgramaSel", "Advanced Press");
        h.Phone.Pick("cboTipoSel", "Marcados");
        h.Phone.Tap("btnBuscar");
        Assert.Contains("Luis Garcia", h.Screen);
        Assert.Contains("(switch) : on", h.Screen);

        // A session lost for good (the password was changed elsewhere): the page still opens.
        lock (h.Store) { h.Store.FindUser("supervisor").Password = "otra1"; h.Store.Sessions.Clear(); }
        h.Phone.Menu();
        h.Phone.Select("ListViewMenu", 4);
        Assert.Contains("(MarcajesEmergenciaPage)", h.Screen);
        Assert.Empty(h.Phone.Errors);
    }

    [Fact]
    public void SupervisorEnrolsAWorkersFingerprintAndReadsTheNotice()
    {
        using var h = new Harness();
        h.Login("supervisor");
        h.Phone.Tap(AppResources.btnMediosAcceso);
        h.Phone.Pick("cboTerminales", "Huella recepcion");
        h.Phone.Pick("cboTrabajadores", "Luis Garcia");
        Assert.Equal("huella_no", h.OnLoop(() => ((FileImageSource)h.Page.FindByName<Image>("btnCapturarHuella").Source).File));
        h.Phone.Tap("btnCapturarHuella");
        h.Phone.Tap("btnIniciarLectura");
        Until(h, () => h.Dialog?.Contains("Huella 1 registrada correctamente") == true);
        lock (h.Store) Assert.True(h.Store.FindWorker(1, "00021").Fingerprints[0]);
        h.Phone.Answer("Aceptar");
        Assert.Equal("huella_ok", h.OnLoop(() => ((FileImageSource)h.Page.FindByName<Image>("btnCapturarHuella").Source).File));

        h.Phone.Tap("btnCapturarHuella");
        h.Phone.Tap("btnRPGD");
        Assert.IsType<frmMediosAccesoRGPD>(h.Page);
    }

    [Fact]
    public void SecondFingerprintRefusedByTheServerShowsAnError()
    {
        using var h = new Harness();
        h.Login("supervisor");
        h.Phone.Tap(AppResources.btnMediosAcceso);
        h.Phone.Pick("cboTerminales", "Huella recepcion");
        h.Phone.Pick("cboTrabajadores", "Luis Garcia");
        h.Phone.Tap("btnCapturarHuella");
        h.Phone.Tap("btnIniciarLectura");
        Until(h, () => h.Dialog?.Contains("Huella 1 registrada correctamente") == true);
        // The back office takes the terminal away, so it refuses the capture of fingerprint 2.
        lock (h.Store) h.Store.Terminals.RemoveAll(t => t.Name == "Huella recepcion");
        h.Phone.Answer("Iniciar Registro Huella 2");
        h.Expect(AppResources.OperacionNOOk);
        Assert.Empty(h.Phone.Errors);
    }

    [Fact]
    public void MonthAgendaOpensFromTheDispatcher()
    {
        using var h = new Harness();
        h.Login("worker");
        h.Open(990);
        Assert.IsType<frmAgendaMonthView>(h.Page);
        Assert.Contains("Noviembre", h.Screen);
        Assert.Empty(h.Phone.Errors);
        // 1 November 2023 is a Wednesday: header Monday first, one row a week, column 0 onwards.
        var days = h.OnLoop(() => h.Page.FindByName<ContentView>("oAgenda").FindByName<Grid>("oGrid").Children
            .Where(c => Grid.GetRow(c) > 0).Select(c => (((Label)c).Text, Grid.GetRow(c), Grid.GetColumn(c))).ToList());
        Assert.Equal(Enumerable.Range(1, 30).Select(d => d.ToString()), days.Select(d => d.Text));
        Assert.Contains(("1", 1, 2), days);
        Assert.Contains(("5", 1, 6), days);
        Assert.Contains(("6", 2, 0), days);
        Assert.Contains(("30", 5, 3), days);
    }
}
