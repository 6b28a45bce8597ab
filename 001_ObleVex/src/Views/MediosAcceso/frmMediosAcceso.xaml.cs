/*
 * Lets the logged-in user pick a terminal and a worker, then register one of two fingerprints for
 * that worker on that terminal through the web service while the page shows the capture progress.
 * The constructor stores the user's company and worker and starts an async load that fills the two
 * pickers. Tapping a fingerprint image records which fingerprint (1 or 2) and opens the
 * registration panel. The start button asks the service to begin capture and starts a one-second
 * polling loop. Each poll reads the status and passes its step number to SetPaso, which redraws
 * the step labels and the button on the main thread.
 */
using System;
using System.Collections.Generic;

using Xamarin.Forms;

namespace ObleVex.Views.MediosAcceso
{
    using ObleVex.UtilitiesLayer.Structures;
    using ObleVex.Code;
    using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
    using System.Threading.Tasks;
    using ObleVex.UtilitiesLayer.Code;
    using Forms.Resx;
    using Acr.UserDialogs;

    /// <summary>
    /// Definición de los medios de acceso
    /// </summary>
    public partial class frmMediosAcceso : ContentPage
    {
        // Variables internas
        private IxtaTec ws;
        /// <summary>
        /// Fingerprint being registered, 1 or 2, taken from the tapped image's command parameter;
        /// stays 0 until an image is tapped.
        /// </summary>
        private int _num_huella = 0;
        /// <summary>
        /// Bound to cboTerminales in frm_load; stays null if loading fails.
        /// </summary>
        private List<Terminal> _terminales;
        /// <summary>
        /// Bound to cboTrabajadores in frm_load; stays null if loading fails.
        /// </summary>
        private List<Trabajador> _trabajadores;
        /// <summary>
        /// Company and worker of the logged-in user, sent with every capture request; the defaults
        /// only last until the constructor overwrites them.
        /// </summary>
        private int _curr_emp = -1;
        private string _curr_trab = "";

        public frmMediosAcceso()
        {
            InitializeComponent();
            Title = "Medios de acceso";
            this._curr_emp = AppBase.gUsuario.Empresa;
            this._curr_trab = AppBase.gUsuario.Trabajador;
            // Init is not awaited, so the page is built before the data arrives and the pickers
            // fill in when the load completes.
            Init();
        }

        /// <summary>
        /// Inicializa la instancia del objeto, y llama al método de carga de datos
        /// </summary>
        /// <returns></returns>
        private async Task<bool> Init()
        {
            // Must run before frm_load, because frm_load calls methods on ws.
            ws = AppUtilities.GetConnectedWS();
            return await frm_load();
        }

        /// <summary>
        /// Método de carga de datos del formulario
        /// </summary>
        /// <returns></returns>
        private async Task<bool> frm_load()
        {
            // The loading dialog is hidden after both catch blocks, so it closes whether loading
            // succeeds or fails.
            AppUtilities.Mensajes_LoadingShow(AppResources.LoadingData);
            try
            {
                // The same constant 202 is passed as the fourth argument of HuellaCapturar later
                // on.
                this._terminales = await this.ws.GetTerminales( new int[] { 202 });
                cboTerminales.ItemsSource = this._terminales;

                this._trabajadores = await this.ws.GetTrabajadoresOfSup();
                cboTrabajadores.ItemsSource = this._trabajadores;
            }
            catch (NotLoggedException)
            {
                // When the session has ended, the user is sent back to login. The code below still
                // resets the page to step 0.
                AppUtilities.GoToLogin(true);
            }
            catch (Exception ex)
            {
                // Other errors are only logged. The pickers may stay empty, and the page still
                // shows the selection panel.
                AppUtilities.AddLog(ex);
            }
            this.SetPaso(0);
            AppUtilities.Mensajes_LoadingHide();

            return true;
        }


        /// <summary>
        /// Both pickers must have a selection before a fingerprint can be chosen. Otherwise an
        /// alert is shown and nothing changes.
        /// </summary>
        private async void btnCapturarHuella_Clicked(object sender, EventArgs e)
        {
            if (cboTerminales.SelectedItem == null)
            {
                await DisplayAlert("Capturar huella", "Por favor, seleccione el terminal.", "Aceptar");
                return;
            }

            if (cboTrabajadores.SelectedItem == null)
            {
                await DisplayAlert("Capturar huella", "Por favor, seleccione el trabajador.", "Aceptar");
                return;
            }

            // Expects the sender to be an Image whose first gesture recognizer is a
            // TapGestureRecognizer carrying the fingerprint number. For example, a parameter of
            // "2" gives 2, and a null parameter converts to 0.
            var imgRecognizer = (TapGestureRecognizer)((Image)sender).GestureRecognizers[0];
            this._num_huella = Convert.ToInt32( imgRecognizer.CommandParameter );

            this.SetPaso(1);
        }


        /// <summary>
        /// Step numbers are 0 for selection, 1 for ready, 2 to 5 for progress, 100 for starting,
        /// 254 for error and 255 for success. Any other number leaves the screen unchanged.
        /// </summary>
        private async void SetPaso(int iPaso, bool isError = false)
        {
            // All changes are queued to the main thread, so the method returns before the screen
            // updates and can be called from timer callbacks.
            Device.BeginInvokeOnMainThread(() =>
            {
                switch (iPaso)
                {
                    case 0: // Inicio
                        this.panel_registro_huella.IsVisible = false;
                        this.panel_select.IsVisible = true;
                        break;

                    case 1: // Preparado
                        this.panel_registro_huella.IsVisible = true;
                        this.panel_select.IsVisible = false;

                        // Step 1 clears every highlight and restores the lbl07 text that steps 254
                        // and 255 replace.
                        this.lbl01.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl02.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl03.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl04.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl05.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl06.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl07.Style = (Style)this.Resources["paso_inactivo"];

                        this.lbl07.Text = "6. Fin";

                        // For any other value of _num_huella, the button keeps its previous text
                        // and enabled state.
                        if (this._num_huella == 1)
                        {
                            this.btnIniciarLectura.Text = "Iniciar Registro Huella 1";
                            this.btnIniciarLectura.IsEnabled = true;
                        }
                        else if (this._num_huella == 2)
                        {
                            this.btnIniciarLectura.Text = "Iniciar Registro Huella 2";
                            this.btnIniciarLectura.IsEnabled = true;
                        }

                        this.lblInfo.Text = "";
                        break;

                    case 2: // Iniciado
                        this.panel_registro_huella.IsVisible = true;
                        this.panel_select.IsVisible = false;

                        this.lbl01.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl02.Style = (Style)this.Resources["paso_inactivo"];
                        // Steps 2 to 5 each highlight one label: 2 lights lbl03, 3 lbl04, 4 lbl05
                        // and 5 lbl06. No shown step highlights lbl01.
                        this.lbl03.Style = (Style)this.Resources["paso_activo"];
                        this.lbl04.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl05.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl06.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl07.Style = (Style)this.Resources["paso_inactivo"];

                        this.lbl07.Text = "6. Fin";

                        this.btnIniciarLectura.Text = "En proceso ...";
                        this.btnIniciarLectura.IsEnabled = false;
                        this.lblInfo.Text = "";
                        break;

                    case 3: // Fase 1
                        this.panel_registro_huella.IsVisible = true;
                        this.panel_select.IsVisible = false;

                        this.lbl01.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl02.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl03.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl04.Style = (Style)this.Resources["paso_activo"];
                        this.lbl05.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl06.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl07.Style = (Style)this.Resources["paso_inactivo"];

                        this.lbl07.Text = "6. Fin";

                        // Steps 3 to 5 leave lblInfo alone, so the message written by the poll
                        // stays visible.
                        this.btnIniciarLectura.Text = "En proceso ...";
                        this.btnIniciarLectura.IsEnabled = false;
                        break;

                    case 4: // Fase 2
                        this.panel_registro_huella.IsVisible = true;
                        this.panel_select.IsVisible = false;

                        this.lbl01.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl02.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl03.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl04.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl05.Style = (Style)this.Resources["paso_activo"];
                        this.lbl06.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl07.Style = (Style)this.Resources["paso_inactivo"];

                        this.lbl07.Text = "6. Fin";

                        this.btnIniciarLectura.Text = "En proceso ...";
                        this.btnIniciarLectura.IsEnabled = false;
                        break;

                    case 5: // Fase 3
                        this.panel_registro_huella.IsVisible = true;
                        this.panel_select.IsVisible = false;

                        this.lbl01.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl02.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl03.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl04.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl05.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl06.Style = (Style)this.Resources["paso_activo"];
                        this.lbl07.Style = (Style)this.Resources["paso_inactivo"];

                        this.lbl07.Text = "6. Fin";

                        this.btnIniciarLectura.Text = "En proceso ...";
                        this.btnIniciarLectura.IsEnabled = false;
                        break;

                    // Set just before a capture request, and also used when the service reports
                    // step 0, so lbl02 is lit while the capture is starting.
                    case 100: // Comenzando ...
                        this.panel_registro_huella.IsVisible = true;
                        this.panel_select.IsVisible = false;

                        this.lbl01.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl02.Style = (Style)this.Resources["paso_activo"];
                        this.lbl03.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl04.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl05.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl06.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl07.Style = (Style)this.Resources["paso_inactivo"];

                        this.lbl07.Text = "6. Fin";

                        this.btnIniciarLectura.Text = "Iniciando proceso ...";
                        this.btnIniciarLectura.IsEnabled = false;
                        this.lblInfo.Text = "";
                        break;

                    // 254 is the error state, and a poll that throws also forces it. 255 is
                    // success. Both keep the registration panel open.
                    case 255:   // Finalizado
                    case 254:   // Finalizado
                        this.panel_registro_huella.IsVisible = true;
                        this.panel_select.IsVisible = false;

                        this.lbl01.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl02.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl03.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl04.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl05.Style = (Style)this.Resources["paso_inactivo"];
                        this.lbl06.Style = (Style)this.Resources["paso_inactivo"];

                        if (iPaso == 254)
                        {
                            this.lbl07.Text = "6. Error en la captura";
                            this.lbl07.Style = (Style)this.Resources["paso_err"];
                            // Refreshes the fingerprint images for the selected worker so they
                            // reflect the new result. The handler reads the picker directly, so
                            // the null sender is enough.
                            this.cboTrabajadores_SelectedIndexChanged(null, new EventArgs());

                            // After an error the button is re-enabled, so the same capture can be
                            // retried.
                            this.btnIniciarLectura.Text = "Iniciar";
                            this.btnIniciarLectura.IsEnabled = true;
                        }
                        else
                        {
                            this.lbl07.Text = "6. Registrado Correctamente";
                            this.lbl07.Style = (Style)this.Resources["paso_ok"];
                            this.cboTrabajadores_SelectedIndexChanged(null, new EventArgs());

                            // After fingerprint 1 succeeds, an action sheet offers to go straight
                            // to fingerprint 2. Cancelling returns to the selection panel.
                            if (this._num_huella == 1)
                            {
                                UserDialogs.Instance.ActionSheet( new ActionSheetConfig() 
                                {
                                    Title = "Huella 1 registrada correctamente"
                                }
                                .Add("Iniciar Registro Huella 2", async () => { 
                                    
                                    // huella 1 correcta, iniciar proceso huella 2
                                    int _curr_termId = -1;
                                    // Same extraction as in btnIniciarLectura_Clicked. If a picker
                                    // is empty or a cast fails, the values stay -1.
                                    long _curr_huellaTerm = -1;
                                    try
                                    {
                                        _curr_termId = ((Terminal)this.cboTerminales.SelectedItem).TerminalId;
                                        _curr_huellaTerm = ((Trabajador)this.cboTrabajadores.SelectedItem).UserTerminal;
                                    }
                                    catch (Exception) { }
                                    // The fingerprint number must change before the request below,
                                    // because HuellaCapturar receives _num_huella.
                                    this._num_huella = 2;
                                    this.btnIniciarLectura.Text = "Iniciar Registro Huella 2";
                                    this.btnIniciarLectura.IsEnabled = true;
                                    // Shows the starting step and disables the button while the
                                    // request for fingerprint 2 runs.
                                    SetPaso(100);
                                    // Starts capture of fingerprint 2 with the same arguments as
                                    // the button handler, then begins polling if it is accepted.
                                    try
                                    {
                                        if (await this.ws.HuellaCapturar( this._curr_emp, this._curr_trab, _curr_termId, 202, _curr_huellaTerm, this._num_huella))
                                        {
                                            // Polling starts only when the service accepts the
                                            // capture. A false result shows the generic error
                                            // message instead.
                                            StartTimerHora();
                                        } else
                                            await AppUtilities.Mensajes_ErrorAsync(AppResources.OperacionNOOk, "Error");
                                    } catch (Exception ex)
                                    {
                                        await AppUtilities.Mensajes_ErrorAsync(ex.Message, "Error");
                                    }
                                }, "huella_no.png")
                                .SetCancel("Aceptar", () => this.SetPaso(0)));
                            } else if (this._num_huella == 2)
                            {
                                // After fingerprint 2 succeeds, the page resets to fingerprint 1,
                                // so the next start begins a fresh pair.
                                this._num_huella = 1;
                                this.btnIniciarLectura.Text = "Iniciar Registro Huella 1";
                                this.btnIniciarLectura.IsEnabled = true;
                                UserDialogs.Instance.ActionSheet(new ActionSheetConfig()
                                {
                                    Title = "Huella 2 registrada correctamente"
                                }
                                .SetCancel("Volver", () => this.SetPaso(0)));
                            }
                        }
                        break;
                }
            });
        }
        /// <summary>
        /// Returns to the selection panel without stopping a poll that is already pending, which
        /// may switch the panels again on its next tick.
        /// </summary>
        private void btnVolver_Clicked(object sender, EventArgs e)
        {
            this.SetPaso(0);
        }


        /// <summary>
        /// Starts a capture for the selected terminal and worker, using the fingerprint chosen by
        /// tapping an image.
        /// </summary>
        private async void btnIniciarLectura_Clicked(object sender, EventArgs e)
        {
            int _curr_termId = -1;
            long _curr_huellaTerm = -1;
            try
            {
                // An empty picker or a failed cast throws here. The exception is swallowed, and
                // the -1 values are rejected just below.
                _curr_termId = ((Terminal)this.cboTerminales.SelectedItem).TerminalId;
                _curr_huellaTerm = ((Trabajador)this.cboTrabajadores.SelectedItem).UserTerminal;
            }
            catch (Exception) { }

            if (_curr_termId == -1)
            {
                await DisplayAlert(Title, "Terminal no definido correctamente. Por favor, contacte con su proveedor", "Aceptar");
                return;
            }
            if (_curr_huellaTerm == -1)
            {
                await DisplayAlert(Title, "Cógido de trabajador no definido correctamente. Por favor, contacte con su proveedor", "Aceptar");
                return;
            }

            // Step 100 disables the button before the request, so it cannot be pressed again while
            // the call is running.
            this.SetPaso(100);
            try
            {
                // Arguments are the user's company and worker, the terminal id, 202, the selected
                // worker's terminal user code and the fingerprint number. Polling starts only when
                // the result is true.
                if (await this.ws.HuellaCapturar(this._curr_emp, this._curr_trab, _curr_termId, 202, _curr_huellaTerm, this._num_huella))
                {
                    StartTimerHora();
                } else
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.OperacionNOOk, "Error");
            } catch (Exception ex)
            {
                await AppUtilities.Mensajes_ErrorAsync(ex.Message ,"Error");
            }
        }


        /// <summary>
        /// Opens the consent page modally on top of this page.
        /// </summary>
        private async void btnRGPD_Clicked(object sender, EventArgs e)
        {
            await this.Navigation.PushModalAsync(new frmMediosAccesoRGPD());
        }


        /// <summary>
        /// Sets the two fingerprint images for the selected worker. It runs on picker changes and
        /// again from SetPaso when a capture ends.
        /// </summary>
        private async void cboTrabajadores_SelectedIndexChanged(object sender, EventArgs e)
        {
            // With no worker selected this is null, and the property access below throws. The
            // exception is logged by the catch block.
            Trabajador _tmp_trab = (Trabajador)this.cboTrabajadores.SelectedItem;
            // Gets its own connection rather than using ws, so it can run even if called before
            // Init has set the field.
            IxtaTec _tmp_ws = AppUtilities.GetConnectedWS();

            try
            {
                // Both images are reset to the registered icon before the query, so an icon from
                // the previous worker does not stay on screen.
                this.btnCapturarHuella.Source = "huella_ok";
                this.btnCapturarHuella2.Source = "huella_ok";
                // Each entry stands for one fingerprint: index 0 for fingerprint 1 and index 1 for
                // fingerprint 2. "1" keeps huella_ok, any other non-blank value shows huella_no,
                // and a missing or blank entry hides the image. For example, ["1", ""] shows the
                // first image as registered and hides the second. A null result leaves visibility
                // unchanged.
                var _tmp_hdest = await _tmp_ws.GetMediosTrab(_tmp_trab.Empresa, _tmp_trab.Trabajador);
                if (_tmp_hdest != null)
                {
                    if (_tmp_hdest.Count > 0 && !String.IsNullOrWhiteSpace(_tmp_hdest[0]))
                    {
                        this.btnCapturarHuella.IsVisible = true;
                        if (!_tmp_hdest[0].Equals("1"))
                            this.btnCapturarHuella.Source = "huella_no";
                    } else
                    {
                        this.btnCapturarHuella.IsVisible = false;
                    }

                    if (_tmp_hdest.Count > 1 && !String.IsNullOrWhiteSpace(_tmp_hdest[1]))
                    {
                        this.btnCapturarHuella2.IsVisible = true;
                        if (!_tmp_hdest[1].Equals("1"))
                            this.btnCapturarHuella2.Source = "huella_no";
                    }
                    else
                    {
                        this.btnCapturarHuella2.IsVisible = false;
                    }
                }
            }
            catch (Exception ex)
            {
                await AppUtilities.AddLog(ex);
            }
        }


        /// <summary>
        /// Only calls the base implementation and does not stop polling.
        /// </summary>
        protected override void OnAppearing()
        {
            base.OnAppearing();
        }


        /// <summary>
        /// Only calls the base implementation, so a pending poll can still run after the page is
        /// hidden.
        /// </summary>
        protected override void OnDisappearing()
        {
            base.OnDisappearing();
        }

        /// <summary>
        /// Schedules a single poll one second ahead. Each poll that is not finished schedules the
        /// next, so only one poll is pending at a time and each waits for the previous reply. A
        /// typical run reports steps 100, 2, 3, 4, 5 and then 255.
        /// </summary>
        private void StartTimerHora()
        {
            Device.StartTimer(TimeSpan.FromSeconds(1), () =>
            {
                Task.Factory.StartNew(() =>
                {
                    Device.BeginInvokeOnMainThread(async () =>
                    {
                        long _tmp_hTerm = -1;
                        // Reads the currently selected worker on every tick, so the status follows
                        // the picker rather than the worker the capture began with.
                        _tmp_hTerm = ((Trabajador)this.cboTrabajadores.SelectedItem).UserTerminal;

                        try
                        {
                            // Sends the worker's terminal user code, the same value passed as the
                            // fifth argument to HuellaCapturar.
                            var _tmp_hstatus = await this.ws.HuellaStatus(_tmp_hTerm);

                            this.lblInfo.Text = _tmp_hstatus.Mensaje;
                            // Step 0 from the service is shown as 100 (starting), because
                            // SetPaso(0) would bring back the selection panel.
                            if (_tmp_hstatus.iPaso == 0) _tmp_hstatus.iPaso = 100;
                            this.SetPaso(_tmp_hstatus.iPaso, _tmp_hstatus.isError);

                            // The loop ends only when the service reports that the capture is
                            // finished or the call throws.
                            if (!_tmp_hstatus.Finalizado)
                                this.StartTimerHora();
                        }
                        catch (Exception)
                        {
                            // Any failure during the poll shows the error state. Because no new
                            // timer is scheduled, polling stops.
                            this.SetPaso(254);
                        }
                    });
                });
                // Returning false makes the timer fire only once; the next tick comes only from
                // the call in the poll above.
                return false;
            });
        }
    }
}
