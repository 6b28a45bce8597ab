// The harness every job test starts from: the back-office server stand-in in-process on a free
// loopback port with a fresh copy of the seed, a fresh phone home folder (OBLEVEX_HOME), and
// `new App()` started through the phone stand-in's driver. Its helpers walk the app's own path as a
// user does (consent, server address, login), so each test goes through the program as it is joined.
using Microsoft.AspNetCore.Builder;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using ObleVex.Code;
using ObleVex.Device;
using ObleVex.Forms.Resx;
using ObleVex.Server;
using ObleVex.Views;
using Xamarin.Forms;
using Xunit;
using Xunit.Sdk;

// Xamarin.Forms keeps its state in statics: one app at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ObleVex.Tests;

public sealed class Harness : IDisposable
{
    readonly WebApplication server;

    /// <summary>Starts the server and the phone with the app on its first screen.</summary>
    public Harness()
    {
        Home = Directory.CreateTempSubdirectory("oblevex-").FullName;
        var seed = Path.Combine(Home, "seed.json");
        File.Copy(Store.DefaultSeedPath(), seed);
        server = ServerApp.Create(new[] { "--urls", "http://127.0.0.1:0" }, seed);
        server.Start();
        ServerUrl = server.Urls.First();
        Store = server.Services.GetRequiredService<Store>();

        // A phone with its GPS on (at the seed's main door) and a fingerprint sensor.
        Phone = new Phone(Path.Combine(Home, "phone"), Output);
        Phone.Gps(41.3851, 2.1734);
        Plugin.Fingerprint.CrossFingerprint.Available = true;
        Phone.Start();
    }

    /// <summary>The server's data; lock it while reading it from a test.</summary>
    public Store Store { get; }
    /// <summary>The server's address, e.g. http://127.0.0.1:41235, as the user types it.</summary>
    public string ServerUrl { get; }
    /// <summary>A temp folder for this test: the seed copy and the phone's home.</summary>
    public string Home { get; }
    /// <summary>The driver: Tap, Type, Toggle, Pick, Select, Action, Yes/No/Answer, Back, Menu, sensors.</summary>
    public Phone Phone { get; }
    /// <summary>Everything the phone printed besides screens (dialogs, opened addresses).</summary>
    public StringWriter Output { get; } = new();

    /// <summary>The page on screen (top modal, else the detail page shown).</summary>
    public Page Page => Phone.OnLoop(() => Phone.CurrentPage());
    /// <summary>The screen as the console prints it, dialog included.</summary>
    public string Screen => Phone.Screen();
    /// <summary>The dialog waiting for an answer, null when none.</summary>
    public string Dialog => Phone.PendingDialog;

    /// <summary>Whether the element of this x:Name on the page shown is on screen (it and its parents visible).</summary>
    public bool Shows(string name) => Phone.OnLoop(() =>
    {
        var element = (Phone.CurrentPage() as Element)?.FindByName<Element>(name);
        for (var e = element; e != null && e is not Xamarin.Forms.Page; e = e.Parent)
            if (e is VisualElement { IsVisible: false }) return false;
        return element != null;
    });

    /// <summary>Runs code on the app's main thread, then lets the app finish what it started.</summary>
    public void OnLoop(Action action) { Phone.OnLoop(action); Phone.RunUntilIdle(); }
    public T OnLoop<T>(Func<T> func) { var result = Phone.OnLoop(func); Phone.RunUntilIdle(); return result; }

    /// <summary>The app's GPS timer ticks (every 45 s from the login page on): it reads the phone's fix now.</summary>
    public void GpsTimerTick() => OnLoop(() => { _ = AppUtilities.Refresh_posicion(); });

    /// <summary>Opens a page by its menu id as the app's dispatcher does (also ids no button carries).</summary>
    public void Open(int id, string arg = "") => OnLoop(() => Principal_controllers.OpenFormInMainFromId(id, arg));

    /// <summary>Fails with the screen unless the dialog shown contains the text; then closes it with its first button.</summary>
    public void Expect(string text)
    {
        var dialog = Dialog;
        if (dialog == null || !dialog.Contains(text)) throw new XunitException($"Expected a dialog with \"{text}\"; the screen is:\n{Screen}");
        Phone.Yes();
    }

    /// <summary>First start: accepts the data-protection notice (switch, then Continuar).</summary>
    public void Accept()
    {
        CloseVersionCheckErrors();
        Phone.Toggle("chkAcepto");
        Phone.Tap("btnAceptacion");
        CloseVersionCheckErrors();
    }

    // With no server address yet, the login page's version check at each load ends in an "ERROR: ..." alert.
    void CloseVersionCheckErrors()
    {
        while (Dialog?.Contains("ERROR: ") == true) Phone.Yes();
    }

    /// <summary>Gives the login page this server's address: consent if asked, the server panel
    /// (through "Configurar..." when the login panel shows), the address, OK and its message.</summary>
    public void Connect()
    {
        if (Shows("panel_aceptacion")) Accept();
        CloseVersionCheckErrors();
        if (!Shows("panel_ws")) Phone.Tap(AppResources.ConfigurarServidor);
        Phone.Type("txtURL", ServerUrl);
        Phone.Tap("btnAceptar");
        Expect("Conexión realizada correctamente");
    }

    /// <summary>Logs in from the login page (connecting first when needed) as a user types it; the
    /// password defaults to the seed's. Declines the fingerprint offer. Fails while the login page stays.</summary>
    public void Login(string user, string password = null)
    {
        if (!Shows("panel_login")) Connect();
        Phone.Type("txtUser", user);
        Phone.Type("txtPass", password ?? Store.FindUser(user).Password);
        Phone.Tap("btnAcceder");
        if (Dialog?.Contains(AppResources.WantToUseBioMetrics) == true) Phone.No();
        if (Page is LoginPage) throw new XunitException($"Login as {user} failed; the screen is:\n{Screen}");
    }

    /// <summary>Stops the server, as when it goes out of reach.</summary>
    public void StopServer() => server.StopAsync().GetAwaiter().GetResult();

    public void Dispose()
    {
        Phone.Dispose();
        server.StopAsync().GetAwaiter().GetResult();
        ((IDisposable)server).Dispose();
        try { Directory.Delete(Home, true); } catch (IOException) { }
    }
}
