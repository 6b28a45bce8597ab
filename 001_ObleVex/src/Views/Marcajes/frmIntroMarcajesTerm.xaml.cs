/*
 * Records a clock-in or clock-out for a worker, either as a presence mark ("PRE") or as an access
 * ("ACC"). The worker is found by ID, NIF, QR scan or NFC read, or picked from a list. Each path
 * ends in set_trabajador, which stores the choice in _trab_selected and reloads the incidence
 * picker when the company changes. btnEnviar_Click builds a Marcaje from that worker, tipoMov, the
 * chosen incidence and the GPS position, sends it, and then clears the selection. Callers must run
 * frm_load, or frm_load_accesos, after construction, since that is what loads the lists and starts
 * the clock. A self-restarting one-second timer advances a displayed clock, fh, seeded from server
 * time; it pauses while the page is hidden and catches up when the page reappears.
 */
using Acr.UserDialogs;
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using ObleVex.ViewModels;
using ObleVex.Views.Vigilance;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ZXing.Net.Mobile.Forms;


namespace ObleVex.Views.Marcajes
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class frmIntroMarcajesTerm : ContentPage
    {
        readonly IntroMarcajesVM viewModel;
        /// <summary>
        /// Kept in the same order as the cboIncidencias items, so a picker index maps straight into
        /// this list. It is reloaded whenever the selected worker's company changes.
        /// </summary>
        private List<Incidencia> incidencias;
        /// <summary>
        /// Kept in the same order as the cboTrabajador items. It is filled only in "PRE" mode.
        /// </summary>
        private List<Trabajador> trabajadores;
        /// <summary>
        /// Incidence id sent as IncidenciaId; 0 when no incidence is selected.
        /// </summary>
        private int _incidencia_select;

        /// <summary>
        /// "E" for entry or "S" for exit. UI_tipomov resets any other value to "E".
        /// </summary>
        private string tipoMov = "E";
        /// <summary>
        /// Displayed clock. It is seeded from AppBase.ServerDateTime and advanced by one second per
        /// timer tick instead of being read from the device clock.
        /// </summary>
        private DateTime fh;
        /// <summary>
        /// False while the page is hidden. A pending tick then returns without re-arming the timer.
        /// </summary>
        private bool timerHoraActivo = true;
        /// <summary>
        /// Generation of the current timer chain. Each restart increments it, so ticks from an
        /// older chain stop.
        /// </summary>
        private int timerHoraGen;
        private DateTime pausaUtc;

        /// <summary>
        /// Worker the next send goes to. While it is null, btnEnviar_Click refuses to send, and
        /// every send attempt sets it back to null.
        /// </summary>
        private Trabajador _trab_selected;

        /// <summary>
        /// "ACC" is set only by frm_load_accesos, which also makes fillDatos skip loading the
        /// incidence and worker lists.
        /// </summary>
        private string tipo_marcaje = "PRE";    //PRE, ACC

        public frmIntroMarcajesTerm()
        {
            InitializeComponent();
        }

        /// <summary>
        /// On first appearance timerHoraActivo is still true, so nothing happens and frm_load
        /// starts the clock. After a hide, the hidden time is added to fh: hidden at 10:00:00 for
        /// 30 s, the clock resumes at 10:00:30. The generation is bumped before restarting so any
        /// tick left from the old chain stops.
        /// </summary>
        protected override void OnAppearing()
        {
            base.OnAppearing();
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
            // Only a flag is set. Any pending tick sees it and ends the chain.
            timerHoraActivo = false;
            pausaUtc = DateTime.UtcNow;
            base.OnDisappearing();
        }

        /// <summary>
        /// Must be used instead of frm_load, not before it, because tipo_marcaje has to be "ACC"
        /// before fillDatos checks it.
        /// </summary>
        public void frm_load_accesos()
        {
            tipo_marcaje = "ACC";
            btnEnviar.Text = "Enviar Acceso";

            lblIncidencia.IsVisible = false;
            cboIncidencias.IsVisible = false;

            frm_load();
        }
        /// <summary>
        /// The order matters: fillDatos sets fh before StartTimerHora starts counting from it.
        /// UI_Trab(0) then hides every entry panel and the send button until an identification
        /// method is tapped.
        /// </summary>
        public async Task frm_load()
        {
            UI_tipomov();
            await fillDatos();
            StartTimerHora();
            UI_Trab(0);

            lblNOTA.IsVisible = AppBase.bObligarGPS;
        }


        #region events

        /// <summary>
        /// SelectedIndex becomes -1 when set_trabajador clears the items, which resets the id to 0.
        /// </summary>
        private void CboIncidencias_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (cboIncidencias.SelectedIndex == -1)
            {
                _incidencia_select = 0;
                return;
            }
            _incidencia_select = incidencias[cboIncidencias.SelectedIndex].Incidencia;
        }
        /// <summary>
        /// The picker index is valid for trabajadores because the items were added in list order.
        /// Sending is enabled at once, without a server lookup.
        /// </summary>
        private void cboTrabajador_SelectedIndexChanged(object sender, EventArgs e)
        {
            Trabajador t = trabajadores[cboTrabajador.SelectedIndex];
            set_trabajador(t.Empresa, t.Trabajador, t.TrabajadorName);
            btnEnviar.IsEnabled = true;
        }

        private void OnEntradaTapped(object sender, EventArgs args)
        {
            tipoMov = "E";
            UI_tipomov();
        }
        private void OnSalidaTapped(object sender, EventArgs args)
        {
            tipoMov = "S";
            UI_tipomov();
        }
        /// <summary>
        /// UI_Trab ids: 1 ID, 2 NIF, 3 QR, 4 NFC, 5 search panel.
        /// </summary>
        private void OnTipoIdTapped(object sender, EventArgs e)
        {
            UI_Trab(1);
        }
        private void OnTipoNIFTapped(object sender, EventArgs e)
        {
            UI_Trab(2);
        }
        private void OnTipoQRTapped(object sender, EventArgs e)
        {
            UI_Trab(3);
        }
        private void OnTipoNFCTapped(object sender, EventArgs e)
        {
            UI_Trab(4);
        }
        private void OnTipoSearchTapped(object sender, EventArgs e)
        {
            UI_Trab(5);
        }
        #endregion


        /// <summary>
        /// Only "PRE" mode loads data. With no logged-in user, incidences are requested for company
        /// 0. The handlers are attached after the initial SelectedIndex is set, so that assignment
        /// does not run CboIncidencias_SelectedIndexChanged.
        /// </summary>
        private async Task fillDatos()
        {
            if (tipo_marcaje == "PRE")
            {
                try
                {
                    IxtaTec ws = AppUtilities.GetConnectedWS();
                    if (AppBase.gUsuario == null)
                    {
                        incidencias = await ws.GetIncidencias(0, true);
                    }
                    else
                    {
                        incidencias = await ws.GetIncidencias(AppBase.gUsuario.Empresa, true);
                    }

                    await ws.GetFechaHora();

                    trabajadores = await ws.GetTrabajadoresOfSup();
                    ws.DesConectar();

                    //CBO trabajador
                    foreach (Trabajador item in trabajadores)
                    {
                        cboTrabajador.Items.Add(item.TrabajadorName);
                    }

                }
                catch (NotLoggedException) {
                    // After a redirect to login, incidencias may still be null; the check below
                    // covers that case.
                    AppUtilities.GoToLogin(true);
                }
                catch (Exception ex)
                {
                    AppUtilities.AddLog(ex);
                    await DisplayAlert("Obtención de incidencias", "Error al obtener las incidencias: " + ex.Message, "Aceptar");
                }

                // An empty list lets the loop and the Count check run even after a failed request.
                if (incidencias == null) { incidencias = new List<Incidencia>(); }
                foreach (Incidencia incidencia in incidencias)
                {
                    cboIncidencias.Items.Add(incidencia.ToString());
                }
                if (incidencias.Count > 0) { cboIncidencias.SelectedIndex = 0; }

                cboIncidencias.SelectedIndexChanged += CboIncidencias_SelectedIndexChanged;
                cboTrabajador.SelectedIndexChanged += cboTrabajador_SelectedIndexChanged;
            }
            // Runs in both modes, so the clock always starts from the server time.
            fh = AppBase.ServerDateTime;
        }


        /// <summary>
        /// Sending runs as follows: check for a worker, refresh the GPS position if needed, build
        /// the Marcaje with the device's local time, and send it with tipo_marcaje. Success is
        /// shown in green and failure in red. Unless an unexpected exception occurs, the selection
        /// and entry fields are cleared afterwards, so each send needs a fresh identification. The
        /// QR and NFC handlers also call it with a null sender.
        /// </summary>
        private async void btnEnviar_Click(object sender, EventArgs e)
        {
            if (_trab_selected == null)
            {
                await DisplayAlert("", "No se ha seleccionado ningún trabajador.", "Aceptar");
                return;
            }

            bool bGpsOn = AppBase.bObligarGPS;

            bool bError = false;
            string msg = String.Empty;

            if (bGpsOn)
            { lblInfo.Text = "Obteniendo posición GPS ... "; }
            else
            { lblInfo.Text = "Obteniendo datos ... "; }

            lblInfo.TextColor = Color.DarkGray;
            btnEnviar.Text = "Un momento, por favor ...";
            btnEnviar.IsEnabled = false;

            lblInfo.Text = String.Empty;

            try
            {
                UserDialogs.Instance.ShowLoading("Realizando marcaje. Un momento por favor ...");

                IxtaTec ws = AppUtilities.GetConnectedWS();

                Marcaje new_marcaje = new Marcaje();
                new_marcaje.Empresa = _trab_selected.Empresa;
                new_marcaje.Trabajador = _trab_selected.Trabajador;
                new_marcaje.FHLocal = DateTime.Now;
                new_marcaje.TipoMov = tipoMov;
                new_marcaje.TerminalId = AppBase.DeviceId;

                new_marcaje.IncidenciaId = _incidencia_select;

                //obtencion posición
                if (bGpsOn && AppBase.bErrorPosicion)
                {
                    await AppUtilities.Refresh_posicion();

                    if (AppBase.bErrorPosicion)
                    {
                        lblPosicion.Text = string.Format("Error al obtener la posición GPS: '{0}'. Comprueba que esté activo el GPS en el dispositivo.", msg);
                        bError = true;
                    }
                }


                // If the position failed, nothing is sent, and lblPosicion keeps the error text in
                // red through setlblState.
                if (!bError)
                {
                    if (bGpsOn)
                    {
                        new_marcaje.Latitud = AppBase.LastLatitud;
                        new_marcaje.Longitud = AppBase.LastLongitud;
                    }
                    else
                    {
                        // When GPS is not required, a fixed 9999 is sent for both coordinates.
                        new_marcaje.Latitud = 9999d;
                        new_marcaje.Longitud = 9999d;
                    }
                    string descrTipo = "Marcaje";
                    if (tipo_marcaje == "ACC")
                    {
                        descrTipo = "Acceso";
                    }
                    try
                    {
                        // Key reports success. Value is the timestamp the server returns, which is
                        // shown in place of FHLocal.
                        KeyValuePair<bool, DateTime> resul = await ws.UpdateMarcaje(new_marcaje, tipo_marcaje);
                        if (resul.Key)
                        {
                            lblInfo.Text = descrTipo + " creado correctamente con fecha/hora: " + resul.Value.ToString("dd/MM/yyyy HH:mm:ss");
                            lblInfo.TextColor = Color.Green;
                        }
                        else
                        {
                            // Thrown so that the catch below shows the same red error label as a
                            // failed call.
                            throw new Exception("No ha sido posible crear el " + descrTipo.ToLower() + ". Error de respuesta.");
                        }
                    }
                    catch (NotLoggedException) {
                        AppUtilities.GoToLogin(true);
                    }
                    catch (Exception ex)
                    {
                        lblInfo.Text = "Error al crear el " + descrTipo.ToLower();
                        lblInfo.TextColor = Color.Red;
                        AppUtilities.AddLog(ex);
                    }

                    lblPosicion.Text = string.Format("Latitud: {0}; Longitud: {1}", new_marcaje.Latitud, new_marcaje.Longitud);
                }
                setlblState(lblPosicion, bError);

                // This reset runs after both success and failure. It disables sending until
                // another worker is identified.
                btnEnviar.Text = "ENVIAR MARCAJE";
                btnEnviar.IsEnabled = false;
                txtIdTrab.Text = "";
                txtNIFTrab.Text = "";
                _trab_selected = null;
            }
            catch (Exception ex)
            {
                // Only logs the exception. The finally block always dismisses the loading dialog.
                AppUtilities.AddLog(ex);
            }
            finally
            {
                UserDialogs.Instance.HideLoading();
            }
        }
        /// <summary>
        /// An error is shown in red with normal weight; success in green italic.
        /// </summary>
        private void setlblState(Label lbl, bool isError)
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
        /// Each tick is a one-shot timer that updates the label on the main thread and then arms
        /// the next one. The captured gen keeps only one chain alive: if a tick with gen 0 is
        /// pending when OnAppearing raises timerHoraGen to 1, that tick returns and only the new
        /// chain continues.
        /// </summary>
        private void StartTimerHora()
        {
            int gen = timerHoraGen;
            Device.StartTimer(TimeSpan.FromSeconds(1), () =>
            {
                Task.Factory.StartNew(() => {
                    Device.BeginInvokeOnMainThread(() =>
                    {
                        if (!timerHoraActivo || gen != timerHoraGen)
                        {
                            return;
                        }

                        fh = fh.AddSeconds(1);
                        lblFH.Text = fh.ToString("dd/MM/yyyy HH:mm:ss");
                        StartTimerHora(); // start it again
                    });
                });
                return false; // run only once
            });
        }

        /// <summary>
        /// The recursive call at the end runs once, because tipoMov is "E" by then and the first
        /// branch is taken.
        /// </summary>
        private void UI_tipomov()
        {
            if (tipoMov.Equals("E"))
            {
                imgEntrada.Source = "enter_selBL_96.png";
                imgSalida.Source = "exit.png";
                lblSentidoPaso.Text = "Sentido de paso: ENTRADA";
            }
            else if (tipoMov.Equals("S"))
            {
                imgEntrada.Source = "enter.png";
                imgSalida.Source = "exit_selBL_96.png";
                lblSentidoPaso.Text = "Sentido de paso: SALIDA";
            }
            else
            {
                tipoMov = "E";
                UI_tipomov();
            }
        }
        /// <summary>
        /// Id 0 hides everything. Any id disables sending, so switching method requires identifying
        /// the worker again.
        /// </summary>
        private void UI_Trab(int id)
        {
            panel_intro.IsVisible = id > 0;
            panel__id.IsVisible = id == 1;
            panel__nif.IsVisible = id == 2;
            panel__qr.IsVisible = id == 3;
            panel__nfc.IsVisible = id == 4;
            panel__search.IsVisible = id == 5;
            btnEnviar.IsVisible = id > 0;
            btnEnviar.IsEnabled = false;
        }

        /// <summary>
        /// Replaces the selection with a new Trabajador built from the arguments. Incidences are
        /// reloaded only on the first selection or when the company differs: the picker is cleared
        /// and the id reset to 0. Because the method is async void, callers carry on before the
        /// reload finishes.
        /// </summary>
        private async void set_trabajador(int empresa, string trabajador, string nombre)
        {
            bool bChange = false;
            if (_trab_selected == null)
            { bChange = true; }
            else if (_trab_selected.Empresa != empresa)
            { bChange = true; }


            _trab_selected = new Trabajador() { Empresa = empresa, Trabajador = trabajador, TrabajadorName = nombre };
            grid_datos.IsVisible = false;
            btnEnviar.Text = "Enviar marcaje a '" + nombre + "'";

            //si difiere de empresa cargamos incidencias
            if (bChange)
            {
                try
                {
                    IxtaTec ws = AppUtilities.GetConnectedWS();
                    incidencias = await ws.GetIncidencias(empresa, true);
                    ws.DesConectar();

                    if (incidencias == null) { incidencias = new List<Incidencia>(); }
                    cboIncidencias.Items.Clear();
                    foreach (Incidencia incidencia in incidencias)
                    {
                        cboIncidencias.Items.Add(incidencia.ToString());
                    }
                    _incidencia_select = 0;
                    if (incidencias.Count > 0) { cboIncidencias.SelectedIndex = 0; }
                }
                catch (NotLoggedException) {
                    AppUtilities.GoToLogin(true);
                }
                catch (Exception ex)
                {
                    AppUtilities.AddLog(ex);
                    await DisplayAlert("Obtención de incidencias", "Error al obtener las incidencias: " + ex.Message, "Aceptar");
                }
            }
        }
        /// <summary>
        /// Looks up the worker by the given key. If none is found, an alert is shown and sending is
        /// disabled. It returns true whether or not the worker is found.
        /// </summary>
        private async Task<bool> get_trabajador(IxtaTec.FindTrabajadorTipoEnum tipo, string valor)
        {
            Trabajador t = await AppUtilities.GetConnectedWS().FindTrabajador(tipo, valor);
            if (t == null)
            {
                await DisplayAlert("RenroZo Mobile", "No se ha encontrado el trabajador.", "Aceptar");
                btnEnviar.IsEnabled = false;
            }
            else
            {
                set_trabajador(t.Empresa, t.Trabajador, t.TrabajadorName);

                btnEnviar.IsEnabled = true;
            }
            return true;
        }

        #region mobiles

        /// <summary>
        /// Opens the scanner modally and returns true as soon as the page is pushed, before any
        /// scan. On a result, scanning stops and the modal is closed. The code is then looked up as
        /// TarjetaOCode, and the user is offered an immediate send. Lookup exceptions are swallowed
        /// and reported as an invalid code.
        /// </summary>
        private async Task<bool> CheckFromQRCode()
        {
            string code_read = string.Empty;

            var scanPage = new ZXingScannerPage();
            scanPage.OnScanResult += (result) => {
                scanPage.IsScanning = false;
                Device.BeginInvokeOnMainThread(async () => {
                    await Navigation.PopModalAsync();

                    bool bOK = false;
                    code_read = result.Text;

                    IxtaTec ws = AppUtilities.GetConnectedWS();
                    try
                    {
                        Trabajador t = await ws.FindTrabajador(IxtaTec.FindTrabajadorTipoEnum.TarjetaOCode, code_read);
                        bOK = (t != null);
                        if (bOK)
                        {
                            set_trabajador(t.Empresa, t.Trabajador, t.TrabajadorName);
                        }
                        ws.DesConectar();
                    }
                    catch (Exception) { }
                    if (bOK)
                    {
                        btnEnviar.IsEnabled = true;

                        bool bEnviar = await DisplayAlert("Lectura de código", "Trabajador encontrado: '"+_trab_selected.TrabajadorName+" ("+_trab_selected.Trabajador+")'. \u0008¿ Desea enviarlo ahora ?", "Sí", "No");
                        if (bEnviar)
                        {
                            btnEnviar_Click(null, new EventArgs());
                        }
                    }
                    else
                    {
                        await DisplayAlert("Comprobación QR", "El código leído es incorrecto. Por favor, inténtelo de nuevo.", "Aceptar");
                    }
                });
            };

            await Navigation.PushModalAsync(scanPage);

            return true;
        }
        /// <summary>
        /// Unlike the QR path, the read page stays open after each read, and each valid read is
        /// sent at once without confirmation. Only OnCancel closes the modal. The handlers are
        /// attached before frm_load(true) starts reading.
        /// </summary>
        private async Task<bool> CheckFromNFC(bool lectura_continua)
        {
            string code_read = string.Empty;
            var scanPage = new frmVigilance_read_nfc();
            await Navigation.PushModalAsync(scanPage);

            scanPage.OnNFCRead += (object result, EventArgs e) =>
            {
                Device.BeginInvokeOnMainThread(async () =>
                {

                    bool bOK = false;
                    code_read = (string)result;

                    IxtaTec ws = AppUtilities.GetConnectedWS();
                    try
                    {
                        Trabajador t = await ws.FindTrabajador(IxtaTec.FindTrabajadorTipoEnum.TarjetaOCode, code_read);
                        bOK = (t != null);
                        if (bOK)
                        {
                            set_trabajador(t.Empresa, t.Trabajador, t.TrabajadorName);
                        }
                        ws.DesConectar();
                    }
                    catch (Exception) { }
                    if (bOK)
                    {
                        btnEnviar.IsEnabled = true;
                        // The name is read first: btnEnviar_Click clears _trab_selected.
                        string trab_leido = _trab_selected.TrabajadorName + " (" + _trab_selected.Trabajador + ")";
                        // Not awaited, because the handler is async void, so set_texto_acceso runs
                        // once the send reaches its first await.
                        btnEnviar_Click(null, new EventArgs());

                        scanPage.set_texto_acceso(trab_leido);
                    }
                    else
                    {
                        await DisplayAlert("Comprobación Código", "El código leído (" + code_read + ") es incorrecto. Por favor, inténtelo de nuevo.", "Aceptar");
                    }
                });
            };

            scanPage.OnCancel += (object result, EventArgs e) =>
            {
                Device.BeginInvokeOnMainThread(async () =>
                {
                    await Navigation.PopModalAsync();
                });
            };

            try
            {
                await scanPage.frm_load(true);

            }
            catch (Exception ex)
            {
                await DisplayAlert("Error al obtener el código", ex.Message, "Aceptar");
            }

            return true;
        }

        /// <summary>
        /// Blank input skips the lookup, but focus still moves to the send button.
        /// </summary>
        private async void BtnIdOK_Clicked(object sender, EventArgs e)
        {
            string trab_id = txtIdTrab.Text;
            try
            {
                if (!string.IsNullOrWhiteSpace(trab_id))
                {

                    await get_trabajador(IxtaTec.FindTrabajadorTipoEnum.NumUserTerminal, trab_id);
                }

                btnEnviar.Focus(); //focus enviar
            }
            catch (Exception ex)
            {
                await DisplayAlert("RenroZo Mobile", ex.Message, "Aceptar");
            }
        }

        /// <summary>
        /// Same flow as BtnIdOK_Clicked, but it searches by NIF.
        /// </summary>
        private async void BtnNIFOK_Clicked(object sender, EventArgs e)
        {
            string trab_nif = txtNIFTrab.Text;
            try
            {
                if (!string.IsNullOrWhiteSpace(trab_nif))
                {
                    await get_trabajador(IxtaTec.FindTrabajadorTipoEnum.NIF, trab_nif);
                }

                btnEnviar.Focus(); //focus enviar

            }
            catch (Exception ex)
            {
                await DisplayAlert("RenroZo Mobile", ex.Message, "Aceptar");
            }
        }

        private async void BtnQR_Clicked(object sender, EventArgs e)
        {
            await CheckFromQRCode();
        }

        /// <summary>
        /// NFC support is checked before whether it is enabled, so each case gets its own error
        /// message.
        /// </summary>
        private async void BtnNFC_Clicked(object sender, EventArgs e)
        {
            if (NFCManager.IsNFCSupported())
            {
                if (NFCManager.IsNFCEnabled())
                {
                    await CheckFromNFC(false);
                }
                else
                {
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.NFCNoHabilitado, "Error");
                }
            }
            else
            {
                await AppUtilities.Mensajes_ErrorAsync(AppResources.NFCNoSoportado, "Error");
            }
        }
        #endregion

    }
}
