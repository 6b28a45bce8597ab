/*
 * Runs the login screen: it chooses which of four panels to show (data-protection acceptance,
 * server URL entry, user/password login, biometric login) from the settings kept in AdvConfig,
 * checks credentials against the connected web service, may ask for a fingerprint, and then opens
 * the two-factor page or the main page. The fields hasBiometricsOption and useBiometrics are
 * shared by Form_load, configureUI_biometrics, CheckUser and the SetUI_* helpers, and the
 * persisted mode AdvConfig.useBiometric is kept in step with useBiometrics. Form_load must await
 * configureUI_biometrics before any automatic login, because CheckUser branches on
 * hasBiometricsOption. Every visible UI change ends up as a change to the panels' IsVisible flags.
 */
using System;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Acr.UserDialogs;

using ObleVex.Code;
using ObleVex.UtilitiesLayer.Code;

using Plugin.Fingerprint.Abstractions;
using Plugin.Fingerprint;
using ObleVex.Forms.Resx;
using static ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS.IxtaTec;
using Xamarin.Essentials;
using System.Collections.Generic;

namespace ObleVex.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class LoginPage : ContentPage
    {
        /// <summary>
        /// Set only by configureUI_biometrics from the fingerprint plugin, so it stays false until
        /// that call finishes.
        /// </summary>
        bool hasBiometricsOption = false;

        //-1.-No se ha definido
        //0.-Pendiente de definir (pregunta en el primer acceso correcto)
        //1.-Acceso biometrico activado
        //2.-Usuario/Pass incluso si biometrico esta activo
        int useBiometrics;

        /// <summary>
        /// InitializeComponent has to run first because Form_load reads the XAML-named panels and
        /// fields; Form_load is async void, so the constructor returns at its first await.
        /// </summary>
        public LoginPage()
        {
            InitializeComponent();
            Form_load();
        }
        /// <summary>
        /// Entry point of the screen, also called again by BtnAceptar_clicked once the terms are
        /// accepted; before acceptance it only builds the terms panel, after acceptance it picks a
        /// panel, prefills the fields, waits for a location and sets up biometrics.
        /// </summary>
        private async void Form_load()
        {
            // Not awaited: the version check runs on a thread-pool thread alongside the rest of
            // the load, which is why BtnCheckVersion changes the recovery link through MainThread.
            Task.Run(() =>
            {
                return BtnCheckVersion();
            });

            // False on first run, so the acceptance panel is shown and nothing else is loaded
            // until BtnAceptar_clicked sets it.
            if (AdvConfig.RGPD_Aceptacion)
            {
                // With no stored server the URL panel is shown; otherwise the user/password panel,
                // which configureUI_biometrics may change further down.
                if (string.IsNullOrWhiteSpace(AdvConfig.HostWS))
                {
                    //SHOW WS                   
                    this.panel_aceptacion.IsVisible = false;
                    this.panel_login.IsVisible = false;
                    this.panel_login_biometric.IsVisible = false;
                    this.panel_ws.IsVisible = true;
                }
                else
                {
                    //SHOW LOGIN
                    this.panel_aceptacion.IsVisible = false;
                    this.panel_login.IsVisible = true;
                    this.panel_login_biometric.IsVisible = false;
                    this.panel_ws.IsVisible = false;
                }

                // Each prefill has its own try, so a failure reading the user name does not stop
                // the password from being filled.
                try { this.txtUser.Text = AdvConfig.NombreUsuario; } catch (Exception) { }
                try { this.txtPass.Text = AdvConfig.Password; } catch (Exception) { }
                lblVersion.Text = "Versión: " + AppUtilities.GetVersion();
                 // The end year comes from the device clock every time the page loads.
                 lblCPR.Text = "Lumora Tech S.L. © 1995 - " + DateTime.Now.Year;

                //GPS OFF
                if (!await AppUtilities.IsLocationAvailable())
                {
                    //gps no detectado
                    await DisplayAlert("Detección GPS", "El GPS no está activo. Por favor, actívelo y después presione 'Aceptar'", "Aceptar");
                }

                #region Metodo con loop

                // Awaited, so biometric setup and any automatic login wait for this location
                // attempt, which GetLocation limits to 30 seconds.
                await Task.Run(async () =>
                {
                    var o = await GetLocation();
                    // GetLocation returns null on any failure; reading Latitude on null then
                    // throws inside this try, so the last stored position stays as it was and the
                    // timer below still starts.
                    try
                    {
                        AppBase.LastLatitud = o.Latitude;
                        AppBase.LastLongitud = o.Longitude;
                    }
                    catch { }

                    AppUtilities.TimerPosGPS(45);
                });
                #endregion

                // Copies the persisted mode (-1, 0, 1 or 2, as described on the field) into the
                // field that configureUI_biometrics and CheckUser read.
                useBiometrics = AdvConfig.useBiometric;

                await configureUI_biometrics();

                // Automatic login only when a sensor is available and the stored mode is 1; it
                // goes through the same handler as the button, using the prefilled user and
                // password.
                if (hasBiometricsOption && (useBiometrics == 1))
                {
                    BtnAcceder_Click(btnAcceder, new EventArgs());
                }
            }
            else
            {
                //Mostrar antes la pregunta de aceptacion de datos.
                Configure_aceptacion();
                this.panel_aceptacion.IsVisible = true;
                this.panel_login.IsVisible = false;
                this.panel_login_biometric.IsVisible = false;
                this.panel_ws.IsVisible = false;
            }
        }
        /// <summary>
        /// Asks the fingerprint plugin whether biometrics can be used (allowing alternative
        /// authentication), shows the switch-to-biometrics link only when they can, and then lays
        /// out the login panels for the current mode; a mode outside -1..2 leaves the panels
        /// unchanged. Returns the availability flag it also stores in hasBiometricsOption.
        /// </summary>
        private async Task<bool> configureUI_biometrics()
        {
            hasBiometricsOption = await CrossFingerprint.Current.IsAvailableAsync(true);
            await CrossFingerprint.Current.GetAvailabilityAsync(true);
            lblUseBiometrics.IsVisible = hasBiometricsOption;
            // Mode -1 hides both login panels; here it only comes from AdvConfig.useBiometric,
            // since Form_load overwrites the field before this call.
            if (useBiometrics == -1)
            {
                //contraseña no definida
                panel_login.IsVisible = false;
                panel_login_biometric.IsVisible = false;

            }
            else if (useBiometrics == 0)
            {
                //login por usu/pass
                panel_login.IsVisible = !panel_ws.IsVisible;
                panel_login_biometric.IsVisible = false;

            }
            else if (useBiometrics == 1)
            {
                //login por biometry
                panel_login.IsVisible = false;
                panel_login_biometric.IsVisible = true;

            }
            else if (useBiometrics == 2)
            {
                //login por usu/pass
                panel_login.IsVisible = true;
                panel_login_biometric.IsVisible = false;
            }

            return hasBiometricsOption;
        }
        /// <summary>
        /// Requests one position at medium accuracy with a 30-second timeout; every exception,
        /// including missing support, disabled GPS or refused permission, ends in a null result
        /// that callers must handle.
        /// </summary>
        private async Task<Location> GetLocation()
        {
            try
            {
                return await Geolocation.GetLocationAsync(new GeolocationRequest(GeolocationAccuracy.Medium, TimeSpan.FromSeconds(30)));
            }
            catch (FeatureNotSupportedException fnsEx)
            {
                // Handle not supported on device exception
            }
            catch (FeatureNotEnabledException fneEx)
            {
                // Handle not enabled on device exception
            }
            catch (PermissionException pEx)
            {
                // Handle permission exception
            }
            catch (Exception ex)
            {
                // Unable to get location
            }

            return null;
        }
        /// <summary>
        /// Runs the whole login: CheckUser validates against the server and, if needed, the
        /// fingerprint; on success the app goes either to the two-factor page or to the main page.
        /// </summary>
        private async Task ACCEDER( string user, string passw)
        {
            lblConectando.IsVisible = true;
            // The button is hidden while the login runs so it cannot be pressed a second time.
            btnAcceder.IsVisible = false;

            try
            {
                if (await CheckUser(user, passw))
                {
                    if (AppBase.ModoDobleFactor)
                    {
                        // Cleared before the two-factor page replaces the application's MainPage,
                        // so that page starts from the not-passed state.
                        AppBase.DobleFactorPassed = false;
                        var dobleFactorPage = new Views.General.frmDobleFactor() { Title = "Lumora Tech - Conexión" };
                        Application.Current.MainPage = dobleFactorPage;
                    }
                    else
                    {
                        // Builds the main page with PrincipalPage as its detail, wrapped in a
                        // NavigationPage, fills its toolbar, stores it on Principal_controllers
                        // and shows it modally over this page.
                        var mainPage = new MainPage();
                        var principalPage = new PrincipalPage() { Title = "Lumora Tech" };
                        mainPage.Detail = new NavigationPage(principalPage);
                        AppUtilities.FillToolbar(principalPage);
                        Code.Principal_controllers.PaginaMain = mainPage;
                        await Navigation.PushModalAsync(mainPage);
                    }
                }
                else
                {
                    lblConectando.IsVisible = false;
                    btnAcceder.IsVisible = true;
                }
            }
            catch (Exception ex)
            {
                await DisplayAlert("Acceso al sistema", "Error: " + ex.Message, "Ok");
            }

            // Runs on every path, including success and caught errors, so the button is back when
            // this page is seen again.
            lblConectando.IsVisible = false;
            btnAcceder.IsVisible = true;
        }
        /// <summary>
        /// Also called directly by the automatic login and the biometric retry handlers; it always
        /// reads the current text of txtUser and txtPass, and being async void its callers cannot
        /// await it.
        /// </summary>
        private async void BtnAcceder_Click(object sender, EventArgs e)
        {
            await ACCEDER(this.txtUser.Text, this.txtPass.Text);
        }
        /// <summary>
        /// Tests the typed URL without saving it; on success it also refreshes the recovery link
        /// through BtnCheckVersion.
        /// </summary>
        private async void BtnProbar_Click(object sender, EventArgs e)
        {
            try
            {
                var e1 = await AppUtilities.ProbarWS(txtURL.Text);

                if (e1.Correcto)
                {
                    await DisplayAlert("Advanced Mobile App", "Prueba realizada correctamente", "Aceptar");

                    await BtnCheckVersion();
                }
                else
                    await DisplayAlert("Advanced Mobile App", "Error en la prueba: " + e1.ErrorMessage, "Aceptar");

            }
            catch (Exception ex)
            {
                await DisplayAlert("Advanced Mobile App", "ERROR: " + ex.Message, "Aceptar");
            }
        }
        /// <summary>
        /// Asks the connected web service for its API version and shows the password-recovery link
        /// only when the version is exactly 1, so for example 2 hides it. Visibility is set through
        /// MainThread because Form_load starts this method on a thread-pool thread.
        /// </summary>
        private async Task BtnCheckVersion()
        {
            try
            {
                var ver = await AppUtilities.GetConnectedWS().GetApiVersion();

                if (ver == 1)
                {
                    MainThread.BeginInvokeOnMainThread(() =>
                    {
                        lnkRecoveryPass.IsVisible = true;
                    });
                }
                else
                {
                    MainThread.BeginInvokeOnMainThread(() =>
                    {
                        lnkRecoveryPass.IsVisible = false;
                    });
                }
            }
            catch (Exception ex)
            {
                await DisplayAlert("Advanced Mobile App", "ERROR: " + ex.Message, "Aceptar");
            }
        }
        /// <summary>
        /// Same test as BtnProbar_Click, but on success it stores the internal value as HostWS and
        /// the display value as HostWSLabel, switches to the login panel and then rechecks the API
        /// version.
        /// </summary>
        private async void BtnSetWS_Click(object sender, EventArgs e)
        {
            try
            {
                var res = await AppUtilities.ProbarWS(txtURL.Text);

                if (res.Correcto)
                {
                    AdvConfig.HostWS = res.Value_Intern;
                    AdvConfig.HostWSLabel = res.Value_ToShow;

                    panel_login.IsVisible = true;
                    panel_ws.IsVisible = false;

                    await BtnCheckVersion();

                    await DisplayAlert("Advanced Mobile App", "Conexión realizada correctamente", "Aceptar");
                }
                else
                    await DisplayAlert("Advanced Mobile App", "Error en la conexión: " + res.ErrorMessage, "Aceptar");
            }
            catch (Exception ex)
            {
                await DisplayAlert("Advanced Mobile App", "ERROR: " + ex.Message, "Aceptar");
            }
        }
        /// <summary>
        /// Overwrites the stored host, connection type and label with the demo server and logs in
        /// with fixed credentials; the values stay in AdvConfig, so later loads of this page and
        /// the server link show the demo server.
        /// </summary>
        private async void BtnAccederDemoSQL_Click(object sender, EventArgs e)
        {
            /*      DEMO INTEGRACION        */
            AdvConfig.HostWS = "https://demo-enterprise.example/integratordemosapi";
            AdvConfig.TipoConecc = 1;
            AdvConfig.HostWSLabel = "DEMO ENTERPRISE";

            await ACCEDER("0", "<DEMO_ENTERPRISE_PASSWORD>");

        }
        /// <summary>
        /// Same as the other demo button, but for the second demo server and user.
        /// </summary>
        private async void BtnAccederDemoEssen_Click(object sender, EventArgs e)
        {
            /*     DEMO ADVANCED PRESS IOT         */
            AdvConfig.HostWS = "https://demo-essentials.example/webapiess";
            AdvConfig.TipoConecc = 1;
            AdvConfig.HostWSLabel = "DEMO ESSENTIALS";

            await ACCEDER("demo", "<DEMO_ESSENTIALS_PASSWORD>");
        }
        /// <summary>
        /// Fills the URL field with the display label rather than HostWS; the TextChanged handler
        /// then lowercases and trims it.
        /// </summary>
        private void LnkServidorWS_clic(object sender, EventArgs e)
        {
            this.txtURL.Text = AdvConfig.HostWSLabel;
            panel_login.IsVisible = false;
            panel_ws.IsVisible = true;
        }
        /// <summary>
        /// Returns true only when the server answers Correcto and either the fingerprint check
        /// passes or biometrics are not needed. On success it also stores the credentials and may
        /// ask once whether to use biometrics. A loading dialog stays up for the whole call.
        /// </summary>
        private async Task<bool> CheckUser(string id, string pass)
        {
            /*
             * 
             * VALORES DEBUG DE DIFERENCIA DE ACCESO  INICIO SESION POR DISININTOS MOTIVOS ANTES DE LLEGAR AL LOGIN
             * 
             */
            bool dev = false;   //Si no retorna todo es OK, si lo hace realiza una parada con el error desde donde se produce

            if (dev)
            {
                await DisplayAlert("DEBUG", "001", "Ok");
            }

            // Here ret means only that the server call did not throw; it is reused below as the
            // final answer.
            bool ret = true;
            // Replaced by LastresultadoLogin whenever Login completes; if Login throws, the switch
            // below is skipped, so this default never reaches it.
            ResultadosLogin res = ResultadosLogin.Errores;

            try
            {
                //USERDIALOGS 
                UserDialogs.Instance.ShowLoading("Validando usuario... ");

                var ws = AppUtilities.GetConnectedWS();

                await ws.Login(id, pass);
                // The outcome is read from the service object's LastresultadoLogin property after
                // the awaited call, not from a return value.
                res = ws.LastresultadoLogin;

                if (dev)
                {
                    await DisplayAlert("DEBUG", "002", "Ok");
                }
            }
            catch (Exception ex)
            {
                // A connection failure shows its own alert and makes the method return false
                // without running the result switch.
                ret = false;
                await DisplayAlert("Acceso al sistema", "Error al conectar con el servidor remoto: '" + ex.Message + "'.", "Ok");
            }

            if (ret)
            {
                if (dev)
                {
                    await DisplayAlert("DEBUG", "003", "Ok");
                }

                //change ret to false
                ret = false;

                // ret was reset to false just above, so only the Correcto branch can grant access;
                // every other result shows its message and refreshes the recovery link.
                switch (res)
                {
                    // The saved user and password are what Form_load prefills next time and what
                    // an automatic biometric login sends.
                    case ResultadosLogin.Correcto:
                        try
                        {
                            //Guardamos el usuario por cambios en la UI
                            AdvConfig.NombreUsuario = id;
                        }
                        catch (Exception) { }

                        try
                        {
                            //Guardamos la contraseña por cambios en la UI
                            AdvConfig.Password = pass;
                        }
                        catch (Exception) { }


                        if (dev)
                        {
                            await DisplayAlert("DEBUG", "004", "Ok");
                        }

                        // When GPS is required, location permission is requested if not already
                        // granted; the answer is not checked and the login goes on either way.
                        if (AppBase.bObligarGPS)
                        {
                            var permiso = await Permissions.CheckStatusAsync<Permissions.LocationWhenInUse>();
                            if (permiso != PermissionStatus.Granted)
                                await Permissions.RequestAsync<Permissions.LocationWhenInUse>();
                        }

                        if (dev)
                        {
                            await DisplayAlert("DEBUG", "005", "Ok");
                        }

                        // First successful login on a device with a sensor while the mode is still
                        // 0: yes stores mode 1, no stores mode 2, so the question is not asked
                        // again.
                        if (hasBiometricsOption && useBiometrics == 0)
                        {
                            var resp = await AppUtilities.Mensajes_PreguntaSiNoAsync(AppResources.WantToUseBioMetrics, "Lumora Tech");
                            if (resp)
                                useBiometrics = 1;
                            else
                                useBiometrics = 2;
                            AdvConfig.useBiometric = useBiometrics;
                        }

                        // Mode 1: the server login alone is not enough, the fingerprint must also
                        // pass.
                        if (useBiometrics == 1)
                        {
                            AuthenticationRequestConfiguration ARC = new AuthenticationRequestConfiguration("Por favor, valide la biometría.", "Auntenticación en la App");

                            FingerprintAuthenticationResult result =  await CrossFingerprint.Current.AuthenticateAsync(ARC);

                            if (result.Authenticated)
                            {
                                ret = true;
                            }
                            else
                            {
                                // Denied offers a switch to user/password, Canceled just fails,
                                // and FallbackRequested switches at once; SetUI_UserPass also
                                // clears the stored password.
                                if (result.Status == FingerprintAuthenticationResultStatus.Denied)
                                {
                                    var resp = await AppUtilities.Mensajes_PreguntaSiNoAsync(AppResources.BiometricsNotAllowedDisp, "Lumora Tech");
                                    if (resp)
                                        await SetUI_UserPass();
                                }
                                else if (result.Status == FingerprintAuthenticationResultStatus.Canceled)
                                {
                                    ret = false;                                
                                }
                                else if (result.Status == FingerprintAuthenticationResultStatus.FallbackRequested)
                                {
                                    await SetUI_UserPass();
                                }

                                // Every status other than Authenticated ends with access refused.
                                ret = false;

                            }
                        }
                        else if (!hasBiometricsOption || useBiometrics == 2)
                        {
                            // Reached when the mode is not 1 and there is no sensor or the mode is
                            // 2. With a sensor and mode -1 neither branch runs, so the result
                            // stays false; with no sensor and mode 0 the result is true.
                            ret = true;
                        }

                        if (dev)
                        {
                            await DisplayAlert("DEBUG", "006", "Ok");
                        }
                        break;
                    // Each failure result gets its own message and then rechecks the API version,
                    // which updates the recovery link.
                    case ResultadosLogin.UsuarioPassIncorrecto:
                        await DisplayAlert("Acceso al sistema", "Usuario/Password Incorrecto", "Ok");
                        await BtnCheckVersion();
                        break;
                    case ResultadosLogin.DispositivoIncorrecto:
                        await DisplayAlert("Acceso al sistema", "Dispositivo no admitido o incorrecto", "Ok");
                        await BtnCheckVersion();
                        break;
                    case ResultadosLogin.Errores:
                        await DisplayAlert("Acceso al sistema", "Error inesperado al acceder al sistema", "Ok");
                        await BtnCheckVersion();
                        break;
                    case ResultadosLogin.FormatoNoReconocido:
                        await DisplayAlert("Acceso al sistema", "Formato no reconocido", "Ok");
                        await BtnCheckVersion();
                        break;
                    case ResultadosLogin.UsuarioPasswordNoDefinido:
                        await DisplayAlert("Acceso al sistema", "Usuario/Password no definidos", "Ok");
                        await BtnCheckVersion();
                        break;
                    case ResultadosLogin.LicenciaIncorrecta:
                        await DisplayAlert("Acceso al sistema", "No tiene licencia de acceso disponible", "Ok");
                        await BtnCheckVersion();
                        break;
                }
            }

            // Closes the loading dialog opened before the server call, both after an answer and
            // after a caught connection error.
            UserDialogs.Instance.HideLoading();
            return ret;
        }

        #region configure controls
        /// <summary>
        /// Gives the terms labels a common look: medium font, dark grey text and full width.
        /// </summary>
        private void _config_label(List<Label> l)
        {
            foreach (Label item in l)
            {
                item.FontSize = Device.GetNamedSize(NamedSize.Medium, typeof(Label));
                item.TextColor = Color.FromHex("#3b3b3b");
                item.HorizontalOptions = LayoutOptions.FillAndExpand;
            }
        }
        /// <summary>
        /// Builds the data-protection text as separate labels and appends them to pn_txt; labels
        /// are added, not replaced, so each call adds another 11.
        /// </summary>
        private void Configure_aceptacion()
        {
            //Creamos los labels
            List<Label> labelList = new List<Label>();
            // The <= bound gives 11 labels, indices 0 to 10, which is exactly the set filled in
            // below.
            for (int i = 0; i <= 10; i++)
            {
                labelList.Add(new Label());
            }
            _config_label(labelList);

            //Parte territorial o pública
            labelList[0].Text = "Importante: Información sobre protección de datos (RGPD)";
            labelList[1].Text = "IDENTIDAD: Lumora Tech Solutions, S.L., en adelante 'Lumora Tech©', no recopila datos personales de los usuarios que instalan esta aplicación APP “RenroZo Mobile”, ni cuando se usa en modo demo/pruebas con una base de datos ficticios únicamente para que los usuarios puedan comprobar su funcionamiento, ni en modo explotación para que los empleados en cada una las empresas puedan abrir puertas con seguridad, consultar vacaciones, marcajes, saldos, Agendas, etc. En todo caso, la protección de los datos de sus empleados, será responsabilidad de cada una de las empresas que adquieran la licencia de uso de las aplicaciones y bases de datos mencionadas, e instaladas en sus propios sistemas informáticos, y éstas deberán basarse en su propio establecimiento y regulación de su RGPD. 'Lumora Tech©' no utiliza una pasarela o similar que enlace con nuestros sistemas. La conexión de la APP se establece única y exclusivamente contra el servidor indicado por el cliente para tal fin, y designado por el administrador de sistemas en cada una de las instalaciones cliente o empresas que lo utilizarán. Cualquier intercambio de información se realiza con el servicio instalado y gestionado por la empresa que adquiere la licencia de uso del producto de 'Lumora Tech©', actuando como cliente de la misma. Por lo tanto, ‘Lumora Tech©’ no dispone ni almacena ningún dato proveniente del uso de esta aplicación. Los datos que se muestran en las versiones demo/pruebas, son ficticios e irreales, tanto si se accede como “trabajador” o “supervisor”, por lo tanto, las posiciones GPS de cada uno de los accesos/marcajes, se registran en modo figurativo siempre para el mismo empleado ficticio, siendo una información irrelevante y sin validez alguna.";
            labelList[2].Text = "DESTINATARIOS: El destinatario único de los datos es la empresa adquiriente de la licencia de uso del software de 'Lumora Tech©' en cada caso. ";
            labelList[3].Text = "FINALIDAD: La finalidad de todos nuestros sistemas radica en asegurar la localización de los empleados y/o visitantes en caso de Emergencia (plan de Emergencia), con conteo de personal en los puntos de reunión, tanto en edificios como en industria, además de disponer de herramientas para asegurar la “no suplantación de identidad” y/o localización precisa de los empleados en trabajos de control, tanto en Control de Rondas de Vigilancia, en apertura de barreras y/o puertas, o bien en control de fichajes remotos. En la apertura de una puerta, o en la realización de un marcaje, únicamente se envía la posición GPS en el momento de realizar un marcaje con geolocalización, que un usuario realiza de forma expresa y bajo su aprobación. En ningún caso se realiza un seguimiento constante ni esporádico de personas y/o vehículos, ni en horario laboral ni en horario extra laboral. La aplicación no obtiene ni envía ningún dato personal del usuario almacenado en el teléfono, ni accede a directorios, cuentas, claves etc. que pudiera haber en el dispositivo. Se solicita consentimiento para cámara, flash, GPS y directorio de fotos, únicamente con la finalidad de almacenar códigos QR en registros de Control de Rondas por códigos de barras.";
            labelList[4].Text = "PLAZO DE CONSERVACIÓN Y DERECHOS: el usuario deberá dirigirse al personal responsable de Protección de datos de su empresa (RGPD) para conocer el plazo de conservación de cualquier dato que pudieran almacenar relacionado con sus datos personalesy los derechos que tiene sobre sus datos. En cualquier caso, esos mismos datos estarán directamente relacionados con su relación laboral y/o contratación. A 'Lumora Tech©' no le corresponde informar del plazo de conservación ni de los derechos sobre los datos al no gestionar información del usuario en ninguna de sus formas cuando se instala esta aplicación.";
            //Secundaria o privada
            labelList[5].Text = "PROPIEDAD INTELECTUAL:";
            labelList[6].Text = "El Usuario reconoce que LUMORA TECH SOLUTIONS, S.L., es propietaria y titular exclusiva de los derechos de explotación de la APP “RenroZo Mobile”,   y reconoce los derechos de Propiedad Intelectual de LUMORA TECH SOLUTIONS, S.L., sobre los programas aportados.";
            labelList[7].Text = "Política de Privacidad: 'Lumora Tech©' se compromete a respetar y seguir el nuevo Reglamento General de Protección de Datos (Reglamento UE 2016/679, del Parlamento Europeo y del Consejo, de 27 de abril de 2016, relativo a la protección de las personas físicas en lo que respecta al tratamiento de datos personales y a la libre circulación de estos datos -en adelante RGPD-), sin embargo, no procede en este caso enumerar cada uno de los puntos importantes del mismo, ya que 'Lumora Tech©' no recopila datos ni es responsable del fichero de los mismos. En tal caso, estos apartados deberán consultarse y/o contactar con la empresa que realice la explotación del sistema y que haya adquirido la licencia de uso del mismo para poder ejercitar sus derechos. ";
            labelList[8].Text = "Cesión de datos: No almacenamos datos de carácter personal con esta APP, y en caso de que los hubieran, No habrá nunca cesión de datos personales a otras empresas ni tampoco transferencias internacionales de datos. Únicamente podrían ser cedidos a administraciones y otros organismos públicos en aquellos casos en los que ello venga impuesto por obligación legal o por disposición judicial. ";
            // Three spans, with the middle one coloured as a link; the tap handler below is on the
            // whole label, not just that span.
            labelList[9].FormattedText = new FormattedString
            {
                Spans =
                {
                    new Span { Text = "Si tiene alguna duda o desea realizar cualquier solicitud conforme a lo descrito anteriormente, podrá enviar un mensaje de correo electrónico a nuestro Delegado de Protección de Datos ('DPO'): "},
                    new Span { Text = "dpo@lumora.example", ForegroundColor = Color.Blue },
                    new Span { Text = " para solicitudes de información o aclaraciones. Si lo prefiere, también estamos a su entera disposición en la Calle Ejemplo nº 1, Entlo. 1ª, 00000  CIUDAD  - Lumora Tech Co." }
                }
            };
            var emailRecogn = new TapGestureRecognizer();
            // A tap anywhere on this label opens the mail client through Launcher with a mailto
            // URI; the returned task is not awaited.
            emailRecogn.Tapped += (s, e) => { Launcher.OpenAsync(new Uri("mailto:dpo@lumora.example")); };
            labelList[9].GestureRecognizers.Add(emailRecogn);
            
            labelList[10].Text = "En caso de estar disconforme con alguna de estas cuestiones, no prosiga con el proceso de instalación de la APP. Con la Opción de deshacer (atrás), volverá a el punto inicial.";


            // Added in index order, so the text reads in the order of the assignments above.
            foreach (Label item in labelList)
            {
                pn_txt.Children.Add(item);
            }
        }
        #endregion

        #region button / selection event

        /// <summary>
        /// The accept button follows the toggle both ways, so turning it off disables the button
        /// again.
        /// </summary>
        private void ChkAcepto_checked(object sender, ToggledEventArgs e)
        {
            this.btnAceptacion.IsEnabled = chkAcepto.IsToggled;
        }
        /// <summary>
        /// Persists acceptance, hides every panel and re-runs Form_load, which now takes the
        /// accepted branch; the -1 set here is overwritten there from AdvConfig.useBiometric before
        /// anything reads it.
        /// </summary>
        private void BtnAceptar_clicked(object sender, EventArgs e)
        {
            AdvConfig.RGPD_Aceptacion = true;
            this.panel_aceptacion.IsVisible = false;
            this.panel_login.IsVisible = false;
            this.panel_login_biometric.IsVisible = false;
            this.panel_ws.IsVisible = false;

            useBiometrics = -1;

            Form_load();
        }
        #endregion

        #region Eventos de control de uso de user/password o biometria
        /// <summary>
        /// The retry goes through the normal login, so the server check with the saved user and
        /// password runs again before the fingerprint prompt.
        /// </summary>
        private void ReintentarHuella_Tapped(object sender, EventArgs e)
        {
            BtnAcceder_Click(btnAcceder, new EventArgs());
        }
        /// <summary>
        /// Same path as the retry link: a full server login followed by the fingerprint prompt.
        /// </summary>
        private void btnAccederBiometric_Clicked(object sender, EventArgs e)
        {
            BtnAcceder_Click(btnAcceder, new EventArgs());
        }
        private async void lblVolverUserPass_Tapped(object sender, EventArgs e)
        {
            await SetUI_UserPass();
        }
        /// <summary>
        /// Stores mode 1 and redraws the panels first, so the login started right after asks for
        /// the fingerprint.
        /// </summary>
        private async void lblUseBiometrics_clic(object sender, EventArgs e)
        {
            await SetUI_Biometrics();

            BtnAcceder_Click(btnAcceder, new EventArgs());
        }
        /// <summary>
        /// Mode 2 with the stored and typed password cleared, so the user has to type it again
        /// before the next login.
        /// </summary>
        private async Task SetUI_UserPass()
        {
            AdvConfig.useBiometric = 2;
            useBiometrics = 2;

            AdvConfig.Password = "";
            txtPass.Text = "";

            await configureUI_biometrics();
        }
        /// <summary>
        /// Mode 0 with the password cleared; on a device with a sensor the next successful login
        /// asks the biometrics question again.
        /// </summary>
        private async Task SetUI_NotDefined()
        {
            AdvConfig.useBiometric = 0;
            useBiometrics = 0;

            AdvConfig.Password = "";
            txtPass.Text = "";

            await configureUI_biometrics();
        }
        /// <summary>
        /// Unlike the other two, this keeps the stored password, because a biometric login still
        /// sends it to the server through CheckUser.
        /// </summary>
        private async Task SetUI_Biometrics()
        {
            AdvConfig.useBiometric = 1;
            useBiometrics = 1;

            await configureUI_biometrics();
        }
        #endregion

        #region Establecer idioma
        /// <summary>
        /// Sets the culture code only after the user confirms; the question text is the resource
        /// formatted with the language name and a line break.
        /// </summary>
        private async void btnlang_es_Tapped(object sender, EventArgs e)
        {
            var b = await AppUtilities.Mensajes_PreguntaSiNoAsync(string.Format(AppResources.EstablecerIdiomaX, AppResources.Spanish, "\n"), "Lumora Tech");
            if (b)
                AdvConfig.Cultura = "es";
        }
        private async void btnlang_en_Tapped(object sender, EventArgs e)
        {
            var b = await AppUtilities.Mensajes_PreguntaSiNoAsync(string.Format(AppResources.EstablecerIdiomaX, AppResources.English, "\n"), "Lumora Tech");
            if (b)
                AdvConfig.Cultura = "en";
        }
        #endregion

        #region Eventos de control del ingreso de la URL para la conexion
        /// <summary>
        /// Setting Text raises TextChanged again, but the second pass gives the same string, which
        /// Xamarin.Forms does not treat as a change, so it stops there; ' Server01 ' becomes
        /// 'server01'.
        /// </summary>
        private void txtURL_TextChanged(object sender, TextChangedEventArgs e)
        {
            //Borramos cualquier posible espacio en blanco
            txtURL.Text = txtURL.Text.ToLower().Trim();
        }
        #endregion

        #region Evento olvido del password
        /// <summary>
        /// Opens form 5 through Principal_controllers, passing the typed user name; the link that
        /// triggers this is visible only when the service reports API version 1.
        /// </summary>
        private void PWD_PasswordForgotten(object sender, EventArgs e)
        {
            Code.Principal_controllers.OpenFormInMainFromId(5/*frmpasswordrecoverypart1*/, txtUser.Text);
        }
        #endregion
    }
}
