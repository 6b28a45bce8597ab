/*
 * Backs the form for creating a new request. GetMotius fills the bindable list of reasons from the
 * web service. AddSolicitud stamps the request with the logged-in user's company, worker and name,
 * and then sends it. After a successful send it reloads the list in vMSol, when that is set, using
 * the state filter that list last used.
 */
using System;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using System.Windows.Input;
using Acr.UserDialogs;
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;

namespace ObleVex.ViewModels
{
    public class Solicitudes_nuevaVM : BaseViewModelSup
    {

        /// <summary>
        /// This is the optional list view model that is reloaded after a request is added, and it
        /// is left alone when null.
        /// </summary>
        public SolicitudesVM vMSol;
         private ObservableCollection<Propuestas_Motivos> _motivos;
         private Propuestas_Motivos __motivo_select;
        public bool _por_horas;

        public ObservableCollection<Propuestas_Motivos> motivos
        {
            get { return _motivos; }
            set
            {
                _motivos = value;
                OnPropertyChanged("motivos");
            }
        }
        /// <summary>
        /// The name of this public property starts with an underscore, and bindings must use it
        /// exactly as written, because the change is raised under that name.
        /// </summary>
        public Propuestas_Motivos _motivo_select
        {
            get { return __motivo_select; }
            set
            {
                __motivo_select = value;
                OnPropertyChanged("_motivo_select");
            }
        }

        public ICommand BuscarCommand { get; }

        public Solicitudes_nuevaVM()
        {
            Title = ObleVex.Forms.Resx.AppResources.TIT_ListadoSolicitudes;
        }

        public async Task GetMotius()
        {
            var ws = AppUtilities.GetConnectedWS();
            // The old reasons are replaced before the call, and any exception from the service
            // reaches the caller because nothing here catches it.
            motivos = new ObservableCollection<Propuestas_Motivos>();
            foreach (var mot in await ws.Propuestas_GetMotivos())
            {
                motivos.Add(mot);
            }
        }

        public async Task<bool> AddSolicitud(Solicitud sol)
        {
            var ws = AppUtilities.GetConnectedWS();
            try
            {
                // These three fields always overwrite whatever the caller put in them. A null
                // AppBase.gUsuario throws here and is then shown by the catch.
                sol.Empresa = AppBase.gUsuario.Empresa;
                sol.Productor = AppBase.gUsuario.Trabajador;
                sol.Nombre = AppBase.gUsuario.Nombre;
                await ws.Propuestas_AddNew(sol);
                await AppUtilities.Mensajes_ErrorAsync("Solicitud añadida correctamente","Aceptar");
                if(vMSol != null)
                {
                    vMSol.SolicitudesList = null;
                    // The list is cleared first and then refilled with the last state filter, so
                    // that it includes the new request.
                    await vMSol.GetSolicitudes(vMSol.LastEstado);
                }
                return true;
            }
            catch (Exception ex)
            {
                // A failure during the refresh also ends up here and returns false, even though
                // the request was already sent.
                await AppUtilities.Mensajes_ErrorAsync(ex.Message, "Error");
                  return false;
            }

        }
    }
}
