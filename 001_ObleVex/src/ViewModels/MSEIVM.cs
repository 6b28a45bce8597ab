/*
 * View model for searching daily accumulated records (AcumuladoDiario) over a date range for one
 * worker. The bound BuscarCommand runs BtnBuscar_Click, which resolves the company and worker,
 * calls the connected web service's GetMSEI with the FechaIni and FechaFin days, and fills
 * Acumulados. When AppBase.LastListOfTrabajadores is set, results are kept only for workers found
 * in it and are given their names. FechaMin and FechaMax expose date bounds from the AppBase
 * limits, or a window of five calendar years either side of today.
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
using Acr.UserDialogs;

namespace ObleVex.ViewModels
{
    public class MSEIVM : BaseViewModelSup
    {
        private DateTime _fi;

        public DateTime FechaIni
        {
            get { return _fi; }
            set { _fi = value; OnPropertyChanged("FechaIni"); }
        }
        private DateTime _ff;

        public DateTime FechaFin
        {
            get { return _ff; }
            set { _ff = value; OnPropertyChanged("FechaFin"); }
        }

        private ObservableCollection<AcumuladoDiario> _acum;

        public ObservableCollection<AcumuladoDiario> Acumulados
        {
            get { return _acum; }
            set { _acum = value; OnPropertyChanged("Acumulados"); }
        }
        private AcumuladoDiario _selAcum;

        public AcumuladoDiario AcumuladoSelected
        {
            get { return _selAcum; }
            set { _selAcum = value; OnPropertyChanged("AcumuladoSelected"); }
        }

        /// <summary>
        /// Without a configured limit this is January 1 of the current year minus five, computed on
        /// each read.
        /// </summary>
        public DateTime FechaMin
        {
            get
            {
                if (AppBase.FechaIniLimit.HasValue)
                    return AppBase.FechaIniLimit.Value;
                else
                    return new DateTime(DateTime.Now.Year - 5, 1, 1);
            }
        }

        public DateTime FechaMax
        {
            get
            {
                if (AppBase.FechaFinLimit.HasValue)
                    return AppBase.FechaFinLimit.Value;
                else
                    return new DateTime(DateTime.Now.Year + 5, 12, 31);
            }
        }

        public ICommand BuscarCommand { get; }

        public MSEIVM()
        {
            Title = AppResources.TIT_ListadoMSEI;

            // The lambda awaits the search, and the bool it returns is discarded.
            BuscarCommand = new Command(async () => await BtnBuscar_Click());
        }

        private async Task<bool> BtnBuscar_Click()
        {
            int iEmpresa = 0;
            string strTrab = "";
            // A supervisor with no worker selected sees an info message and then gets the
            // logged-in user's own company and worker; otherwise both values come from the current
            // selection.
            if (IsSuperVisor && TrabajadorSelected == null)
            {
                await AppUtilities.Mensajes_InfoAsync(AppResources.TrabNotSelectedShowingSup, "Info");
                iEmpresa = AppBase.gUsuario.Empresa;
                strTrab = AppBase.gUsuario.Trabajador;
            }
            else
                Principal_controllers.GetCurrentTrabSelected(this, ref iEmpresa, ref strTrab);
            // Date drops the time of day, so the service receives whole days.
            var fecIni = FechaIni.Date;
            var fecFin = FechaFin.Date;

            // The list is replaced before the call, so earlier results disappear even when the
            // search fails or finds nothing.
            Acumulados = new ObservableCollection<AcumuladoDiario>();

            try
            {
                UserDialogs.Instance.ShowLoading(AppResources.LoadingData);

                IxtaTec ws = AppUtilities.GetConnectedWS();
                var acums = await ws.GetMSEI(iEmpresa, strTrab, fecIni, fecFin);
                ws.DesConectar();
                if (acums == null || acums.Count == 0)
                {
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.NotDataFound, "Error");
                    return true;
                }
                Trabajador t = null;
                foreach (var itm in acums)
                {
                    // With a cached worker list, a record whose Empresa and Trabajador match no
                    // cached worker is skipped; without one, every record is added unnamed.
                    if (AppBase.LastListOfTrabajadores != null)
                    {
                        t = AppBase.LastListOfTrabajadores
                                            .Where(itx => itx.Empresa == itm.Empresa && itx.Trabajador.Equals(itm.Trabajador))
                                            .FirstOrDefault();
                        if (t != null)
                        {
                            itm.Nombre = t.TrabajadorName;
                            Acumulados.Add(itm);
                        }
                    }
                    else
                        Acumulados.Add(itm);
                }

            }
            catch (NotLoggedException)
            {
                // A session that is not logged in redirects to login, while any other exception is
                // logged and shown as an error.
                AppUtilities.GoToLogin(true);
            }
            catch (Exception e)
            {
                AppUtilities.AddLog(e);
                AppUtilities.Mensajes_Error(e.Message, "Error");
            }
            finally
            {
                // This also runs on the early return for empty results, so the loading indicator
                // never stays visible.
                UserDialogs.Instance.HideLoading();
            }
            return true;
        }
    }
}
