/*
 * Lists a worker's project task clock entries (Marcajes) and lets a task be opened or closed. Both
 * searches first work out a company and worker. They then call search, which fetches tasks and
 * field info from the web service, names each entry from the cached worker list and sorts the
 * result. A one-second timer started in the constructor tells every loaded entry to refresh its
 * elapsed time. Opening or closing a task goes through open_close_proj, which confirms with the
 * user, calls the service and reloads the last seven days.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Structures;
using Xamarin.Forms;

namespace ObleVex.ViewModels
{
    public class MarcajesProjectListVM : BaseViewModelSup
    {
        /// <summary>
        /// Search date range; search uses only the date part of both values.
        /// </summary>
        DateTime _fi;
        public DateTime FechaIni { get { return _fi; } set { _fi = value; OnPropertyChanged("FechaIni"); } }
        DateTime _ff;
        public DateTime FechaFin { get { return _ff; } set { _ff = value; OnPropertyChanged("FechaFin"); } }


        ObservableCollection<UtilitiesLayer.Structures.Project_Marcaje> _marc;
        public ObservableCollection<UtilitiesLayer.Structures.Project_Marcaje> Marcajes { get { return _marc; } set { _marc = value; OnPropertyChanged("Marcajes"); } }

        Project_Marcaje _selMarc;
        public Project_Marcaje MarcajeSelected { get { return _selMarc; } set { _selMarc = value; OnPropertyChanged("MarcajeSelected"); } }

        /// <summary>
        /// Computed from the field; no change notification is raised for it when MarcajeSelected
        /// changes.
        /// </summary>
        public bool IsMarcajeSelected => _selMarc != null;

        public ICommand BuscarCommand { get; }
        public ICommand BuscarCurrProjCommand { get; }

        public MarcajesProjectListVM() : base()
        {
            Title = Forms.Resx.AppResources.TIT_ListadoTareas;
            BuscarCommand = new Command(async () => await BtnBuscar());
            BuscarCurrProjCommand = new Command(async () => await BtnBuscarCurrentProjects());
            // The callback always returns true, so the timer keeps firing every second; with a
            // null or empty Marcajes it does nothing on that tick.
            Device.StartTimer(TimeSpan.FromSeconds(1), () =>
            {
                if (Marcajes != null && Marcajes.Count > 0)
                {
                    foreach (var item in Marcajes)
                    {
                        item.NotifyElapsedChanged();
                    }
                }

                return true;
            });
        }

        public async Task<bool> BtnBuscarCurrentProjects()
        {
            int xEmp = 0;
            string xTrab = "";
            Code.Principal_controllers.GetCurrentTrabSelected(this, ref xEmp, ref xTrab);
            // Fixed window from seven days before today through today, e.g. a call on the 10th
            // searches the 3rd to the 10th, and the service is asked for open and closed tasks of
            // that period.
            FechaIni = DateTime.Now.Date.AddDays(-7);
            FechaFin = DateTime.Now.Date;
            return await search(xEmp, xTrab, IxtaTec.GetLastTareaInfoTipoEnum.TodasTareasAbiertasYCerradasUlt7dias);
        }

        public async Task<bool> BtnBuscar()
        {
            int xEmp = 0;
            string xTrab = "";
            // A supervisor who has picked no worker searches for the logged-in user; every other
            // case takes company and worker from GetCurrentTrabSelected through the ref arguments.
            if (IsSuperVisor)
            {
                if (TrabajadorSelected == null)
                {
                    xEmp = UtilitiesLayer.Code.AppBase.gUsuario.Empresa;
                    xTrab = UtilitiesLayer.Code.AppBase.gUsuario.Trabajador;
                }
                else
                {
                    Code.Principal_controllers.GetCurrentTrabSelected(this, ref xEmp, ref xTrab);
                }
            }
            else
            {
                Code.Principal_controllers.GetCurrentTrabSelected(this, ref xEmp, ref xTrab);
            }
            return await search(xEmp, xTrab);
        }


        /// <summary>
        /// Buscar marcajes a partir de empresa trabajador y rango fechas
        /// </summary>
        async Task<bool> search(int xEmp, string xTrab, IxtaTec.GetLastTareaInfoTipoEnum? LastTareaTipo = null)
        {
            // The ini field list fetched below is needed to build each entry's task text.
            DateTime fi = FechaIni.Date;
            DateTime ff = FechaFin.Date;
            // A fresh collection replaces the old one up front, so the view shows an empty list
            // during loading and after any failure.
            Marcajes = new ObservableCollection<Project_Marcaje>();
            var Lista = new List<Project_Marcaje>();
            try
            {
                Code.AppUtilities.Mensajes_LoadingShow(Forms.Resx.AppResources.LoadingData);
                IxtaTec ws = Code.AppUtilities.GetConnectedWS();
                var lis = await ws.Project_GetTareas(xEmp, xTrab, fi, ff, LastTareaTipo);
                var ini = await ws.Project_GetIniInfoAll();
                ws.DesConectar();
                if (lis == null || lis.Count == 0)
                {
                    await Code.AppUtilities.Mensajes_ErrorAsync(Forms.Resx.AppResources.NotDataFound, "Error");
                }
                else
                {
                    Trabajador t = null;
                    foreach (var itm in lis)
                    {
                        itm.SetTareaString(ini.oLista_PrjectField);
                        // When a cached worker list exists, entries whose company and worker match
                        // no cached worker are dropped; without a cache every entry is kept with
                        // Nombre untouched.
                        if (UtilitiesLayer.Code.AppBase.LastListOfTrabajadores != null)
                        {
                            t = UtilitiesLayer.Code.AppBase.LastListOfTrabajadores.Where(itx => itx.Empresa == itm.Empresa && itx.Trabajador.Equals(itm.Trabajador)).FirstOrDefault();
                            if (t != null)
                            {
                                itm.Nombre = t.TrabajadorName;
                                Lista.Add(itm);
                            }
                        }
                        else
                        {
                            Lista.Add(itm);
                        }
                    }
                }
            }
            catch (UtilitiesLayer.Lordanix.UtilitiesMobile.WS.NotLoggedException)
            {
                Code.AppUtilities.GoToLogin(true);
            }
            catch (Exception ex)
            {
                Code.AppUtilities.AddLog(ex);
                if (!ex.Message.Contains("Referencia")) Code.AppUtilities.Mensajes_Error(ex.Message, "Error");
            }
            finally
            {
                // Runs on every path, so the loading indicator shown above is always hidden.
                Acr.UserDialogs.UserDialogs.Instance.HideLoading();
            }
            // Unfinished tasks come first (false sorts before true), each group newest start
            // first; this also runs after an error, adding whatever was collected.
            Lista.OrderBy(x => x.Finalizada).ThenByDescending(x => x.FHInicial).ToList().ForEach(x => Marcajes.Add(x));
            return true;
        }


        /// <summary>
        /// Both wrappers take the task id p, matched against each entry's Id.
        /// </summary>
        public async Task<bool> BtnCerrarTarea(int p)
        {
            return await open_close_proj(p, false);
        }
        public async Task<bool> BtnAbrirTarea(int p)
        {
            return await open_close_proj(p, true);
        }

        /// <summary>
        /// Abrir o cerrar tarea proyecto.
        /// </summary>
        private async Task<bool> open_close_proj(int p, bool isOpen)
        {
            // An unknown id returns false with no prompt. Opening targets the last closed task,
            // closing the last open one, with the id sent as a string. A declined confirmation
            // leaves ok false, so the not-OK message is shown too. After success the list is
            // reloaded via BtnBuscarCurrentProjects, which resets the date range to the last seven
            // days.
            Project_Marcaje m = Marcajes.Where(x => x.Id == p).FirstOrDefault();
            bool ok = false;
            IxtaTec ws = Code.AppUtilities.GetConnectedWS();
            if (m != null)
            {
                string txt;
                IxtaTec.GetLastTareaInfoTipoEnum tipo;
                if (isOpen)
                {
                    txt = Forms.Resx.AppResources.Abrir.ToLower();
                    tipo = IxtaTec.GetLastTareaInfoTipoEnum.UltimatareaCerrada;
                }
                else
                {
                    txt = Forms.Resx.AppResources.Cerrar.ToLower();
                    tipo = IxtaTec.GetLastTareaInfoTipoEnum.UltimaTareaAbierta;
                }
                bool confirm = await Code.AppUtilities.Mensajes_PreguntaSiNoAsync(string.Format(Forms.Resx.AppResources.Proj_WantOpenCloseTarea, txt, m.TareaString), "Northwind Apps");
                if (confirm)
                    ok = await ws.Project_OpenCloseTarea(m.Empresa, m.Trabajador, tipo, p + "");
                if (ok)
                {
                    await Code.AppUtilities.Mensajes_InfoAsync(Forms.Resx.AppResources.OperacionOK, "Info");
                    await BtnBuscarCurrentProjects();
                }
                else
                    await Code.AppUtilities.Mensajes_ErrorAsync(Forms.Resx.AppResources.OperacionNOOk, "Error");
            }
            return ok;
        }

    }
}
