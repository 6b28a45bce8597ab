/*
 * Records a clock-in or access for the logged-in user. EnviarMarcaje builds a record from the
 * user, the local time, the movement type in tipoMov, the device id and the selected incident. It
 * adds the GPS position when AppBase.bObligarGPS requires it, then sends the record to the
 * connected service with the type in tipo_marcaje. The outcome is written to the info and position
 * label properties rather than returned. IsEnvioError tells whether sending was blocked by a
 * missing position.
 */
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace ObleVex.ViewModels
{
    public partial class IntroAccesosVM : BaseViewModel
    {
        /// <summary>
        /// Reset at the start of each EnviarMarcaje; true only when a required position could not
        /// be obtained.
        /// </summary>
        public bool IsEnvioError = false;

        /// <summary>
        /// Public fields that callers may change before sending. "ACC" switches the message wording
        /// to the access label, and any other value uses the clock-in label.
        /// </summary>
        public string tipo_marcaje = "PRE";
        public string tipoMov = "E";


        public IntroAccesosVM()
        {
            Title = AppResources.TIT_IntroMarcajes;
        }

        DateTime _fi;
        public DateTime FechaIni
        {
            get { return _fi; }
            set { _fi = value; OnPropertyChanged("FechaIni"); }
        }

        DateTime _ff;
        public DateTime FechaFin
        {
            get { return _ff; }
            set { _ff = value; OnPropertyChanged("FechaFin"); }
        }

        ObservableCollection<Marcaje> _marc;
        public ObservableCollection<Marcaje> Marcajes
        {
            get { return _marc; }
            set { _marc = value; OnPropertyChanged("Marcajes"); }
        }

        Marcaje _selMarc;
        public Marcaje MarcajeSelected
        {
            get { return _selMarc; }
            set { _selMarc = value; OnPropertyChanged("MarcajeSelected"); }
        }
        Incidencia _selInc = null;

        public Incidencia IncidenciaSelected { get { return _selInc; } set { _selInc = value; OnPropertyChanged("IncidenciaSelected"); } }

        private ObservableCollection<Incidencia> _incs;

        public ObservableCollection<Incidencia> Incidencias
        {
            get { return _incs; }
            set { _incs = value; OnPropertyChanged("Incidencias"); }
        }

        public async Task<bool> EnviarMarcaje()
        {
            bool isObligarGps = AppBase.bObligarGPS;
            IsEnvioError = false;

            try
            {
                Marcaje m = new Marcaje();
                if (AppBase.gUsuario != null)
                {
                    m.Empresa = AppBase.gUsuario.Empresa;
                    m.Trabajador = AppBase.gUsuario.Trabajador;
                }
                m.FHLocal = DateTime.Now;
                m.TipoMov = tipoMov;
                m.TerminalId = AppBase.DeviceId;
                // No selected incident is sent as 0.
                m.IncidenciaId = IncidenciaSelected == null ? 0 : IncidenciaSelected.Incidencia;

                if (isObligarGps)
                {
                    // One refresh attempt is made. If AppBase.bErrorPosicion is still set
                    // afterwards, nothing is sent and only the position label shows the error.
                    if (AppBase.bErrorPosicion)
                    {
                        bool resPos = await AppUtilities.Refresh_posicion();
                    }

                    if (AppBase.bErrorPosicion)
                    {
                        TextolblPosicion = string.Format(AppResources.ErrorPosGPS, string.Empty);
                        IsEnvioError = true;
                    }
                }

                if (!IsEnvioError)
                {
                    if (isObligarGps)
                    {
                        m.Latitud = AppBase.LastLatitud;
                        m.Longitud = AppBase.LastLongitud;
                    }
                    else
                    {
                        // When GPS is not required, both coordinates are 9999. Since 9999 is not
                        // below 100, the check after the send then clears the position label.
                        m.Latitud = 9999;
                        m.Longitud = 9999;
                    }

                    string tipo = AppResources.Marcaje;
                    if (tipo_marcaje == "ACC") { tipo = AppResources.Acceso; }

                    try
                    {
                        // Key is success and Value is the time shown in the success message. A
                        // false Key is thrown so it takes the same error path as a failed call.
                        KeyValuePair<bool, DateTime> res = await AppUtilities.GetConnectedWS().UpdateMarcaje(m, tipo_marcaje);
                        if (res.Key)
                        {
                            // mensaje ok
                            this.TextolblInfo = string.Format(AppResources.MarcajeCreadoOk, tipo, res.Value);
                            this.ForeColorlblInfo = Color.Green;
                        }
                        else
                        {
                            throw new Exception(string.Format(AppResources.MarcajeCreadoError, tipo.ToLower()));
                        }
                    }
                    catch (NotLoggedException)
                    {
                        // Session loss goes to login without setting the info label.
                        AppUtilities.GoToLogin(false);
                    }
                    catch (Exception e)
                    {
                        // mensaje error
                        this.TextolblInfo = string.Format(@"Error al crear el {0}", tipo.ToLower());
                        this.ForeColorlblInfo = Color.Red;
                        AppUtilities.AddLog(e);
                    }

                    if (m.Longitud < 100) { TextolblPosicion = string.Format(@"{0}: {1}; {2}: {3}", AppResources.Latitud, m.Latitud, AppResources.Longitud, m.Longitud); }
                    else { TextolblPosicion = ""; }

                    tipo = null;
                }
                m = null;
            }
            catch (Exception e)
            {
                AppUtilities.AddLog(e);
            }
            // Always returns true; failures show only through the label properties, IsEnvioError
            // and the log.
            return true;
        }


        /// <summary>
        /// These are plain auto-properties, so setting them raises no PropertyChanged and bindings
        /// are not told when EnviarMarcaje changes them.
        /// </summary>
        public bool IncidenciaVisible { get; set; }
        public string TextoButtonEnviar { get; set; }
        public string TextolblPosicion { get; set; }
        public string TextolblInfo { get; set; }
        public Color ForeColorlblInfo { get; set; }

    }
}
