// The first jobs, from the start as a user goes: consent, server address, login, language, main menu.
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.Views;
using ObleVex.Views.Config;
using Xunit;

namespace ObleVex.Tests;

/// <summary>
/// Each test creates and disposes its own Harness, and several tests read static settings such as
/// AdvConfig and AppBase.gUsuario right after the steps that should have set them.
/// </summary>
public class StartTests
{
    [Fact]
    public void FirstStartAsksConsentThenTheServerAddress()
    {
        using var h = new Harness();
        // Passing h.Screen as the message makes a failed check print the text of the current
        // screen.
        Assert.True(h.Shows("panel_aceptacion"), h.Screen);
        Assert.False(h.Shows("panel_login"));
        // Consent comes first: the login panel stays hidden until Accept, and RGPD_Aceptacion
        // being true after it shows the acceptance is stored.
        h.Accept();
        Assert.True(h.Shows("panel_ws"), h.Screen);
        Assert.True(AdvConfig.RGPD_Aceptacion);
    }

    [Fact]
    public void ServerAddressIsTestedAndSavedOnTheLoginPage()
    {
        using var h = new Harness();
        h.Accept();
        h.Phone.Type("txtURL", h.ServerUrl);
        // Testing and saving are separate taps: the test message comes first, then btnAceptar
        // saves, confirms and moves to panel_login, after which HostWSLabel holds the typed
        // address.
        h.Phone.Tap("Comprobar conexión");
        h.Expect("Prueba realizada correctamente");
        h.Phone.Tap("btnAceptar");
        h.Expect("Conexión realizada correctamente");
        Assert.True(h.Shows("panel_login"), h.Screen);
        Assert.True(h.Shows("lnkRecoveryPass"), h.Screen); // the server's API version (F998) is 1
        Assert.Equal(h.ServerUrl, AdvConfig.HostWSLabel);
    }

    [Fact]
    public void EmptyServerAddressGivesItsMessage()
    {
        using var h = new Harness();
        h.Accept();
        // txtURL was never typed here, so btnAceptar meets an empty address: its message appears,
        // the page stays on panel_ws and HostWS stays null or empty.
        h.Phone.Tap("btnAceptar");
        h.Expect("Por favor, indique la ruta de acceso al servicio web.");
        Assert.True(h.Shows("panel_ws"), h.Screen);
        Assert.True(string.IsNullOrEmpty(AdvConfig.HostWS));
    }

    [Fact]
    public void ServerAddressIsTestedAndSavedFromTheMenuGear()
    {
        using var h = new Harness();
        h.Login("worker");
        h.Phone.Menu();
        h.Phone.Tap("config.png");
        Assert.IsType<FrmConfig>(h.Page);
        // Clearing the field first checks that btnGuardar also refuses an empty address on this
        // page, before a real address is tested with btnProbarWS and saved; this path is checked
        // against HostWS, not HostWSLabel.
        h.Phone.Type("txtURL", "");
        h.Phone.Tap("btnGuardar");
        h.Expect("indique la ruta de acceso");
        h.Phone.Type("txtURL", h.ServerUrl);
        h.Phone.Tap("btnProbarWS");
        h.Expect(AppResources.PruebaCorrecta);
        h.Phone.Tap("btnGuardar");
        h.Expect(AppResources.GuardadoCorrectamente);
        Assert.Equal(h.ServerUrl, AdvConfig.HostWS);
    }

    [Fact]
    public void LoginWithUserAndPasswordShowsTheMenu()
    {
        using var h = new Harness();
        h.Connect();
        h.Phone.Type("txtUser", "worker");
        h.Phone.Type("txtPass", "worker1");
        // After the first successful password login a biometrics offer appears, and answering No
        // lets the login finish on PrincipalPage.
        h.Phone.Tap("Acceder");
        Assert.Contains(AppResources.WantToUseBioMetrics, h.Dialog);
        h.Phone.No();                                   // keep user and password
        Assert.IsType<PrincipalPage>(h.Page);
        Assert.Equal("Luis Garcia", AppBase.gUsuario.Nombre);
        Assert.Equal("worker", AdvConfig.NombreUsuario);
        // Store is read under lock(h.Store) to find a session whose user login is worker.
        lock (h.Store) Assert.Contains(h.Store.Sessions.Values, s => s.User.Login == "worker");
    }

    [Fact]
    public void RefusedLoginsShowTheirMessages()
    {
        using var h = new Harness();
        h.Connect();
        // All three refusals run on the same harness and page, so after each message the page must
        // still be LoginPage with btnAcceder shown for the next attempt.
        foreach (var (user, password, message) in new[] {
            ("worker", "wrong", "Usuario/Password Incorrecto"),
            ("nopassword", "x", "Usuario/Password no definidos"),
            ("nolicence", "nolic1", "No tiene licencia de acceso disponible") })
        {
            h.Phone.Type("txtUser", user);
            h.Phone.Type("txtPass", password);
            h.Phone.Tap("Acceder");
            h.Expect(message);
            Assert.IsType<LoginPage>(h.Page);
            Assert.True(h.Shows("btnAcceder"));
        }
    }

    [Fact]
    public void ChosenLanguageAppliesAtTheNextPage()
    {
        using var h = new Harness();
        h.Connect();
        // The confirmation is built from EstablecerIdiomaX with the language name and a newline;
        // the new labels are only checked once the next page, home, is opened.
        h.Phone.Tap("btnlang_en");
        h.Expect(string.Format(AppResources.EstablecerIdiomaX, "English", "\n"));
        h.Login("worker");
        h.Phone.Menu();
        h.Phone.Tap("home_up.png");
        Assert.Contains("(button) Rounds", h.Screen);
        h.Phone.Menu();
        h.Phone.Tap("logoff.png");
        h.Phone.Tap("btnlang_es");
        // The confirmation for going back to Spanish is expected in English, because English is
        // still the active language when it is shown.
        h.Expect("Set the app to Spanish");
        h.Login("worker");
        h.Phone.Menu();
        h.Phone.Tap("home_up.png");
        Assert.Contains("(button) Rondas", h.Screen);
    }

    [Fact]
    public void HomeGridShowsTheButtonsOfTheUsersModules()
    {
        using var h = new Harness();
        h.Login("worker");
        // The screen text is read once into a local, so both checks look at the same snapshot.
        var screen = h.Screen;
        Assert.Contains("(button) Rondas", screen);                  // $VIG$
        Assert.DoesNotContain("(button) Revisión Justificantes", screen); // supervisors only
        h.Phone.Tap("Información");
        Assert.IsType<ObleVex.Views.General.InfoPage>(h.Page);
    }

    [Fact]
    public void SideMenuOpensItsPagesHomeAndAbout()
    {
        using var h = new Harness();
        h.Login("worker");
        h.Phone.Menu();
        // Index 1 of ListViewMenu opens InfoPage; selecting it again after going home checks the
        // same entry still works a second time.
        h.Phone.Select("ListViewMenu", 1);                 // Información
        Assert.IsType<ObleVex.Views.General.InfoPage>(h.Page);
        h.Phone.Menu();
        h.Phone.Tap("home_up.png");
        Assert.IsType<PrincipalPage>(h.Page);
        h.Phone.Menu();
        h.Phone.Select("ListViewMenu", 1);                 // the same entry again
        Assert.IsType<ObleVex.Views.General.InfoPage>(h.Page);
        h.Phone.Menu();
        h.Phone.Tap("caras.png");
        Assert.IsType<AboutPage>(h.Page);
    }

    [Fact]
    public void LogOutReturnsToTheLoginPage()
    {
        using var h = new Harness();
        h.Login("worker");
        h.Phone.Menu();
        h.Phone.Tap("logoff.png");
        Assert.IsType<LoginPage>(h.Page);
        // Logging off clears AppBase.gUsuario, so nothing of the last user stays in the global.
        Assert.Null(AppBase.gUsuario);
        Assert.True(h.Shows("panel_login"), h.Screen);

        // The fingerprint offer was declined at the first login and is not asked again.
        h.Phone.Type("txtPass", "worker1");
        // Only txtPass is typed, so the test relies on the user name still being in txtUser after
        // logoff.
        h.Phone.Tap("btnAcceder");
        Assert.IsType<PrincipalPage>(h.Page);
    }
}
