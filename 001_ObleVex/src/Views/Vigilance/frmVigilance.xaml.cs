/*
 * Runs a guard patrol round: it loads the assigned rounds, incident types and reading
 * configuration from the web service, then lets the user start a round, pick a checkpoint, verify
 * it by QR or NFC and send a checkpoint mark. The active round and current order live in
 * AdvConfig.VIG_RondaActual and VIG_OrdenActual, where -1 means none, and the round list is cached
 * in AppBase.VIG_RondasInfo. SetRondaUI switches the panels from that state and builds the pending
 * point list, which btnEnviar_Click then walks by order. frm_load fills the data and starts a
 * clock label seeded from server time, which pauses while the page is hidden.
 */
namespace ObleVex.Views.Vigilance
{
    using ObleVex.Code;
    using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
    using static ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS.IxtaTec;
    using ObleVex.UtilitiesLayer.Code;
    using ObleVex.UtilitiesLayer.Structures;
    using Marcaje = ObleVex.UtilitiesLayer.Structures.Vigilance.Marcaje;
    using ObleVex.UtilitiesLayer.Structures.Vigilance;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using System.Threading.Tasks;
    using Xamarin.Essentials;
    using Xamarin.Forms;
    using Xamarin.Forms.Xaml;
    using ZXing.Net.Mobile.Forms;

    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class frmVigilance : ContentPage
    {
        /// <summary>
        /// Incident types from the server, added to cboIncidencias in the same order, so a combo
        /// index maps straight to an entry here.
        /// </summary>
        private List<Incidencia> incidencias;
        /// <summary>
        /// Reading configuration; when the server returns none it becomes QR-only, and its GPS type
        /// decides whether marks carry coordinates.
        /// </summary>
        private Ws_vig_config ConfigVigilance;
        /// <summary>
        /// Global QR permission from ConfigVigilance, combined with each point's own reading type
        /// when a point is selected.
        /// </summary>
        private bool code_qr_active;
        private bool code_nfc_active;
        private bool actual_nfc;  // A través de esta variable se identifica si el código que se está leyendo es de NFC o no. Si no lo es, es QR
        /// <summary>
        /// Selected incident code; 0 stands for no incident.
        /// </summary>
        private int _incidencia_select;
        /// <summary>
        /// Clock shown in lblFH, seeded from AppBase.ServerDateTime, advanced one second per tick
        /// and by the hidden time when the page reappears.
        /// </summary>
        private DateTime fh;
        /// <summary>
        /// Cleared when the page disappears so pending ticks stop changing the clock.
        /// </summary>
        private bool timerHoraActivo = true;
        /// <summary>
        /// Generation of the tick chain; each chain captures it and stops once it changes, so
        /// resuming never leaves two chains adding seconds.
        /// </summary>
        private int timerHoraGen;
        /// <summary>
        /// UTC instant the page was hidden, used to catch the clock up on return.
        /// </summary>
        private DateTime pausaUtc;
        /// <summary>
        /// Pending checkpoints of the active round from GetPuntosInicio; null until SetRondaUI
        /// builds them, which btnEnviar_Click treats as a round with no points.
        /// </summary>
        private List<Ronda_Inicio> puntos;  // Puntos

        /// <summary>
        /// Loads nothing itself; frm_load fills the data and starts the clock.
        /// </summary>
        public frmVigilance()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Resumes only after a pause; on first appearance timerHoraActivo is already true, so the
        /// clock is started by frm_load instead.
        /// </summary>
        protected override void OnAppearing()
        {
            base.OnAppearing();
            if (!timerHoraActivo)
            {
                // Catches the clock up by the hidden time, e.g. a clock at 10:00:00 hidden for 45
                // s resumes at 10:00:45.
                fh = fh.Add(DateTime.UtcNow - pausaUtc);
                timerHoraActivo = true;
                // A new generation retires any tick still queued from the previous chain before a
                // fresh one starts.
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

        /// <summary>
        /// Each step swallows its own exceptions, so the clock still starts when loading fails;
        /// SetRondaUI runs last so it sees the freshly loaded round data.
        /// </summary>
        public async void frm_load()
        {
            // Cargar la información del formulario (rutas)
            try
            {
                await FillDatos();
            }
            catch { }

            try
            {
                StartTimerHora();
            }
            catch { }

            SetRondaUI();
        }

        /// <summary>
        /// Requires a selected round and confirmation; the round is recorded in AdvConfig with
        /// order 0 and no marks, then SetRondaUI switches to the main panel and builds the point
        /// list.
        /// </summary>
        private async void btnIniciar_Click(object sender, EventArgs e)
        {
            if (cboRondas.SelectedItem == null)
            {
                await DisplayAlert("Iniciar Ronda", "Por favor, seleccione la ronda que desea iniciar", "Aceptar");
                return;
            }

            if (await DisplayAlert("Iniciar ronda", "¿ Desea iniciar la ronda seleccionada ?", "Sí", "No"))
            {
                var ronda = (Ronda_Inicio) cboRondas.SelectedItem;
                AdvConfig.VIG_RondaActual = ronda.RondaUID;
                AdvConfig.VIG_OrdenActual = 0;      /// Start = 0
                AdvConfig.VIG_HoraInicio = DateTime.Now;
                AdvConfig.VIG_Marcajes = null;

                SetRondaUI();
            }
        }

        /// <summary>
        /// Clears the round state and the cached round info, so the next load of this page fetches
        /// rounds again, then returns to the previous page.
        /// </summary>
        private async void btnFinalizar_Click(object sender, EventArgs e)
        {
            if (await DisplayAlert("Finalizar ronda", "¿ Desea finalizar la ronda actual ?", "Sí", "No"))
            {
                SetRondaActualToNull();

                // Volver a la pantalla anterior
                await Navigation.PopAsync();
            }
        }

        /// <summary>
        /// Maps the combo index to the incident code; -1 (nothing selected) gives 0.
        /// </summary>
        private void CboIncidencias_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (cboIncidencias.SelectedIndex == -1)
            {
                _incidencia_select = 0;
            }
            else
            {
                _incidencia_select = incidencias[cboIncidencias.SelectedIndex].Incidencia;
            }
        }

        /// <summary>
        /// Stores the chosen point's RondaUID as the current order and picks its reading mode: QR
        /// wins over NFC, and either needs both the global flag and the point's own TipoLectura.
        /// </summary>
        private void CboHorasPaso_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (cboHorasPaso.SelectedIndex == -1)
            {
                // -1 also makes btnEnviar_Click skip moving to the next point.
                AdvConfig.VIG_OrdenActual = -1;
                return;
            }
            else
            {
                var puntoRonda = (Ronda_Inicio) cboHorasPaso.SelectedItem;
                AdvConfig.VIG_OrdenActual = puntoRonda.RondaUID;

                // Controlar el punto seleccionado para ver si es QR o NFC
                string punto = puntoRonda.PuntoId;
                // Matches the point's details by id; the first match is used.
                var info = AppBase.VIG_RondasInfo.Puntos.Where(itm => itm.Punto == punto).FirstOrDefault();

                btnLeerCodigo.Text = "Leer código";

                if (info != null)
                {
                    // A throwaway config wraps the point's TipoLectura so IsActiveType can test
                    // it.
                    var config = new Ws_vig_config();
                    config.TipoValidacion = info.TipoLectura;

                    if (code_qr_active && config.IsActiveType(Ws_config_types.CodigoQR_Barras))
                    {
                        btnLeerCodigo.IsEnabled = true;
                        btnLeerCodigo.Text = "Leer código QR";
                        actual_nfc = false;
                    }
                    else if (code_nfc_active && config.IsActiveType(Ws_config_types.NFC))
                    {
                        btnLeerCodigo.IsEnabled = true;
                        btnLeerCodigo.Text = "Leer código NFC";
                        actual_nfc = true;
                    }
                    else
                    {
                        btnLeerCodigo.IsEnabled = false;
                    }

                    // Send stays disabled while a reading is possible; a successful read enables
                    // it, so a point with no usable reading type is sent directly.
                    btnEnviar.IsEnabled = !btnLeerCodigo.IsEnabled;
                    // Returning here skips the global fallback below.
                    return;
                }
            }

            // Reached when the selected point has no entry in Puntos; then only the global flags
            // decide the reading mode.
            if (code_qr_active)
            {
                btnLeerCodigo.IsEnabled = true;
                btnLeerCodigo.Text = "Leer código QR";
                actual_nfc = false;
            }
            else if (code_nfc_active)
            {
                btnLeerCodigo.IsEnabled = true;
                btnLeerCodigo.Text = "Leer código NFC";
                actual_nfc = true;
            }
            else
            {
                btnLeerCodigo.IsEnabled = false;
            }

            btnEnviar.IsEnabled = !btnLeerCodigo.IsEnabled;
        }

        /// Obtiene los datos del formulario
        private async Task<bool> FillDatos()
        {
            // Breadcrumb of steps reached, shown in the error dialog; for example "0-00-1-" means
            // GetRondasAsignadas threw.
            var comandos = new StringBuilder();
            try
            {
                var ws = AppUtilities.GetConnectedWS();

                // Obtener las rondas asignadas
                comandos.Append("0-");
                // Rounds are refetched when nothing is cached or no round is active; during an
                // active round the cache, whose HorasDePaso SetRondaUI narrows, is kept.
                bool leer = AppBase.VIG_RondasInfo == null || AdvConfig.VIG_RondaActual < 0;
                comandos.Append("00-");
                try
                {
                    // Also refetches when the cache is from another calendar day: a call at 23:59
                    // gives a different yyyyMMdd from 00:05 the next day; any failure here forces
                    // a refetch.
                    leer = leer || !AppBase.VIG_RondasInfo_LastCall.ToString("yyyyMMdd").Equals(DateTime.Now.ToString("yyyyMMdd"));
                }
                catch
                {
                    leer = true;
                }

                if (leer)
                {
                    comandos.Append("1-");
                    AppBase.VIG_RondasInfo = await ws.GetRondasAsignadas();
                    comandos.Append("2-");
                    AppBase.VIG_RondasInfo_LastCall = DateTime.Now;
                }

                // Without a logged-in user, company 0 and worker "0" are sent.
                if (AppBase.gUsuario == null)
                {
                    comandos.Append("3-");
                    incidencias = await ws.GetVigIncidencias(0);
                    comandos.Append("4-");
                    ConfigVigilance = await ws.GetVigConfig(0, "0");
                    comandos.Append("5-");
                }
                else
                {
                    comandos.Append("6-");
                    incidencias = await ws.GetVigIncidencias(AppBase.gUsuario.Empresa);
                    comandos.Append("7-");
                    ConfigVigilance = await ws.GetVigConfig(AppBase.gUsuario.Empresa, AppBase.gUsuario.Trabajador);
                    comandos.Append("8-");
                }

                // With no configuration from the server, TipoValidacion CodigoQR_Barras is used as
                // the default reading mode.
                if (ConfigVigilance == null)
                { ConfigVigilance = new Ws_vig_config() { TipoValidacion = (int)Ws_config_types.CodigoQR_Barras }; }

                // Actualizar variables
                code_qr_active = ConfigVigilance.IsActiveType(Ws_config_types.CodigoQR_Barras);
                // Both flags can be true; the per-point logic then prefers QR.
                code_nfc_active = ConfigVigilance.IsActiveType(Ws_config_types.NFC);

                comandos.Append("9-");

                // Send is the opposite of the reading button, so with no reading type a mark needs
                // no verification.
                btnLeerCodigo.IsEnabled = code_qr_active || code_nfc_active;
                btnEnviar.IsEnabled = !btnLeerCodigo.IsEnabled;

                comandos.Append("10-");

                await ws.GetFechaHora();

                comandos.Append("11-");

                ws.DesConectar();
                comandos.Append("12-");
                // Seeded after the server date/time call and the disconnect.
                fh = AppBase.ServerDateTime;
                cboRondas.ItemsSource = AppBase.VIG_RondasInfo.RondasInicio;
            }
            catch (NotLoggedException)
            {
                // An expired session sends the user to the login page instead of showing an error.
                AppUtilities.GoToLogin(true);
            }
            catch (Exception e)
            {
                await AppUtilities.AddLog(e);
                await DisplayAlert("Obtención de datos", "Error al obtener los datos (" + comandos.ToString() + "): " + e.Message, "Aceptar");
            }

            // After a failure incidencias may be null; an empty list keeps the loop below and
            // later index lookups working.
            if (incidencias == null)
            {
                incidencias = new List<Incidencia>();
            }

            foreach (var inc in incidencias)
            {
                cboIncidencias.Items.Add(inc.ToString());
            }

            if (incidencias.Count > 0)
            {
                // Set before the handler is attached below, so _incidencia_select stays 0 here;
                // btnEnviar_Click reads the combo again anyway.
                cboIncidencias.SelectedIndex = 0;
            }

            cboIncidencias.SelectedIndexChanged += CboIncidencias_SelectedIndexChanged;

            // Returns true on every path; errors are only reported through dialogs.
            return true;
        }

        /// Obtiene los datos de posición GPS
        private async Task<Location> GetPosicion()
        {
            bool isError = false;
            string textError = string.Empty;
            Location position = null;

            // Status text shown while the position refreshes, cleared afterwards.
            lblInfo.Text = "Obteniendo posición GPS ... ";
            try
            {
                await AppUtilities.Refresh_posicion();
                position = new Location(AppBase.LastLatitud, AppBase.LastLongitud);
            }
            catch (Exception e)
            {
                isError = true;
                textError = e.Message;
            }

            lblInfo.Text = String.Empty;

            // Error text goes to lblPosicion and SetlblState paints it red; success paints it
            // green italic.
            if (isError)
            {
                lblPosicion.Text = string.Format("Error al obtener la posición GPS: '{0}'. Comprueba que esté activo el GPS en el dispositivo.", textError);
                position = null;
            }
            else if (position == null)
            {
                lblPosicion.Text = "Error genérico al obtener la posición GPS.";
                isError = true;
            }
            else
            {
                lblPosicion.Text = string.Format("Latitud: {0}; Longitud: {1}", position.Latitude, position.Longitude);
            }

            SetlblState(lblPosicion, isError);
            return position;
        }

        private void btnActualizarPos_Click(object sender, EventArgs e)
        {
            Code.Principal_controllers.OpenFormInMainFromId(300, "");
        }

        /// <summary>
        /// Sends SOS with the user's company and worker, or 0 and "0" without a user; a false reply
        /// is thrown so it reaches the same error dialog.
        /// </summary>
        private async void btnSOS_Clicked(object sender, EventArgs e)
        {
            try
            {
                var ws = AppUtilities.GetConnectedWS();
                bool ok;

                if (AppBase.gUsuario == null)
                {
                    ok = await ws.SET_SOS(0, "0");
                }
                else
                {
                    ok = await ws.SET_SOS(AppBase.gUsuario.Empresa, AppBase.gUsuario.Trabajador);
                }

                if (!ok)
                    throw new Exception("No se ha recibido respuesta positiva del servidor.");

                await DisplayAlert("Mensaje SOS", "Mensaje SOS enviado correctamente.", "Aceptar");
            }
            catch (NotLoggedException)
            {
                AppUtilities.GoToLogin(true);
            }
            catch (Exception ex)
            {
                await AppUtilities.AddLog(ex);
                await DisplayAlert("SOS", "Error al enviar la señal SOS: " + ex.Message, "Aceptar");
            }
        }

        /// <summary>
        /// Needs a selected point; actual_nfc, set when the point was chosen, picks NFC or QR
        /// verification.
        /// </summary>
        private async void btnLeerCodigo_Clicked(object sender, EventArgs e)
        {
            var puntoRonda = (Ronda_Inicio)cboHorasPaso.SelectedItem;
            if (puntoRonda == null)
                return;

            string punto = puntoRonda.PuntoId;

            if (actual_nfc)     // NFC
            {
                await CheckFromNFC(punto);
            }
            else                // QR
            {
                await CheckFromQRCode(punto);
            }
        }

        /// <summary>
        /// Builds a mark from the current round and order, sends it and on success advances the
        /// order and selects the next point. A null sender comes from a successful read and skips
        /// the confirmation.
        /// </summary>
        private async void btnEnviar_Click(object sender, EventArgs e)
        {
            var strErr = string.Empty;
            Exception ex = null;

            bool ok = false;
            var marcaje = new Marcaje();
            marcaje.RondaUID = AdvConfig.VIG_RondaActual;
            marcaje.Orden = AdvConfig.VIG_OrdenActual;
            marcaje.Latitud = null;
            marcaje.Longitud = null;

            // A null config compares unequal to true, so no GPS is attached.
            if (ConfigVigilance?.IsActiveType(Ws_config_types.GPS) == true)
            {
                await AppUtilities.Refresh_posicion();
                marcaje.Latitud = AppBase.LastLatitud;
                marcaje.Longitud = AppBase.LastLongitud;
            }

            // puntos is null when SetRondaUI built no list; the user is only offered to finish.
            if (puntos == null)
            {
                if (await DisplayAlert("Finalizar ronda", "¿ No hay puntos en la ronda actual. ¿ Desea finalizar la ronda ?", "Sí", "No"))
                {
                    SetRondaActualToNull();
                }
            }
            else
            {
                var puntoRonda = (Ronda_Inicio) cboHorasPaso.SelectedItem;
                marcaje.Punto = puntoRonda.PuntoId;

                // HorasDePaso was narrowed by SetRondaUI to this round in Orden order; the first
                // entry supplies the Ronda code, and with none ok stays false and nothing is sent.
                var paso = AppBase.VIG_RondasInfo.HorasDePaso.Where(itm => itm.RondaUID == marcaje.RondaUID).FirstOrDefault();

                if (paso != null)
                {
                    marcaje.Ronda = paso.Ronda;
                    marcaje.Fecha = DateTime.Now;
                    marcaje.Hora = DateTime.Now;

                    // The combo is read again rather than trusting _incidencia_select, since its
                    // handler may not have fired.
                    if (cboIncidencias.SelectedIndex == -1)
                    { _incidencia_select = 0; }
                    else
                    { _incidencia_select = incidencias[cboIncidencias.SelectedIndex].Incidencia; }
                    marcaje.Incidencia = _incidencia_select;

                    marcaje.Comentario = txtComentario.Text;
                    ok = true;
                }

                if (ok)
                {
                    bool continuar = true;

                    if (sender != null)
                    { continuar = await DisplayAlert("Crear marcaje", "¿ Desea generar un marcaje con la información actual ?", "Sí", "No"); }

                    if (continuar)
                    {
                        WebserviceException ex_WS;
                        Exception ex_Public;
                        // 0 means success or expired session, 1 a web service error, 2 any other
                        // error; the error is reported after the try.
                        int tipo_error = 0;

                        try
                        {
                            var ws = AppUtilities.GetConnectedWS();
                            var result = default(KeyValuePair<bool, DateTime>);

                            if (AppBase.gUsuario == null)
                            {
                                result = await ws.UpdateMarcaje(marcaje, 0, "0");
                            }
                            else
                            {
                                result = await ws.UpdateMarcaje(marcaje, AppBase.gUsuario.Empresa, AppBase.gUsuario.Trabajador);
                            }

                            // Key is the server's success flag and Value the timestamp it
                            // recorded, shown to the user.
                            if (result.Key)
                            {
                                // Siguiente orden ...
                                AdvConfig.VIG_OrdenActual = AdvConfig.VIG_OrdenActual + 1;
                                // Breadcrumb like comandos; "1,2,3," in the message means the
                                // failure came after the list was created.
                                strErr += "1,";
                                var list = AdvConfig.VIG_Marcajes;
                                strErr += "2,";

                                // The first mark of a round starts a new list; the list is
                                // assigned back so AdvConfig holds it.
                                if (list == null)
                                {
                                    list = new List<Marcaje>();
                                }
                                strErr += "3,";

                                list.Add(marcaje);
                                strErr += "4,";
                                AdvConfig.VIG_Marcajes = list;
                                strErr += "5,";
                                lblInfo.Text = "Marcaje creado correctamente con fecha/hora: " + result.Value.ToString("dd/MM/yyyy HH:mm:ss");
                                txtComentario.Text = "";
                                // Clearing the combo fires its handler, which resets the incident
                                // to 0.
                                cboIncidencias.SelectedIndex = -1;

                                strErr += "6,";
                            }
                            else
                            {
                                throw new Exception("No ha sido posible crear el marcaje. Error de respuesta.");
                            }
                        }
                        catch (NotLoggedException)
                        {
                            ok = false;
                            AppUtilities.GoToLogin(true);
                        }
                        catch (WebserviceException ex_ws)
                        {
                            ex = ex_ws;
                            tipo_error = 1;
                        }
                        catch (Exception exv)
                        {
                            ex = exv;
                            tipo_error = 2;
                        }

                        switch (tipo_error)
                        {
                            case 1:     // WebserviceException
                                ex_WS = (WebserviceException)ex;
                                lblInfo.Text = "Error (WS) al crear el marcaje: " + ex_WS.Message;
                                await AppUtilities.AddLog(ex_WS);
                                ok = false;
                                break;
                            case 2:     // Public Exception
                                ex_Public = ex;
                                lblInfo.Text = "Error (" + "01:" + strErr + ") al crear el marcaje: " + ex_Public.Message;
                                await AppUtilities.AddLog(ex_Public);
                                ok = false;
                                break;
                        }
                    }
                }

                // Moves on to the point whose RondaUID equals the new order: after sending point
                // 12 the order is 13, and with no point 13 the user is offered to finish.
                if (ok && AdvConfig.VIG_OrdenActual >= 0)
                {
                    var pto = puntos.Where(x => x.RondaUID == AdvConfig.VIG_OrdenActual).FirstOrDefault();

                    if (pto == null)
                    {
                        if (await DisplayAlert("Finalizar ronda", "¿ No quedan más puntos en la ronda actual. ¿ Desea finalizar la ronda ?", "Sí", "No"))
                        {
                            SetRondaActualToNull();
                        }
                    }
                    else
                    {
                        cboHorasPaso.SelectedItem = pto;
                    }
                }
            }

            // lblPosicion turns red when no mark was sent and green otherwise.
            SetlblState(lblPosicion, !ok);
        }

        /// <summary>
        /// Red plain text for errors, green italic for success.
        /// </summary>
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
        /// Schedules one tick; the timer callback returns false so it never repeats, and each tick
        /// schedules the next, so the captured generation can end the chain.
        /// </summary>
        private void StartTimerHora()
        {
            int gen = timerHoraGen;
            Device.StartTimer(TimeSpan.FromSeconds(1), () =>
            {
                // The UI update is posted to the main thread, where the clock and label are
                // touched.
                Task.Factory.StartNew(() =>
                {
                    Device.BeginInvokeOnMainThread(() =>
                    {
                        // Stops the chain while the page is hidden or after a newer chain has
                        // started.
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

        /// <summary>
        /// A round is active when VIG_RondaActual &gt;= 0; that decides the visible panel, the
        /// title and whether the point list and its handler are set up.
        /// </summary>
        private void SetRondaUI()
        {
            var activo = AdvConfig.VIG_RondaActual >= 0;

            panel_iniciar.IsVisible = !activo;
            panel_principal.IsVisible = activo;
            lblRonda.IsVisible = !activo;

            if (activo)
            {
                if (AppBase.VIG_RondasInfo != null)
                {
                    var descripcion = AppBase.VIG_RondasInfo.HorasDePaso.Where(itm => itm.RondaUID == AdvConfig.VIG_RondaActual).Select(itm => itm.Ronda).FirstOrDefault();

                    // When found, HorasDePaso is narrowed to this round in Orden order for
                    // btnEnviar_Click, and puntos is rebuilt from the pending points.
                    if (descripcion != null)
                    {
                        string strDescripcion = string.Empty;
                        try
                        {
                            strDescripcion = AppBase.VIG_RondasInfo.Rondas.Where(itm => itm.Ronda == descripcion)
                                .Select(itm => itm.Descripcion)
                                .FirstOrDefault();
                        }
                        catch
                        { }

                        // Without a description the raw round code is shown in angle brackets.
                        if (string.IsNullOrWhiteSpace(strDescripcion))
                        {
                            lblRondaIniciada.Text = string.Format("Ronda: '<{0}>' iniciada a las {1:HH:mm}", descripcion, AdvConfig.VIG_HoraInicio);
                        }
                        else
                        {
                            lblRondaIniciada.Text = string.Format("Ronda: '{0}' iniciada a las {1:HH:mm}", strDescripcion, AdvConfig.VIG_HoraInicio);
                        }

                        // Actualizar las horas de paso (sólo incluir las de la ronda actual)
                        AppBase.VIG_RondasInfo.HorasDePaso = AppBase.VIG_RondasInfo.HorasDePaso.Where(hh => hh.RondaUID == AdvConfig.VIG_RondaActual).OrderBy(hh => hh.Orden).ToList();

                        // Obtener sólo los puntos de paso pendientes ...
                        puntos = AppBase.VIG_RondasInfo.GetPuntosInicio(AdvConfig.VIG_RondaActual);
                    }
                    else
                    {
                        // descripcion is null here, so the brackets are empty; an empty list keeps
                        // btnEnviar_Click out of its no-points branch.
                        lblRondaIniciada.Text = string.Format("<<Ronda '<{0}>' no encontrada>>", descripcion);
                        puntos = new List<Ronda_Inicio>();
                    }

                    if (puntos != null)
                    {
                        cboHorasPaso.ItemsSource = puntos;
                        // The handler is attached here and removed when no round is active.
                        cboHorasPaso.SelectedIndexChanged += CboHorasPaso_SelectedIndexChanged;

                        // Restores the saved point, e.g. when the page reopens mid-round with
                        // order 3 the point with RondaUID 3 is selected again.
                        if (AdvConfig.VIG_OrdenActual >= 0)
                        {
                            var paso = puntos.Where(x => x.RondaUID == AdvConfig.VIG_OrdenActual).FirstOrDefault();

                            if (paso != null)
                            {
                                cboHorasPaso.SelectedItem = paso;
                            }
                        }
                    }
                }
            }
            else
            {
                try
                {
                    cboHorasPaso.SelectedIndexChanged -= CboHorasPaso_SelectedIndexChanged;
                }
                catch
                { }
            }
        }

        /// <summary>
        /// -1 marks no round and no order; clearing the cached round info makes the next FillDatos
        /// refetch.
        /// </summary>
        private void SetRondaActualToNull()
        {
            AdvConfig.VIG_RondaActual = -1;
            AdvConfig.VIG_OrdenActual = -1;
            AdvConfig.VIG_Marcajes = null;
            AppBase.VIG_RondasInfo = null;
            SetRondaUI();
        }

        /// <summary>
        /// Opens the scanner modally and returns true at once; the comparison runs later in the
        /// scan handler, so the result says nothing about the read.
        /// </summary>
        private async Task<bool> CheckFromQRCode(string punto)
        {
            string code_read = string.Empty;

            ZXingScannerPage scanPage = new ZXingScannerPage();
            scanPage.OnScanResult += (result) =>
            {
                // Stops scanning on the first result so only one code is handled.
                scanPage.IsScanning = false;

                // The scan result is handled on the main thread, which closes the scanner and
                // shows dialogs.
                Device.BeginInvokeOnMainThread(async () =>
                {
                    await Navigation.PopModalAsync();
                    code_read = result.Text;

                    // Codes match after trimming; a match enables Send and can send at once
                    // through btnEnviar_Click with a null sender.
                    if (punto.Trim().Equals(code_read.Trim()))
                    {
                        btnEnviar.IsEnabled = true;

                        if (await DisplayAlert("Lectura de puntos", "Punto leído correctamente. \u0008¿ Desea enviarlo ahora ?", "Sí", "No"))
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


        // NFC (Leer)
        private async Task<bool> CheckFromNFC(string punto)
        {
            // Opens the NFC reader modally, then hooks its read and cancel events; frm_load(false)
            // starts the read, and the returned true does not mean a tag was read.
            string code_read = string.Empty;

            frmVigilance_read_nfc scanPage = new frmVigilance_read_nfc();
            await Navigation.PushModalAsync(scanPage);

            scanPage.OnNFCRead += (result, e) =>
            {
                Device.BeginInvokeOnMainThread(async () =>
                {
                    await Navigation.PopModalAsync();

                    // The reader passes the tag text as an object, cast to string for the check
                    // against the point id.
                    code_read = (string)result;


                    if (punto.Trim().Equals(code_read.Trim()))
                    {
                        btnEnviar.IsEnabled = true;

                        if (await DisplayAlert("Lectura de puntos", "Punto leído correctamente. \u0008¿ Desea enviarlo ahora ?", "Sí", "No"))
                        {
                            btnEnviar_Click(null, new EventArgs());
                        }
                    }
                    else
                    {
                        await DisplayAlert("Comprobación QR", "El código leído (" + code_read + ") es incorrecto. Por favor, inténtelo de nuevo.", "Aceptar");
                    }
                });
            };

            // Cancel only closes the reader; Send stays as it was.
            scanPage.OnCancel += (result, e) =>
            {
                Device.BeginInvokeOnMainThread(async () =>
                {
                    await Navigation.PopModalAsync();
                });
            };

            // Lanzar la página
            try
            {
                // Errors starting the read are shown in a dialog and the reader page stays open.
                await scanPage.frm_load(false);
            }
            catch (Exception e)
            {
                await DisplayAlert("Error al obtener el código", e.Message, "Aceptar");
            }

            return true;
        }
    }
}
