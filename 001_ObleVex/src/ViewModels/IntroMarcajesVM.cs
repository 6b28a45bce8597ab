/*
 * Builds a clock-in record for the current user and sends it, or submits a proposal to edit an
 * existing record or add a new one. EnviarMarcaje fills a Marcaje from global app state and
 * refreshes the GPS position when needed. It then sends the record through a connected service and
 * reports the outcome in TextolblInfo, ForeColorlblInfo and TextolblPosicion, not in its return
 * value. Solicitud_EditMarcaje sends FechaIni, HoraIni, tipoMov and the selected incidence. The
 * page sets the public fields tipo_marcaje and tipoMov before calling either method.
 */
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using System;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using Xamarin.Forms;


namespace ObleVex.ViewModels
{
    public class IntroMarcajesVM : BaseViewModel
    {
        /// <summary>
        /// Passed to UpdateMarcaje as is; "ACC" switches the wording of the result message, and any
        /// other value uses the generic wording.
        /// </summary>
        public string tipo_marcaje = "PRE";
        /// <summary>
        /// Copied into TipoMov on a new record and passed unchanged to both proposal calls.
        /// </summary>
        public string tipoMov = "E";

        #region Properties Bindables
        /// <summary>
        /// Reset at the start of every send and set only when GPS is required but no position is
        /// available; a service failure does not set it.
        /// </summary>
        public bool IsEnvioError;
        private DateTime _fi;
        private TimeSpan _horaini;
        private DateTime _ff;
        private ObservableCollection<Marcaje> _marc;
        private Marcaje _selMarc;
        private Incidencia _selInc;
        private ObservableCollection<Incidencia> _incs;
        #endregion Properties Bindables


        public IntroMarcajesVM()
        {
            Title = AppResources.TIT_IntroMarcajes;
            // Read once at construction, so a later change of mode has no effect on an existing
            // instance.
            IsTeletrabajoAllowed = AppBase.ModoIntegrator;

        }

        #region Properties with NotifyPropery
        public DateTime FechaIni
        {
            get => _fi;
            set
            {
                _fi = value;
                OnPropertyChanged(nameof(FechaIni));
            }
        }

        public TimeSpan HoraIni
        {
            get => _horaini;
            set
            {
                _horaini = value;
                OnPropertyChanged(nameof(HoraIni));
            }
        }

        public DateTime FechaFin
        {
            get => _ff;
            set
            {

                _ff = value;
                OnPropertyChanged(nameof(FechaFin));
            }
        }

        public ObservableCollection<Marcaje> Marcajes
        {
            get => _marc;
            set
            {
                _marc = value;
                OnPropertyChanged(nameof(Marcajes));
            }
        }

        public Marcaje MarcajeSelected
        {
            get => _selMarc;
            set
            {
                _selMarc = value;
                OnPropertyChanged(nameof(MarcajeSelected));
            }
        }

        public Incidencia IncidenciaSelected
        {
            get => _selInc;
            set
            {
                _selInc = value;
                OnPropertyChanged(nameof(IncidenciaSelected));
            }
        }

        public ObservableCollection<Incidencia> Incidencias
        {
            get => _incs;
            set
            {
                _incs = value;
                OnPropertyChanged(nameof(Incidencias));
            }
        }

        #endregion Properties with NotifyPropery


        #region Properties
        /// <summary>
        /// These are set without change notification, so a binding sees a new value only when it
        /// reads the property again.
        /// </summary>
        public bool IncidenciaVisible { get; set; }
        public string TextoButtonEnviar { get; set; }
        public string TextolblPosicion { get; set; }
        public string TextolblInfo { get; set; }
        public Color ForeColorlblInfo { get; set; }
        public bool MarcajeSoloEdit { get; set; }
        public Marcaje MarcajeToEdit { get; set; }

        public bool IsTeletrabajoAllowed { get; set; }
        public bool Teletrabajo { get; set; }
        public string NombreTrabajador { get; set; }
        #endregion Properties

        #region "Methods"
        /// <summary>
        /// Always returns true, both on success and on failure; the outcome is read from
        /// IsEnvioError and the label properties.
        /// </summary>
        public async Task<bool> EnviarMarcaje(bool isTeletrabajo)
        {
            bool GPSForced = AppBase.bObligarGPS;

            IsEnvioError = false;

            try
            {
                // When no user is logged in, Empresa and Trabajador keep their default values and
                // the record is still sent.
                Marcaje marcaje = new Marcaje();
                if (AppBase.gUsuario != null)
                {
                    marcaje.Empresa = AppBase.gUsuario.Empresa;
                    marcaje.Trabajador = AppBase.gUsuario.Trabajador;
                }

                marcaje.FHLocal = DateTime.Now;
                marcaje.TipoMov = tipoMov;
                marcaje.TerminalId = AppBase.DeviceId;
                // 0 stands for no incidence selected.
                marcaje.IncidenciaId = IncidenciaSelected == null ? 0 : IncidenciaSelected.Incidencia;

                // Retries the position only when GPS is required; without it a stale error does not
                // block sending below.
                if (GPSForced && AppBase.bErrorPosicion)
                    await AppUtilities.Refresh_posicion();

                // Checked again after the refresh: if the refresh cleared the error, sending
                // continues.
                if (GPSForced && AppBase.bErrorPosicion)
                {
                    TextolblPosicion = string.Format(AppResources.ErrorPosGPS, string.Empty);
                    IsEnvioError = true;
                }

                if (!IsEnvioError)
                {
                    if (GPSForced)
                    {
                        marcaje.Latitud = AppBase.LastLatitud;
                        marcaje.Longitud = AppBase.LastLongitud;
                    }
                    else
                    {
                        // Without forced GPS, both coordinates are 9999 rather than the last known
                        // position; after sending, the position text is cleared for this case
                        // because 9999 is not below 100.
                        marcaje.Latitud = 9999;
                        marcaje.Longitud = 9999;
                    }

                    string sTipoMarc = AppResources.Marcaje;
                    if (tipo_marcaje == "ACC")
                        sTipoMarc = AppResources.Acceso;
                 
                    //2022 - se ha incorporado la opción de teletrabajo para solicitarlos.
                    marcaje.Teletrabajo = Teletrabajo;

                    try
                    {
                        var ws = AppUtilities.GetConnectedWS();
                        // The returned pair gives success in Key and, on success, the value
                        // inserted into the confirmation message.
                        var model = await ws.UpdateMarcaje(marcaje, tipo_marcaje);
                        ws.DesConectar();

                        // A false Key reaches the throw, which the generic catch turns into the
                        // red error label.
                        if (model.Key)
                        {
                            TextolblInfo = string.Format(AppResources.MarcajeCreadoOk, sTipoMarc, model.Value);
                            ForeColorlblInfo = Color.Green;
                        }
                        else
                            throw new Exception(string.Format(AppResources.MarcajeCreadoError, sTipoMarc.ToLower()));
                        ws = null;
                    }
                    catch (UtilitiesLayer.Lordanix.UtilitiesMobile.WS.NotLoggedException)
                    {
                        // On this path the info label keeps its previous text and color.
                        AppUtilities.GoToLogin(false);
                    }
                    catch (Exception ex)
                    {
                        TextolblInfo = string.Format("Error al crear el {0}", sTipoMarc.ToLower());
                        ForeColorlblInfo = Color.Red;
                        await AppUtilities.AddLog(ex);
                    }
                    // Example: a longitude of -3.7 is below 100 and is shown with its latitude,
                    // while 9999 clears the text.
                    if (marcaje.Longitud < 100)
                    {
                        TextolblPosicion = string.Format("{0}: {1}; {2}: {3}",
                            AppResources.Latitud, marcaje.Latitud,
                            AppResources.Longitud, marcaje.Longitud);
                    }
                    else
                    {
                        TextolblPosicion = "";
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors outside the service call are only logged, and the method still returns
                // true.
                await AppUtilities.AddLog(ex);
            }
            return true;
        }
        #endregion


        /// <summary>
        /// With MarcajeSoloEdit it proposes changing the record MarcajeToEdit.Id; otherwise it
        /// proposes a new record for the logged-in user. Any exception, including a null
        /// MarcajeToEdit or user, yields false.
        /// </summary>
        public async Task<bool> Solicitud_EditMarcaje()
        {
            try
            {
                var ws = AppUtilities.GetConnectedWS();
                int nInc = 0;
                // Uses 0 when no incidence is selected, the same value EnviarMarcaje uses.
                if (_selInc != null)
                {
                    nInc = _selInc.Incidencia;
                }

                bool isOk = false;
                if (MarcajeSoloEdit)
                {
                    isOk = await ws.Propuestas_EditMarcaje(MarcajeToEdit.Id, FechaIni, HoraIni, tipoMov, nInc);
                }
                else
                {
                    isOk = await ws.Propuestas_AddMarcaje(AppBase.gUsuario.Empresa, AppBase.gUsuario.Trabajador, FechaIni, HoraIni, tipoMov, nInc);
                }

                return isOk;
            }
            catch (Exception)
            {
                return false;
            }
        }

       

    }

}
