// Doors, access list, occupancy, access clock-in and guard rounds, from the menu as a user goes.
using ObleVex.UtilitiesLayer.Code;
using ObleVex.Views.Accesos;
using ObleVex.Views.Marcajes;
using Xamarin.Forms;
using Xunit;

namespace ObleVex.Tests;

public class AccessTests
{
    static List<ObleVex.Server.ClockIn> Accesses(Harness h, string worker)
    {
        lock (h.Store) return h.Store.ClockIns.Where(c => c.App == "ACC" && c.Worker == worker && c.Time.Date == DateTime.Today).ToList();
    }

    [Fact]
    public void DoorIsOpenedAndRecordedAsAnAccess()
    {
        using var h = new Harness();
        h.Login("supervisor");
        h.Phone.Tap("Apertura Puertas");
        Assert.Contains("Puerta comedor", h.Screen);
        h.Phone.Tap("6"); // the button of the second door
        h.Expect("Operación realizada correctamente");
        Assert.Equal("2", Assert.Single(Accesses(h, "00012")).Terminal);
    }

    // The guard must use GPS: each door is opened only within its distance, and without a fix none.
    [Fact]
    public void DoorBeyondItsDistanceOrWithoutGpsIsRefused()
    {
        using var h = new Harness();
        h.Login("guard");
        h.Phone.Gps(41.3858, 2.1738);
        h.Phone.Tap("Apertura Puertas");
        Assert.Contains("Entrada principal | 85 m (máx. 50 m)", h.Screen);
        h.Phone.Tap("4");
        h.Expect("superar la distancia máxima");
        Assert.Empty(Accesses(h, "00024"));
        h.Phone.Tap("6");
        h.Expect("Operación realizada correctamente");
        Assert.Single(Accesses(h, "00024"));

        h.Phone.GpsOff();
        var list = h.OnLoop(() => { var l = h.Page.FindByName<ListView>("lstPuertas"); l.BeginRefresh(); return l; });
        while (h.Dialog?.Contains("GPS") == true) h.Phone.Yes();
        Assert.False(list.IsRefreshing);
        Assert.Contains("Puerta comedor | Sin posición GPS", h.Screen);
        h.Phone.Tap("6");
        h.Expect("superar la distancia máxima");
        Assert.Single(Accesses(h, "00024"));
    }

    [Fact]
    public void SupervisorListsTheAccessesOfAllWorkers()
    {
        using var h = new Harness();
        h.Login("supervisor");
        h.Open(201);
        h.Phone.Pick("cboTrabajadores", "Todos");
        h.Phone.Date("fechaIni", DateTime.Today.AddDays(-1));
        h.Phone.Tap("Buscar");
        Assert.Contains($"{DateTime.Today.AddDays(-1):dd/MM/yyyy} 17:31 | Luis Garcia", h.Screen);
    }

    [Fact]
    public void SupervisorChangesTheOccupancyOfAZone()
    {
        using var h = new Harness();
        h.Login("supervisor");
        h.Phone.Tap("Aforo");
        Assert.Contains("Comedor | SEMI-COMPLETO | 90% | 45/50", h.Screen);
        h.Phone.Tap("config.png");
        Assert.Contains("Comedor | 45/50", h.Screen);
        h.Phone.Tap("7"); // Comedor: change the maximum
        Assert.Contains("Introduce el nuevo valor", h.Screen);
        h.Phone.Type("1", "60");
        h.Phone.Tap("Ok");
        h.Expect("Operación OK");
        Assert.Contains("Comedor | 45/60", h.Screen);
        h.Phone.Tap("6"); // Comedor: change the current number
        Assert.Contains("Introduce el nuevo valor", h.Screen);
        h.Phone.Type("1", "30");
        h.Phone.Tap("Ok");
        h.Expect("Operación OK");
        Assert.Contains("Comedor | 30/60", h.Screen);
        // Text that is no whole number changes nothing, for either value.
        h.Phone.Tap("7");
        _ = h.Screen;
        h.Phone.Type("1", "sesenta");
        h.Phone.Tap("Ok");
        h.Expect("No se ha realizado el cambio.");
        _ = h.Screen;
        h.Phone.Tap("6");
        _ = h.Screen;
        h.Phone.Type("1", "99999999999");
        h.Phone.Tap("Ok");
        h.Expect("No se ha realizado el cambio.");
        Assert.Empty(h.Phone.Errors);
        lock (h.Store) Assert.Equal((30, 60), h.Store.Zones.Where(z => z.Name == "Comedor").Select(z => (z.Current, z.Max)).Single());
    }

    [Fact]
    public void WithoutTheOccupancyModuleTheDemoPageOpens()
    {
        using var h = new Harness();
        h.Login("integrator");
        h.Open(400);
        Assert.IsType<AforoPageDEMO>(h.Page);
    }

    [Fact]
    public void AccessClockInOpenedById151StoresAnAccess()
    {
        using var h = new Harness();
        h.Login("worker");
        h.Open(151);
        Assert.IsType<FrmIntroMarcajes>(h.Page);
        h.GpsTimerTick();
        h.Phone.Tap("btnEnviar");
        Assert.Contains("creado", h.Screen);
        Assert.Equal(AppBase.DeviceId, Assert.Single(Accesses(h, "00021")).Terminal);

        // A session lost for good (the password was changed elsewhere): the page still opens.
        lock (h.Store) { h.Store.FindUser("worker").Password = "otra1"; h.Store.Sessions.Clear(); }
        h.Phone.Back();
        h.Open(151);
        Assert.IsType<FrmIntroMarcajes>(h.Page);
        Assert.Empty(h.Phone.Errors);
    }

    static void StartNightRound(Harness h)
    {
        h.Login("worker");
        h.Phone.Tap("Rondas");
        h.Phone.Pick("cboRondas", "Ronda de noche");
        h.Phone.Tap("Iniciar");
        h.Phone.Yes();
        Assert.Contains("cboHorasPaso: (22:00) Porteria", h.Screen);
    }

    // The points are visited in their order: a QR code, an NFC tag (its serial read as the decimal
    // of the reversed bytes), then a GPS point; after the last one the round may be finished.
    [Fact]
    public void GuardWalksTheRoundInOrderAndFinishesIt()
    {
        using var h = new Harness();
        StartNightRound(h);
        h.Phone.Tap("Leer código QR");
        h.Phone.Scan("P1");
        h.Expect("Punto leído correctamente");
        Assert.Contains("cboHorasPaso: (22:15) Almacen", h.Screen);

        h.Phone.Timeout = TimeSpan.FromSeconds(1); // the reader page waits for a tag
        h.Phone.Tap("Leer código NFC");
        h.Phone.Timeout = TimeSpan.FromSeconds(20);
        h.Phone.Nfc("04A1B2C3");
        h.Expect("Punto leído correctamente");
        Assert.Contains("cboHorasPaso: (22:30) Parking", h.Screen);
        // A send the guard cancels keeps the point, and the round goes on from it.
        h.Phone.Tap("Enviar");
        h.Phone.No();
        Assert.Null(h.Dialog);
        Assert.Contains("cboHorasPaso: (22:30) Parking", h.Screen);

        h.Phone.Type("txtComentario", "Todo correcto");
        h.Phone.Tap("Enviar");
        h.Expect("¿ Desea generar un marcaje");
        h.Expect("¿ Desea finalizar la ronda ?");
        Assert.True(h.Shows("panel_iniciar"), h.Screen);
        lock (h.Store)
        {
            Assert.Equal(new[] { "P1", "3283263748", "P3" }, h.Store.RoundCheckIns.OrderBy(c => c.Order).Select(c => c.Checkpoint));
            var last = h.Store.RoundCheckIns.Last();
            Assert.Equal(("Todo correcto", 41.3851), (last.Comment, double.Parse(last.Latitude)));
        }
    }

    // With the server out of reach when the page loads, a send fails on the page and the app goes on.
    [Fact]
    public void RoundPageWithoutItsServerStillHandlesASend()
    {
        using var h = new Harness();
        StartNightRound(h);
        h.Phone.Back();
        h.StopServer();
        h.Phone.Tap("Rondas");
        h.Expect("Error al obtener los datos");
        h.Phone.Tap("Enviar");
        h.Expect("¿ Desea generar un marcaje");
        Assert.Contains("al crear el marcaje", h.Screen);
        Assert.Empty(h.Phone.Errors);
    }

    [Fact]
    public void WrongCheckpointCodeIsRefused()
    {
        using var h = new Harness();
        StartNightRound(h);
        h.Phone.Tap("Leer código QR");
        h.Phone.Scan("P3");
        h.Expect("El código leído es incorrecto");
        Assert.Contains("(button) Enviar (disabled)", h.Screen);
        lock (h.Store) Assert.Empty(h.Store.RoundCheckIns);
    }

    [Fact]
    public void SosIsReportedAsSent()
    {
        using var h = new Harness();
        StartNightRound(h);
        h.Phone.Tap("SOS");
        h.Expect("Mensaje SOS enviado correctamente");
        lock (h.Store) Assert.Equal("00021", Assert.Single(h.Store.SosAlerts).Guard);
    }
}
