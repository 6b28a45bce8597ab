/*
 * Searches the stored records (MarcajeSol) for a company and worker over a date range through the
 * web service, and offers actions on a chosen record: showing its status text, deleting it, or
 * opening the edit page. BtnBuscar_Click uses the supervisor's own company and worker when no
 * worker is selected, and otherwise the currently selected worker. It then fills Marcajes, where
 * the other actions look records up by Id. FechaMin and FechaMax give the date bounds.
 */
using ObleVex.Code;
using ObleVex.Forms.Models;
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
    public class MarcajesListVM : BaseViewModelSup
    {

        #region  Private Variables
        private DateTime _fi;
        private DateTime _ff;
        private ObservableCollection<MarcajeSol> _marc;
        private MarcajeSol _selMarc;
        /// <summary>
        /// Constant record-type code passed to GetMarcajes on every search.
        /// </summary>
        private readonly string tipo_marcaje = "PRE";
        #endregion

        #region Command
        public ICommand BuscarCommand { get; }
        #endregion
        #region constructor
        public MarcajesListVM()
        {
            Title = AppResources.TIT_ListadoMarcajes;
            BuscarCommand = new Command(async () => await BtnBuscar_Click());

        }
        #endregion
        #region public Properties
        public DateTime FechaIni
        {
            get { return _fi; }
            set
            {
                _fi = value;
                OnPropertyChanged(nameof(FechaIni));
            }
        }

        public DateTime FechaFin
        {
            get { return _ff; }
            set
            {
                _ff = value;
                OnPropertyChanged(nameof(FechaFin));
            }
        }

        public ObservableCollection<MarcajeSol> Marcajes
        {
            get { return _marc; }
            set
            {
                _marc = value;
                OnPropertyChanged("Marcajes");
            }
        }

        public MarcajeSol MarcajeSelected
        {
            get { return _selMarc; }
            set
            {
                _selMarc = value;
                OnPropertyChanged(nameof(MarcajeSelected));
            }
        }

        /// <summary>
        /// Recomputed at each search. As a plain auto-property it raises no change notification, so
        /// bindings see the new value only when they next read it.
        /// </summary>
        public bool ModSolicitudes
        {
            get;set;
        }

        /// <summary>
        /// With no configured limits, the range runs from 1 January five years before the current
        /// year to 31 December five years after it.
        /// </summary>
        public DateTime FechaMin => AppBase.FechaIniLimit.HasValue ? AppBase.FechaIniLimit.Value : new DateTime(DateTime.Now.Year - 5, 1, 1);
        public DateTime FechaMax => AppBase.FechaFinLimit.HasValue ? AppBase.FechaFinLimit.Value : new DateTime(DateTime.Now.Year + 5, 12, 31);

        #endregion

        #region public Methods

        private async Task<bool> BtnBuscar_Click()
        {
            int Empresa = 0;
            string trabajador = "";
            // True only when the module code is present in AppBase.Modulos and edit rights are
            // also granted.
            ModSolicitudes = AppBase.Modulos.Contains("$SOL$") && AppBase.Solicitudes_HasEditMarcs;
            // A supervisor with no worker chosen is told so and sees their own records. Otherwise
            // the helper fills Empresa and trabajador by ref from this view model's selection.
            if (IsSuperVisor && TrabajadorSelected is null)
            {

                await AppUtilities.Mensajes_InfoAsync(AppResources.TrabNotSelectedShowingSup, "Info");
                Empresa = AppBase.gUsuario.Empresa;
                trabajador = AppBase.gUsuario.Trabajador;
            }
            else
            {
                Principal_controllers.GetCurrentTrabSelected(this, ref Empresa, ref trabajador);

            }

            // Time parts are dropped so the range is passed as whole days.
            DateTime fi = FechaIni.Date;
            DateTime ff = FechaFin.Date;


            // Cleared before the call, so an error or an empty result leaves an empty list rather
            // than the previous one.
            Marcajes = new ObservableCollection<MarcajeSol>();
            try
            {

                AppUtilities.Mensajes_LoadingShow(AppResources.LoadingData);
                var ws = AppUtilities.GetConnectedWS();
                var data = await ws.GetMarcajes(Empresa, trabajador, fi, ff, tipo_marcaje);
                
                ws.DesConectar();

                if (data is null || data.Count == 0)
                {
                    await AppUtilities.Mensajes_ErrorAsync(AppResources.NotDataFound, "Error");
                }
                else
                {
                    Trabajador trab = null;
                    foreach (var itm in data)
                    {
                        // When a cached worker list exists, only records whose company and worker
                        // code match a cached worker are kept, and they take that worker's name.
                        // With no cache, every record is kept as returned.
                        if (AppBase.LastListOfTrabajadores is not null)
                        {
                            trab = AppBase.LastListOfTrabajadores.Where(itx => itx.Empresa == itm.Empresa && itx.Trabajador.Equals(itm.Trabajador)).FirstOrDefault();
                            if (trab is not null)
                            {
                                itm.Nombre = trab.TrabajadorName;
                                Marcajes.Add(new MarcajeSol(itm));
                            }
                        }
                        else
                        {
                            Marcajes.Add(new MarcajeSol(itm));
                        }
                    }
                }
            }
            catch (NotLoggedException)
            {
                AppUtilities.GoToLogin(true);
            }
            catch (Exception ex)
            {
                AppUtilities.AddLog(ex);
                AppUtilities.Mensajes_Error(ex.Message, "Error");
            }
            finally
            {
                Acr.UserDialogs.UserDialogs.Instance.HideLoading();
            }
            return true;
        }

        /// <summary>
        /// val must be a boxed int. Anything else, including null, leaves idr at -1 and nothing is
        /// shown.
        /// </summary>
        public async Task EstadoInfo_Click(object val)
        {
            int idr = -1;
            try
            {
                idr = (int)val;
            }
            catch (Exception)
            {

            }
            if (idr >= 0)
            {
                var row = Marcajes.Where(e => e.Id == idr).FirstOrDefault();
                if (row is not null)
                {
                    await AppUtilities.Mensajes_InfoAsync(row.TextoEstado, "Info");
                }
            }
        }
        /// <summary>
        /// Asks for confirmation before calling the delete service. A false result shows nothing,
        /// while a non-int argument or any thrown failure shows the parameter error message.
        /// </summary>
        public async Task<bool> btnEliminarMarc(object p)
        {
            if (p is null)
            {
                await AppUtilities.Mensajes_ErrorAsync("No se encontró la información.", "Error");
            }
            else
            {
                try
                {
                    int id = (int)p;
                    if (await AppUtilities.Mensajes_PreguntaSiNoAsync(AppResources.Marc_WanttoDeleteMarc, "Contoso Systems"))
                    {
                        if(await AppUtilities.GetConnectedWS().Propuestas_DelMarcaje(id))
                        {
                            await AppUtilities.Mensajes_InfoAsync(AppResources.SolDelMarcaje_OK, "Info");
                        }
                    }
                }
                catch
                {
                    await AppUtilities.Mensajes_ErrorAsync("No se encontró la información del parámetro.", "Error");
                }
            }
            return true;
        }

        /// <summary>
        /// Matches the row by comparing string forms, so p may be the Id or its text. The edit page
        /// is built with true and that row, whereas btnAddNewMarc passes false and no row.
        /// </summary>
        public async Task<bool> btnModificarMarc(object p, INavigation nav)
        {
            if (p is null)
            {
                await AppUtilities.Mensajes_ErrorAsync("No se encontró la información", "Error");
            }
            else
            {
                var row = Marcajes.Where(x => x.Id.ToString().Equals(p.ToString())).FirstOrDefault();
                if (row is null)
                {
                    await AppUtilities.Mensajes_ErrorAsync("No se encontró la información del marcaje", "Error");
                }
                else
                {
                    var page = await Principal_controllers.GetPage_Marcajesedit(true, row);
                    await nav.PushAsync(page);
                }
            }
            return true;
        }
        public async Task<bool> btnAddNewMarc(INavigation nav)
        {
            var page = await Principal_controllers.GetPage_Marcajesedit(false, null);
            await nav.PushAsync(page);
            return true;
        }

        /// <summary>
        /// Shows the record-not-found error message whatever the current state.
        /// </summary>
        public async Task ShowTextoEstado()
        {
            await AppUtilities.Mensajes_ErrorAsync("No se encontró la información del marcaje", "Error");
        }

        #endregion

    }
}
