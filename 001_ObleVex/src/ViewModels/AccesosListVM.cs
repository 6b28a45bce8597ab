/*
 * Searches and lists a worker's access records between two dates. The search command runs
 * BtnBuscar_Click, which chooses whose records to fetch from the supervisor flag and worker
 * selection inherited from BaseViewModelSup. It asks the connected service for records of type
 * "ACC" in the date range and fills Marcajes. When a cached worker list exists, each record is
 * matched against it to add the worker's name.
 */
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;

namespace ObleVex.ViewModels
{
    public class AccesosListVM : BaseViewModelSup
    {
        public ICommand BuscarCommand { get; }


        /// <summary>
        /// Record type sent to the service as the filter, so only access records are requested.
        /// </summary>
        private readonly string tipo_marcaje = "ACC";


        public AccesosListVM()
        {
            Title = AppResources.TIT_ListadoAccesos;
            BuscarCommand = new Command(async () => await BtnBuscar_Click());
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

        private async Task<bool> BtnBuscar_Click()
        {
            // Filled either from the logged-in user or, through ref, by GetCurrentTrabSelected.
            int xEmp = 0;
            string xTrab = "";
            // A supervisor who picked nobody is told so and is shown their own records instead.
            if (IsSuperVisor && TrabajadorSelected == null)
            {
                await AppUtilities.Mensajes_InfoAsync(AppResources.TrabNotSelectedShowingSup, "Info");
                xEmp = AppBase.gUsuario.Empresa;
                xTrab = AppBase.gUsuario.Trabajador;
            }
            else
            {
                Principal_controllers.GetCurrentTrabSelected(this, ref xEmp, ref xTrab);
            }

            // Only the date part is sent, so any time of day on FechaIni or FechaFin is dropped.
            DateTime fi = FechaIni.Date;
            DateTime ff = FechaFin.Date;

            // limpiar los items de la tabla
            Marcajes = new ObservableCollection<Marcaje>();

            try
            {
                Acr.UserDialogs.UserDialogs.Instance.ShowLoading(AppResources.LoadingData);

                IxtaTec ws = AppUtilities.GetConnectedWS();
                var lst = await ws.GetMarcajes(xEmp, xTrab, fi, ff, tipo_marcaje);
                // Disconnect follows the call; an exception from GetMarcajes skips it and goes
                // straight to the catch blocks.
                ws.DesConectar();

                // Marcajes was already cleared, so a missing or empty result leaves the list empty
                // after the message; the method still returns true.
                if (lst == null || lst.Count == 0)
                {
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.NotDataFound, "Error");
                    return true;
                }

                Trabajador tr = null;
                foreach (Marcaje itm in lst)
                {
                    // With a cached worker list, a record is kept only if its company and worker
                    // code match a cached worker. Without that list, every record is added with no
                    // name.
                    if (AppBase.LastListOfTrabajadores != null)
                    {
                        tr = AppBase.LastListOfTrabajadores.Where(itx => itx.Empresa == itm.Empresa && itx.Trabajador.Equals(itm.Trabajador)).FirstOrDefault();

                        if (tr != null)
                        {
                            itm.Nombre = tr.TrabajadorName;
                            Marcajes.Add(itm);
                        }
                    }
                    else
                    {
                        Marcajes.Add(itm);
                    }
                }
            }
            catch (NotLoggedException)
            {
                // Session loss sends the user back to login instead of showing an error.
                AppUtilities.GoToLogin(true);
            }
            catch (Exception e)
            {
                AppUtilities.AddLog(e);
                AppUtilities.Mensajes_Error(e.Message, "Error");
            }
            finally
            {
                // Runs on every path, including the early no-data return, so the loading indicator
                // is hidden.
                Acr.UserDialogs.UserDialogs.Instance.HideLoading();
            }
            return true;
        }


    }
}
