/*
 * Lets the user search trips by date range and shows them in a bindable list. The search command
 * works out which company and worker to query. It fetches that worker's trips from the connected
 * web service and fills Viajes, adding the worker's name to each trip from the cached worker list.
 * Setters raise change notifications so bound views refresh. ViajeSelected holds the trip picked
 * from the list.
 */
using ObleVex.Code;
using System;
using Acr.UserDialogs;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures.Viajes;
using System.Windows.Input;
using ObleVex.UtilitiesLayer.Structures;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using Xamarin.Forms;

namespace ObleVex.Forms.ViewModels.Viajes
{
    public class ViajesListVM : ObleVex.ViewModels.BaseViewModelSup
    {
        #region Fields

        DateTime _fi;
        DateTime _ff;
        ObservableCollection<ObleVex.UtilitiesLayer.Structures.Viajes.Viaje> _viaj;
        ObleVex.UtilitiesLayer.Structures.Viajes.Viaje _selMarc;

        #endregion

        #region Commands

        public ICommand BuscarCommand { get; }

        #endregion

        #region Constructor

        public ViajesListVM()
        {
            Title = AppResources.TIT_ListadoAccesos;
            // The lambda awaits the search so it runs asynchronously, and the bool it returns is
            // discarded.
            BuscarCommand = new Command(async () => await BtnBuscar_Click());
        }

        #endregion

        #region Properties

        public DateTime FechaIni
        {
            get => _fi;
            set
            {
                _fi = value;
                OnPropertyChanged("FechaIni");
            }
        }

        public DateTime FechaFin
        {
            get => _ff;
            set
            {
                _ff = value;
                OnPropertyChanged("FechaFin");
            }
        }

        public ObservableCollection<ObleVex.UtilitiesLayer.Structures.Viajes.Viaje> Viajes
        {
            get => _viaj;
            set
            {
                _viaj = value;
                OnPropertyChanged("Viajes");
            }
        }

        public ObleVex.UtilitiesLayer.Structures.Viajes.Viaje ViajeSelected
        {
            get => _selMarc;
            set
            {
                _selMarc = value;
                OnPropertyChanged("ViajeSelected");
            }
        }

        #endregion

        #region Commands

        private async Task<bool> BtnBuscar_Click()
        {
            int empId = 0;
            string trabId = "";

            // A supervisor with no worker chosen is told so, then searches their own company and
            // worker ids. Anyone else gets ids from GetCurrentTrabSelected, which receives them by
            // ref so it can set both.
            if (IsSuperVisor && TrabajadorSelected == null)
            {
                await AppUtilities.Mensajes_InfoAsync(AppResources.TrabNotSelectedShowingSup, "Info");
                empId = AppBase.gUsuario.Empresa;
                trabId = AppBase.gUsuario.Trabajador;
            }
            else
                Principal_controllers.GetCurrentTrabSelected(this, ref empId, ref trabId);

            // Only the dates are kept, so a time of day on either picker does not narrow the
            // range.
            var fi = FechaIni.Date;
            var ff = FechaFin.Date;
            // The list is replaced before the call, so a failed or empty search leaves it empty
            // rather than showing old results.
            Viajes = new ObservableCollection<ObleVex.UtilitiesLayer.Structures.Viajes.Viaje>();

            try
            {
                UserDialogs.Instance.ShowLoading(AppResources.LoadingData);

                var ws = AppUtilities.GetConnectedWS();

                var listaViajes = await ws.Viajes_GetViajes(empId, trabId, fi, ff);

                ws.DesConectar();

                // Empty or null results end the search after a message. The finally block still
                // hides the loading dialog.
                if (listaViajes == null || listaViajes.Count == 0)
                {
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.NotDataFound, "Error");
                    return true;
                }

                Trabajador tr = null;
                foreach (var itm in listaViajes)
                {
                    // When a cached worker list exists it also acts as a filter. A trip with
                    // EmpresaId 3 and TrabajadorId "T1" is added, with TrabajadorName copied to
                    // Nombre, only if the cache holds Empresa 3 and Trabajador "T1". Trips with no
                    // match are dropped. With no cache, every trip is added unnamed.
                    if (AppBase.LastListOfTrabajadores != null)
                    {
                        tr = AppBase.LastListOfTrabajadores.Where(itx => itx.Empresa == itm.EmpresaId && itx.Trabajador.Equals(itm.TrabajadorId)).FirstOrDefault();

                        if (tr != null)
                        {
                            itm.Nombre = tr.TrabajadorName;
                            this.Viajes.Add(itm);
                        }
                    }
                    else
                        this.Viajes.Add(itm);
                }

            }
            catch (NotLoggedException)
            {
                // A lost session sends the user back to login.
                AppUtilities.GoToLogin(true);
            }
            catch (Exception ex)
            {
                AppUtilities.AddLog(ex);
                AppUtilities.Mensajes_Error(ex.Message, "Error");
            }
            finally
            {
                UserDialogs.Instance.HideLoading();
            }

            // The result is true on every path, including errors.
            return true;
        }

        #endregion
    }
}
