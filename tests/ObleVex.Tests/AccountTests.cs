// The account jobs, from the start as a user goes: fingerprint login, two-factor code, password
// recovery and change, user information and the integrator home.
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.ViewModels;
using ObleVex.Views;
using ObleVex.Views.General;
using Xamarin.Forms;
using Xunit;

namespace ObleVex.Tests;

/// <summary>
/// Each test builds its own Harness and disposes it through using, drives the app through h.Phone,
/// and then reads h.Store inside lock (h.Store), as every store access here does.
/// </summary>
public class AccountTests
{
    // The code the server "mailed" for this purpose (it prints it on its console).
    static ObleVex.Server.IssuedCode Mailed(Harness h, string purpose)
    {
        // Store.Codes keeps every code that IssueCode added, in order, so Last returns the newest
        // code for the purpose; it throws if no such code was ever issued.
        lock (h.Store) return h.Store.Codes.Last(c => c.Purpose == purpose);
    }

    static string PasswordOf(Harness h, string login)
    {
        // FindUser trims the login and ignores case; an unknown login makes this throw on the null
        // user.
        lock (h.Store) return h.Store.FindUser(login).Password;
    }

    [Fact]
    public void FingerprintLoginEntersWithTheSensorAndAgainAtTheNextStart()
    {
        using var h = new Harness();
        h.Connect();
        h.Phone.Type("txtUser", "worker");
        h.Phone.Type("txtPass", "worker1");
        // Tapping the biometric link with a user and password typed logs in on the server first;
        // the menu only opens once Finger reports the sensor's answer.
        h.Phone.Tap("lblUseBiometrics");
        Assert.IsType<LoginPage>(h.Page);                 // logged in on the server, waiting for the finger
        h.Phone.Finger("ok");
        Assert.IsType<PrincipalPage>(h.Page);
        // A successful finger leaves useBiometric at 1, and the next start then shows the
        // fingerprint panel on its own; a denial sets it to 2, as the next test checks.
        Assert.Equal(1, AdvConfig.useBiometric);

        h.Phone.Menu();
        h.Phone.Tap("logoff.png");                        // the login page asks for the finger by itself
        Assert.True(h.Shows("panel_login_biometric"), h.Screen);
        h.Phone.Finger("ok");
        Assert.IsType<PrincipalPage>(h.Page);
    }

    [Fact]
    public void FingerprintDenialOffersUserAndPassword()
    {
        using var h = new Harness();
        h.Connect();
        h.Phone.Type("txtUser", "worker");
        h.Phone.Type("txtPass", "worker1");
        h.Phone.Tap("lblUseBiometrics");
        h.Phone.Finger("fail");
        h.Expect(AppResources.BiometricsNotAllowedDisp);
        Assert.IsType<LoginPage>(h.Page);
        Assert.True(h.Shows("panel_login"), h.Screen);
        Assert.False(h.Shows("panel_login_biometric"));
        Assert.Equal(2, AdvConfig.useBiometric);
    }

    [Fact]
    public void TwoFactorCodeOfTheLoginOpensTheMenu()
    {
        using var h = new Harness();
        h.Login("twofactor");
        Assert.IsType<frmDobleFactor>(h.Page);
        // The login reply asks for two-factor, so the app waits on frmDobleFactor until the code
        // that Store.IssueCode printed and kept is typed.
        h.Phone.Type("txtCodigo", Mailed(h, "two-factor").Code);
        Assert.IsType<PrincipalPage>(h.Page);
    }

    [Fact]
    public void TwoFactorCodeThatIsWrongOrExpiredIsRefused()
    {
        using var h = new Harness();
        h.Login("twofactor");
        var code = Mailed(h, "two-factor");
        // Issued codes are eight digits from 10000000 to 99999999, so this always types a code
        // different from the mailed one: if the mailed code is 12345678 it types 87654321,
        // otherwise 12345678.
        h.Phone.Type("txtCodigo", code.Code == "12345678" ? "87654321" : "12345678");
        h.Expect("No se ha encontrado el código o el tiempo ha expirado");
        Assert.IsType<frmDobleFactor>(h.Page);
        // The same correct code is typed again after its Expires is moved one second into the
        // past, so this refusal can only come from the expiry.
        lock (h.Store) code.Expires = DateTime.Now.AddSeconds(-1);
        h.Phone.Type("txtCodigo", code.Code);
        h.Expect("No se ha encontrado el código o el tiempo ha expirado");
        Assert.IsType<frmDobleFactor>(h.Page);
    }

    [Fact]
    public void PasswordIsRecoveredWithAMailedCodeBeforeAnyLogin()
    {
        using var h = new Harness();
        h.Connect();
        h.Phone.Type("txtUser", "worker");
        h.Phone.Tap("lnkRecoveryPass");
        Assert.IsType<frmPWDRecovery>(h.Page);
        Assert.True(h.Shows("txtUser"), h.Screen);
        h.Phone.Tap("btnChangePWD_user");
        h.Expect(AppResources.PWD_MessageSent);
        h.Phone.Type("txtCodigo", Mailed(h, "recovery").Code);
        h.Phone.Type("txtPassNew", "nueva55");
        // Mismatched new passwords are caught on the page with no dialog left open, and the page
        // keeps the code for the retry that follows.
        h.Phone.Type("txtPassNewRepeat", "nueva56");
        h.Phone.Tap("btnChangePWD_pwd");
        h.Expect(AppResources.PasswordNoCoincide);
        Assert.Null(h.Dialog);
        h.Phone.Type("txtPassNewRepeat", "nueva55");
        h.Phone.Tap("btnChangePWD_pwd");
        h.Expect(AppResources.PasswordChangedOK);
        Assert.IsType<LoginPage>(h.Page);
        Assert.Equal("nueva55", PasswordOf(h, "worker"));
        h.Login("worker", "nueva55");
        Assert.IsType<PrincipalPage>(h.Page);
    }

    [Fact]
    public void RecoveryRefusesAnUnknownUserAndACodeExpiredBeforeTheChange()
    {
        using var h = new Harness();
        h.Connect();
        h.Phone.Type("txtUser", "nobody");
        h.Phone.Tap("lnkRecoveryPass");
        h.Phone.Tap("btnChangePWD_user");
        h.Expect("Usuario no encontrado");
        Assert.True(h.Shows("btnChangePWD_user"), h.Screen);

        h.Phone.Type("txtUser", "worker");
        h.Phone.Tap("btnChangePWD_user");
        h.Expect(AppResources.PWD_MessageSent);
        var code = Mailed(h, "recovery");
        h.Phone.Type("txtCodigo", code.Code);
        // The code is typed while still valid and expires before the change is tapped, so the
        // expiry must be checked at the change itself.
        lock (h.Store) code.Expires = DateTime.Now.AddSeconds(-1);
        h.Phone.Type("txtPassNew", "nueva55");
        h.Phone.Type("txtPassNewRepeat", "nueva55");
        h.Phone.Tap("btnChangePWD_pwd");
        h.Expect("No se ha encontrado el código o el tiempo ha expirado");
        // A refused recovery leaves the seed password untouched.
        Assert.Equal("worker1", PasswordOf(h, "worker"));
    }

    [Fact]
    public void PasswordIsChangedFromInfoAndNeededAtTheNextLogin()
    {
        using var h = new Harness();
        h.Login("worker");
        h.Phone.Tap("Información");
        h.Phone.Tap(AppResources.CambiarPWD);
        Assert.IsType<FrmPWD>(h.Page);
        h.Phone.Type("txtPass", "worker1");
        h.Phone.Type("txtPassNew", "clave77");
        h.Phone.Type("txtPassNewRepeat", "clave77");
        h.Phone.Tap("btnChangePWD");
        h.Expect(AppResources.PasswordChangedOK);
        Assert.IsType<InfoPage>(h.Page);

        h.Phone.Menu();
        h.Phone.Tap("logoff.png");
        h.Phone.Type("txtPass", "worker1");
        h.Phone.Tap("btnAcceder");
        // After the change the old password no longer logs in; the Login that follows uses the new
        // one.
        h.Expect("Usuario/Password Incorrecto");
        h.Login("worker", "clave77");
        Assert.IsType<PrincipalPage>(h.Page);
    }

    // A supervisor changes the password of the user account (by user id, not as a worker).
    [Fact]
    public void PasswordChangeWithAWrongCurrentPasswordIsRefused()
    {
        using var h = new Harness();
        h.Login("supervisor");
        h.Phone.Tap("Información");
        h.Phone.Tap(AppResources.CambiarPWD);
        h.Phone.Type("txtPass", "wrong");
        h.Phone.Type("txtPassNew", "clave77");
        h.Phone.Type("txtPassNewRepeat", "clave77");
        h.Phone.Tap("btnChangePWD");
        h.Expect("La contraseña actual no es correcta");
        Assert.IsType<FrmPWD>(h.Page);
        // The refused change keeps the seed password.
        Assert.Equal("super1", PasswordOf(h, "supervisor"));
    }

    // Today's two clock-ins are the worker's first: the balances count from today.
    [Fact]
    public void UserInfoShowsTheWorkerAndTheBalancesTheServerWorksOut()
    {
        using var h = new Harness();
        lock (h.Store)
        {
            // All of 00021's clock-ins are removed, the seeded ones from yesterday included, so
            // these two are the only ones and the server counts the balances from today.
            h.Store.ClockIns.RemoveAll(c => c.Worker == "00021");
            // E at 00:00 and S at 00:30 give 30 worked minutes, shown as 0:30.
            h.Store.ClockIns.Add(new ObleVex.Server.ClockIn { Id = 90, Company = 1, Worker = "00021", Time = DateTime.Today, Type = "E" });
            h.Store.ClockIns.Add(new ObleVex.Server.ClockIn { Id = 91, Company = 1, Worker = "00021", Time = DateTime.Today.AddMinutes(30), Type = "S" });
        }
        h.Login("worker");
        h.Phone.Tap("Información");
        var info = Assert.IsType<InfoViewModel>(h.Page.BindingContext);
        Assert.Equal("Luis Garcia", info.Trabajador.TrabajadorName);
        Assert.Equal("Contoso Labs", info.Trabajador.EmpresaName);
        // On a weekday the theory is 8:00, so the balance is 0:30 - 8:00 = -7:30. At the weekend
        // the theory is 0:00, so the balance equals the 0:30 worked.
        var weekend = DateTime.Today.DayOfWeek is DayOfWeek.Saturday or DayOfWeek.Sunday;
        Assert.Equal(weekend ? "0:00" : "8:00", info.lbl01_HorasTeo);
        Assert.Equal("0:30", info.lbl01_HorasRea);
        Assert.Equal(weekend ? "0:30" : "-7:30", info.lbl01_SaldoAct);
        Assert.Equal(("23", "8", "15"), (info.lbl02_Vac_Act_Asig, info.lbl02_Vac_Act_Resliz, info.lbl02_Vac_Act_Pend));
        Assert.Equal("3", info.lbl02_Vac_Arr_Pend);
        // The same balance must also appear in the visible text, not only in the view model.
        Assert.Contains("Saldo actual: " + info.lbl01_SaldoAct + " h", h.Screen);
    }

    [Fact]
    public void IntegratorHomeShowsTodayAndClocksInFromThere()
    {
        using var h = new Harness();
        // ForceGps is set before the login so that the login reply carries it.
        lock (h.Store) h.Store.FindUser("integrator").ForceGps = true;
        h.Login("integrator");
        Assert.True(h.Shows("Frame_info_redu"), h.Screen);
        // A leftover {0} would show a format string that was never filled.
        Assert.DoesNotContain("{0}", h.Screen);
        Assert.Contains($"(button) {AppResources.btnAperturaPuertas}", h.Screen);
        h.Phone.Tap("Frame_info_redu");
        Assert.True(h.Shows("Frame_info"), h.Screen);
        Assert.Equal("Northwind Works - Oficina", h.OnLoop(() => h.Page.FindByName<Label>("lblInfo02_Empresa").Text));
        // Clocking in needs GPS here: without a fix nothing is sent.
        h.Phone.GpsOff();
        // The GPS timer ticks after GpsOff so that the last reading is a failed one; with ForceGps
        // that makes the clock-in stop after its confirmation.
        h.GpsTimerTick();
        h.Phone.Tap("btnMarcajeEntrada");
        h.Expect(AppResources.Marc_WantToCreateMarc);
        h.Expect(AppResources.ErrorPosGPS);
        // Nothing of 00031 may be stored for today after the refused attempt.
        lock (h.Store) Assert.DoesNotContain(h.Store.ClockIns, c => c.Worker == "00031" && c.Time.Date == DateTime.Today);

        // With a fix, the same button now stores the clock-in; Single also proves the earlier
        // attempt added nothing.
        h.Phone.Gps(41.3851, 2.1734);
        h.Phone.Tap("btnMarcajeEntrada");
        h.Expect(AppResources.Marc_WantToCreateMarc);
        h.Expect(AppResources.MarcajeCreadoOk);
        ObleVex.Server.ClockIn added;
        lock (h.Store) added = h.Store.ClockIns.Single(c => c.Worker == "00031" && c.Time.Date == DateTime.Today);
        Assert.Equal("E", added.Type);
        // The label uses the format of Store.TodaySummary: each clock-in as Type and HH:mm, joined
        // by " - ". With one entry this is a single "E hh:mm".
        Assert.Equal($"E {added.Time:HH:mm}", h.OnLoop(() => h.Page.FindByName<Label>("lblInfo05_Marcajes").Text));
    }
}
