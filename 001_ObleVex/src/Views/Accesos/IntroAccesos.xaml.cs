/*
 * Shows a clock-in page where the user picks a direction of passage, entry "E" or exit "S", sends
 * the mark through the view model and sees a running server-based clock. The constructor seeds the
 * clock from AppBase.ServerDateTime and starts a chain of one-second, one-shot timers that advance
 * it locally. OnDisappearing pauses the chain and OnAppearing adds the time spent away, so the
 * shown time stays aligned. A generation counter makes sure that only the newest chain keeps
 * ticking.
 */
using Acr.UserDialogs;
using ObleVex.ViewModels;
using System;
using System.Threading.Tasks;
using ObleVex.Code;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Accesos
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class IntroAccesos : ContentPage
    {
        private readonly IntroAccesosVM viewModel;
        /// <summary>
        /// Clock value shown in lblFH, advanced one second per tick instead of being reread from
        /// the server.
        /// </summary>
        private DateTime fh;
        private bool timerHoraActivo = true;
        /// <summary>
        /// Generation of the current tick chain; any tick that captured an older value stops
        /// without rescheduling.
        /// </summary>
        private int timerHoraGen;
        private DateTime pausaUtc;

        protected override void OnAppearing()
        {
            base.OnAppearing();
            // On the first appearance the flag is still true from its initializer and the
            // constructor has already started the chain, so nothing runs here.
            if (!timerHoraActivo)
            {
                // Example: paused at 10:00:00 UTC and shown again at 10:00:30 UTC, so fh moves
                // forward 30 seconds.
                fh = fh.Add(DateTime.UtcNow - pausaUtc);
                timerHoraActivo = true;
                // A tick from the old chain may still be queued; bumping the generation makes it
                // return without rescheduling, so two chains never run at once.
                timerHoraGen++;
                StartTimerHora();
            }
        }

        protected override void OnDisappearing()
        {
            timerHoraActivo = false;
            pausaUtc = DateTime.UtcNow;
            base.OnDisappearing();
        }

        public IntroAccesos(IntroAccesosVM viewModel)
        {
            InitializeComponent();

            this.viewModel = viewModel;
            this.BindingContext = viewModel;

            lblSelectSentido.Text = string.Format(Forms.Resx.AppResources.SeleccioneSentidoPasoYEnviar, viewModel.TextoButtonEnviar);
            UI_tipomov();

            Code.AppUtilities.GetConnectedWS().GetFechaHora();
            // Read after the GetFechaHora call, so the clock starts from the value AppBase holds
            // at that point.
            fh = UtilitiesLayer.Code.AppBase.ServerDateTime;
            StartTimerHora();
        }

        private void UI_tipomov()
        {
            if (viewModel.tipoMov.Equals("E"))
            {
                imgEntrada.Source = "enter_selBL_96.png";
                imgSalida.Source = "exit.png";
                lblSentidoPaso.Text = Forms.Resx.AppResources.SentidoDePaso + ": " + Forms.Resx.AppResources.Entrada.ToUpper();
            }
            else if (viewModel.tipoMov.Equals("S"))
            {
                imgEntrada.Source = "enter.png";
                imgSalida.Source = "exit_selBL_96.png";
                lblSentidoPaso.Text = Forms.Resx.AppResources.SentidoDePaso + ": " + Forms.Resx.AppResources.Salida.ToUpper();
            }
            else
            {
                viewModel.tipoMov = "E";
                UI_tipomov();
            }
        }

        private void OnEntradaTapped(object sender, EventArgs args)
        {
            viewModel.tipoMov = "E";
            UI_tipomov();
        }

        private void OnSalidaTapped(object sender, EventArgs args)
        {
            viewModel.tipoMov = "S";
            UI_tipomov();
        }

        private async void BtnEnviar_Click(object sender, EventArgs e)
        {
            if (UtilitiesLayer.Code.AppBase.bObligarGPS)
            {
                lblInfo.Text = Forms.Resx.AppResources.ObteniendoPosGPS;
            }
            else
            {
                lblInfo.Text = Forms.Resx.AppResources.ObteniendoDatos;
            }

            lblInfo.TextColor = Color.DarkGray;
            btnEnviar.Text = Forms.Resx.AppResources.UnMomentoPorFavor;
            btnEnviar.IsEnabled = false;

            lblInfo.Text = string.Empty;
            UserDialogs.Instance.ShowLoading($"{Forms.Resx.AppResources.RealizandoMarcaje}. {Forms.Resx.AppResources.UnMomentoPorFavor}");
            try
            {
                // Failures are logged and swallowed, and the finally block always hides the
                // loading dialog, so the page continues with the view model's result fields.
                await viewModel.EnviarMarcaje();
            }
            catch (Exception ex)
            {
                AppUtilities.AddLog(ex);
            }
            finally
            {
                UserDialogs.Instance.HideLoading();
            }

            SetlblState(lblPosicion, viewModel.IsEnvioError);

            // The callback returns false, so it runs only once, five seconds later, and restores
            // the button caption for the current tipo_marcaje.
            Device.StartTimer(TimeSpan.FromSeconds(5), () =>
            {
                Task.Factory.StartNew(() =>
                {
                    Device.BeginInvokeOnMainThread(() =>
                    {
                        // "ACC" marks get the access caption; every other value gets the generic
                        // mark caption.
                        if (viewModel.tipo_marcaje == "ACC")
                        {
                            btnEnviar.Text = Forms.Resx.AppResources.EnviarAcceso.ToUpper();
                        }
                        else
                        {
                            btnEnviar.Text = Forms.Resx.AppResources.EnviarMarcaje.ToUpper();
                        }

                        btnEnviar.IsEnabled = true;
                    });
                });

                return false;
            });

            lblInfo.Text = viewModel.TextolblInfo;
            lblInfo.TextColor = viewModel.ForeColorlblInfo;
            btnEnviar.IsEnabled = true;
        }

        private void SetlblState(Label lbl, bool isError)
        {
            if (isError)
            {
                lbl.TextColor = Color.Red; lbl.FontAttributes = FontAttributes.None;
            }
            else
            {
                lbl.TextColor = Color.Green; lbl.FontAttributes = FontAttributes.Bold;
            }
        }

        /// <summary>
        /// Restores the send button in the same way as the five-second timer in BtnEnviar_Click;
        /// its false return matches the one-shot timer callback shape.
        /// </summary>
        private bool RestablecerBtnEnviar()
        {
            Task.Factory.StartNew(() =>
            {
                Device.BeginInvokeOnMainThread(() =>
                {
                    if (viewModel.tipo_marcaje == "ACC")
                    {
                        btnEnviar.Text = Forms.Resx.AppResources.EnviarAcceso.ToUpper();
                    }
                    else
                    {
                        btnEnviar.Text = Forms.Resx.AppResources.EnviarMarcaje.ToUpper();
                    }

                    btnEnviar.IsEnabled = true;
                });
            });

            return false;
        }

        private void StartTimerHora()
        {
            int gen = timerHoraGen;
            // Each tick is a one-shot timer that schedules the next one, so stopping means simply
            // not rescheduling.
            Device.StartTimer(TimeSpan.FromSeconds(1), () =>
            {
                Task.Factory.StartNew(() =>
                {
                    // The checks and the label update run on the main thread, which is also where
                    // the page events change the flag and generation.
                    Device.BeginInvokeOnMainThread(() =>
                    {
                        if (!timerHoraActivo || gen != timerHoraGen)
                        {
                            return;
                        }

                        fh = fh.AddSeconds(1);
                        lblFH.Text = fh.ToString("dd/MM/yyyy HH:mm:ss");

                        StartTimerHora();
                    });
                });

                return false;
            });
        }
    }
}
