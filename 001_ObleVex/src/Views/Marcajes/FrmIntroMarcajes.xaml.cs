/*
 * Lets the user pick an entry ("E") or exit ("S") direction and send a clock-in mark through the
 * view model, optionally requiring a GPS fix first. A clock label is seeded from the server time
 * and then advanced locally by a chain of one-second timers. OnDisappearing pauses that chain.
 * OnAppearing adds the time spent hidden and starts a new chain under a new generation number, so
 * ticks from the old chain stop. Direction changes restyle the buttons through UI_tipomov. Sending
 * disables the send button, awaits the view model with a loading dialog shown, and re-enables the
 * button five seconds later.
 */
using ObleVex.Forms;
using ObleVex.ViewModels;
using System;
using System.Threading.Tasks;
using Acr.UserDialogs;
using ObleVex.Code;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.Essentials;
using ObleVex.Forms.Models;
using ObleVex.Forms.Resx;

namespace ObleVex.Views.Marcajes
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class FrmIntroMarcajes : ContentPage
    {
        /// <summary>
        /// Also the binding context; supplies tipoMov, tipo_marcaje and the result text and colour
        /// shown after sending.
        /// </summary>
        private readonly IntroMarcajesVM viewModel;

        /// <summary>
        /// Time shown in lblH, seeded from the server time and advanced by one second on each tick.
        /// </summary>
        DateTime fh;
        /// <summary>
        /// Set to false while the page is hidden; a tick that sees false ends its chain without
        /// rescheduling.
        /// </summary>
        bool timerHoraActivo = true;
        /// <summary>
        /// Generation of the clock chain. Each chain captures the value when started and stops once
        /// it changes. Example: hidden during generation 0, then shown again, so it becomes 1 and
        /// any pending generation-0 tick returns, leaving one chain.
        /// </summary>
        int timerHoraGen;
        /// <summary>
        /// UTC moment the page was hidden, used to bring fh forward on return.
        /// </summary>
        DateTime pausaUtc;
      
        public FrmIntroMarcajes(IntroMarcajesVM viewModel)
        {
            InitializeComponent();

            this.viewModel = viewModel;

            BindingContext = viewModel;

            // Inserts the view model's send-button text into the localized instruction.
            lblSelectSentido.Text = string.Format(AppResources.SeleccioneSentidoPasoYEnviar, viewModel.TextoButtonEnviar);

            UI_tipomov();

            // The call is not awaited, so the next line reads whatever ServerDateTime holds at
            // that moment; OnAppearing requests it again.
            AppUtilities.GetConnectedWS().GetFechaHora();
            fh = UtilitiesLayer.Code.AppBase.ServerDateTime;

            StartTimerHora();

        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // Refreshes fh from the server in the background; any failure is swallowed and the
            // locally advanced time is kept.
            Task.Run(async () =>
            {
                try
                {
                    await AppUtilities.GetConnectedWS().GetFechaHora();
                    fh = UtilitiesLayer.Code.AppBase.ServerDateTime;
                }
                catch (Exception)
                {


                }
            });

            // Only true after a pause; on first display the constructor's chain is already
            // running. Example: hidden at 10:00:00 UTC and shown at 10:02:30 adds 2 min 30 s. The
            // generation is bumped before restarting so the old chain cannot tick alongside the
            // new one.
            if (!timerHoraActivo)
            {
                fh = fh.Add(DateTime.UtcNow - pausaUtc);
                timerHoraActivo = true;
                timerHoraGen++;
                StartTimerHora();
            }
        }

        protected override void OnDisappearing()
        {
            timerHoraActivo = false;
            // Recorded so OnAppearing can add the hidden interval to fh.
            pausaUtc = DateTime.UtcNow;
            base.OnDisappearing();
        }

        /// <summary>
        /// Returns true at once when GPS is not mandatory. Otherwise it asks for a medium-accuracy
        /// fix with a 10-second timeout and returns true only for a non-null location. Each failure
        /// type shows its own localized message and yields false.
        /// </summary>
        public async Task<bool> check_gps()
        {
            bool gpsOK = false;

            if (UtilitiesLayer.Code.AppBase.bObligarGPS)
            {
                try
                {
                    var request = new GeolocationRequest(GeolocationAccuracy.Medium, TimeSpan.FromSeconds(10));

                    var location = await Geolocation.GetLocationAsync(request);

                    gpsOK = location != null;

                    if (!gpsOK)
                    {
                        await AppUtilities.Mensajes_ErrorAsync(string.Format(AppResources.GPS_GenericError, "location is null"), "Error");
                    }

                }
                catch (FeatureNotSupportedException notSupEx)
                {
                    // Handle not supported on device exception
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.GPS_NotSupported, "Error");
                }
                catch (FeatureNotEnabledException notEnabledEx)
                {
                    // Handle not enabled on device exception
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.GPS_NotEnabled, "Error");
                }
                catch (PermissionException permissionEx)
                {
                    // Handle permission exception
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.GPS_NotPermission, "Error");
                }
                catch (Exception exception)
                {
                    // Unable to get location
                    await AppUtilities.Mensajes_ErrorAsync(string.Format(AppResources.GPS_GenericError, exception.Message), "Error");
                }
            }
            else
            {
                gpsOK = true;
            }

            return gpsOK;

        }

        /// <summary>
        /// Styles the two direction buttons, their icons, the direction label and the send text
        /// from tipoMov. A non-null value other than "E" or "S" is reset to "E" and restyled by one
        /// recursive call.
        /// </summary>
        private void UI_tipomov()
        {
            var btnSelected = new RadialGradientBrush() { GradientStops = new GradientStopCollection() { new GradientStop(Color.FromHex("#83FF83"), 0.5f), new GradientStop(Color.WhiteSmoke, 1.5f) } };
            var btnNONSelected = new RadialGradientBrush() { GradientStops = new GradientStopCollection() { new GradientStop(Color.FromHex("#F3C2C2"), 0.2f), new GradientStop(Color.WhiteSmoke, 1f) } };
            var btnDisabledSelected = new SolidColorBrush() { Color = Color.WhiteSmoke };

            if (viewModel.tipoMov.Equals("E"))
            {
                btnEntrada.FontAttributes = FontAttributes.Bold; btnEntrada.TextColor = Color.FromHex("#2D912D"); btnEntrada.Background = btnSelected;
                btnSalida.FontAttributes = FontAttributes.None; btnSalida.TextColor = Color.DarkGray; btnSalida.Background = btnDisabledSelected;

                btnEntrada.ImageSource = "enter_selBL_96.png";
                btnSalida.ImageSource = "exit.png";

                lblSentidoPaso.Text = AppResources.SentidoDePaso + ": " + AppResources.Entrada.ToUpper();

                btnEnviar.Text = AppResources.EnviarMarcaje + " " + AppResources.De.ToLower() + " " + AppResources.Entrada.ToUpper();
            }

            else if (viewModel.tipoMov.Equals("S"))
            {

                btnEntrada.FontAttributes = FontAttributes.None; btnEntrada.TextColor = Color.DarkGray; btnEntrada.Background = btnDisabledSelected;
                btnSalida.FontAttributes = FontAttributes.Bold; btnSalida.TextColor = Color.Maroon; btnSalida.Background = btnNONSelected;

                btnEntrada.ImageSource = "enter.png";
                btnSalida.ImageSource = "exit_selBL_96.png";

                lblSentidoPaso.Text = AppResources.SentidoDePaso + ": " + AppResources.Salida.ToUpper();

                btnEnviar.Text = AppResources.EnviarMarcaje + " " + AppResources.De.ToLower() + " " + AppResources.Salida.ToUpper();

            }
            else
            {
                viewModel.tipoMov = "E";
                UI_tipomov();
            }
        }

        /// <summary>
        /// Tapping either direction only changes tipoMov and restyles; nothing is sent.
        /// </summary>
        void OnEntradaTapped(object sender, EventArgs args)
        {
            viewModel.tipoMov = "E";
            UI_tipomov();

        }

        void OnSalidaTapped(object sender, EventArgs args)
        {
            viewModel.tipoMov = "S";
            UI_tipomov();
        }

        /// <summary>
        /// Repeats the GPS check inline before sending; a failed check shows its message and sends
        /// nothing.
        /// </summary>
        private async void BtnEnviar_Click(object sender, EventArgs e)
        {
            bool gpsOK = false;

            if (UtilitiesLayer.Code.AppBase.bObligarGPS)
            {
                try
                {
                    var location = await Geolocation.GetLocationAsync(new GeolocationRequest(GeolocationAccuracy.Medium, TimeSpan.FromSeconds(10)));

                    gpsOK = location != null;

                    if (!gpsOK)
                    {
                        await AppUtilities.Mensajes_ErrorAsync(string.Format(AppResources.GPS_GenericError, "location is null"), "Error");
                    }
                }
                catch (FeatureNotSupportedException)
                {
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.GPS_NotSupported, "Error");
                }
                catch (FeatureNotEnabledException)
                {
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.GPS_NotEnabled, "Error");
                }
                catch (PermissionException)
                {
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.GPS_NotPermission, "Error");
                }
                catch (Exception exception)
                {
                    await AppUtilities.Mensajes_ErrorAsync(string.Format(AppResources.GPS_GenericError, exception.Message), "Error");
                }

                lblInfo.Text = AppResources.ObteniendoPosGPS;
            }
            else
            {
                lblInfo.Text = AppResources.ObteniendoDatos;
                gpsOK = true;
            }

            if (gpsOK)
            {
                lblInfo.TextColor = Color.DarkGray;
                btnEnviar.Text = AppResources.UnMomentoPorFavor;
                // Disabled to block repeated sends until the five-second timer below re-enables
                // it.
                btnEnviar.IsEnabled = false;
                lblInfo.Text = string.Empty;

                UserDialogs.Instance.ShowLoading($"{AppResources.RealizandoMarcaje}. {AppResources.UnMomentoPorFavor}");

                try
                {
                    // Exceptions are logged rather than shown; the result text still comes from
                    // the view model afterwards.
                    await viewModel.EnviarMarcaje(chkTeletrabajo.IsToggled);
                }
                catch (Exception exc)
                {
                    await AppUtilities.AddLog(exc);
                }
                finally
                {
                    // In finally so the loading dialog closes even when sending throws.
                    UserDialogs.Instance.HideLoading();
                }

                // Red plain text on error, green italic on success, from the view model's error
                // flag.
                SetlblState(lblPosicion, viewModel.IsEnvioError);

                // One-shot timer, since the callback returns false. After five seconds it restores
                // the button text ("ACC" gives the access wording) and enables the button on the
                // main thread.
                Device.StartTimer(TimeSpan.FromSeconds(5), () =>
                {
                    Task.Factory.StartNew(() => Device.BeginInvokeOnMainThread(() => 
                    {
                        if (viewModel.tipo_marcaje == "ACC")
                        {
                            btnEnviar.Text = AppResources.EnviarAcceso.ToUpper();
                        }
                        else
                        {
                            btnEnviar.Text = AppResources.EnviarMarcaje.ToUpper();
                        }

                        btnEnviar.IsEnabled = true; 
                    }));
                    return false;
                });

                lblInfo.Text = viewModel.TextolblInfo;
                lblInfo.TextColor = viewModel.ForeColorlblInfo;
            }
        }
        
        private void SetlblState(Label lbl, bool isError)
        {
            if (isError)
            {
                lbl.TextColor = Color.Red;
                lbl.FontAttributes = FontAttributes.None;
            }
            else
            { 
                lbl.TextColor = Color.Green;
                lbl.FontAttributes = FontAttributes.Italic;
            }

        }

        /// <summary>
        /// Each tick updates the clock and then starts the next one-second timer, forming a chain.
        /// Example: fh 09:59:59 becomes 10:00:00 and shows "10:00". A tick from a paused or
        /// older-generation chain returns without rescheduling, ending that chain.
        /// </summary>
        private void StartTimerHora()
        {
            int gen = timerHoraGen;
            Device.StartTimer(TimeSpan.FromSeconds(1), () =>
            {
                Task.Factory.StartNew(() => Device.BeginInvokeOnMainThread(() => 
                {
                    if (!timerHoraActivo || gen != timerHoraGen)
                    {
                        return;
                    }

                    fh = fh.AddSeconds(1);
                    lblH.Text = fh.ToString("HH:mm");
                    StartTimerHora();
                }));

                // Returning false keeps this timer from repeating; continuation comes only from
                // the call inside the callback.
                return false;
            });
        }

    }
}
