/*
 * Loads the user's requests (Solicitud) from the web service and lets the view filter them by
 * status and by name text. GetSolicitudes asks the server for the full set only when no status is
 * given or nothing has been loaded yet. That set is cached in SolicitudesAll, and each status
 * choice builds SolicitudesList from the cache and recolours the three filter buttons.
 * GetRespuestasSolicitudes swaps the shown list for the replies to _solicitud. FechaIni must be
 * set before a fetch, because it is the start date sent to the server; revision mode hides the
 * new-request button and changes two icons.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using ObleVex.UtilitiesLayer.Structures;

namespace ObleVex.ViewModels
{
    public class SolicitudesVM : BaseViewModelSup
    {
        /// <summary>
        /// Backing field of EstadoSelected; null means no status filter, which is what
        /// BtnTodas_Click sets.
        /// </summary>
        private UtilitiesLayer.Structures.ClaveValor1 _estsolic;
        private bool _btnCancelVisible;
        private bool _btnRespuestaVisible;
        private bool _btnReplicarVisible;
        private bool _btnAceptarVisible;
        private bool _btnSubirDocvisible;
        private bool _btnVerDocvisible;
        /// <summary>
        /// Starts true so the new-request button shows until the constructors or GetSolicitudes
        /// settle it from isRevision.
        /// </summary>
        private bool _btnNuevaVisible=true;
        private UtilitiesLayer.Structures.Solicitud _selSolic;
        private ObservableCollection<ObleVex.UtilitiesLayer.Structures.Solicitud> _solicitudesList;
        /// <summary>
        /// Colours of the three filter buttons. The chosen filter gets desactive and the others get
        /// active.
        /// </summary>
        private Xamarin.Forms.Color _ActivePendientes, _ActiveAceptadas, _ActiveDenegadas;
        /// <summary>
        /// The two colours the filter buttons switch between; both constructors set them.
        /// </summary>
        private Xamarin.Forms.Color active, desactive;
        /// <summary>
        /// The request whose replies GetRespuestasSolicitudes loads.
        /// </summary>
        public UtilitiesLayer.Structures.Solicitud _solicitud;
        /// <summary>
        /// Everything the last server query returned; the status filters select from it.
        /// </summary>
        public ObservableCollection<ObleVex.UtilitiesLayer.Structures.Solicitud> SolicitudesAll { get; set; }
        public ObservableCollection<ObleVex.UtilitiesLayer.Structures.Solicitud> RespuestasList { get; set; }
        /// <summary>
        /// The status of the last GetSolicitudes call (null = all), so a reload keeps the filter.
        /// </summary>
        public UtilitiesLayer.Structures.Solicitud.Estado_Solicitud? LastEstado { get; set; }
        /// <summary>
        /// Plain field, so changing it raises no property-changed notification.
        /// </summary>
        public bool FiltroTrabVisible;
        /// <summary>
        /// The five statuses offered to the user. Clave holds the enum value as an int, and
        /// EstadoSelectedChanged casts it back. Anulada is not listed but can still be passed to
        /// GetSolicitudes directly.
        /// </summary>
        public ObservableCollection<ObleVex.UtilitiesLayer.Structures.ClaveValor1> Estados
        {
            get;set;
        }
        /// <summary>
        /// The setter only notifies. The list is reloaded only when the view then calls
        /// EstadoSelectedChanged.
        /// </summary>
        public ObleVex.UtilitiesLayer.Structures.ClaveValor1 EstadoSelected
        {
            get
            {
                return _estsolic;
            }
            set
            {
                _estsolic = value;
                OnPropertyChanged("EstadoSelected");
            }
        }
        /// <summary>
        /// Set once by init and read by the icon getters and the new-request button logic.
        /// </summary>
        public bool isRevision
        {
            get;set;
        }
        /// <summary>
        /// Clears the status selection and reloads the whole list from the server.
        /// </summary>
        public System.Windows.Input.ICommand BtnTodasCommand { get; }

        public UtilitiesLayer.Structures.Solicitud SolicitudSelected
        {
            get
            {
                return  _selSolic;
            }
            set
            {
                _selSolic = value;
                OnPropertyChanged("SolicitudSelected");
            }
        }

        /// <summary>
        /// Default constructor: non-revision mode, so isRevision is false and BtnNuevaVisible ends
        /// up true.
        /// </summary>
        public SolicitudesVM()
        {
            this.active = Xamarin.Forms.Color.FromHex("#023366");
            this.desactive = Xamarin.Forms.Color.FromHex("#001123");
            BtnTodasCommand = new Xamarin.Forms.Command(async () => await BtnTodas_Click());
            init(false);
            if (isRevision)
                BtnNuevaVisible = false;
            else
                BtnNuevaVisible = true;
        }
        /// <summary>
        /// es_revision true gives revision mode: the new-request button is hidden, and img1 and
        /// img5 switch to the review icons.
        /// </summary>
        public SolicitudesVM(bool es_revision)
        {
            this.active = Xamarin.Forms.Color.FromHex("#023366");
            this.desactive = Xamarin.Forms.Color.FromHex("#001123");
            BtnTodasCommand = new Xamarin.Forms.Command(async () => await BtnTodas_Click());
            // init must run before the isRevision check below, because init is what assigns
            // isRevision.
            init(es_revision);
            if (isRevision) BtnNuevaVisible = false;
            else BtnNuevaVisible = true;
        }
        /// <summary>
        /// Sets the title, builds the status picker list and records the mode.
        /// </summary>
        private void init(bool rev)
        {
            Title = ObleVex.Forms.Resx.AppResources.TIT_ListadoSolicitudes;
            this.Estados = new ObservableCollection<UtilitiesLayer.Structures.ClaveValor1>()
            {
                new UtilitiesLayer.Structures.ClaveValor1(){Clave= (int)UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.Espera, Valor=ObleVex.Forms.Resx.AppResources.EnEspera},
                new UtilitiesLayer.Structures.ClaveValor1(){Clave= (int)UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.Aceptada, Valor=ObleVex.Forms.Resx.AppResources.Aceptadas},
                new UtilitiesLayer.Structures.ClaveValor1(){Clave= (int)UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.Rechazada, Valor=ObleVex.Forms.Resx.AppResources.Denegadas},
                new UtilitiesLayer.Structures.ClaveValor1(){Clave= (int)UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.PendienteDoc, Valor=ObleVex.Forms.Resx.AppResources.PendienteDoc},
                new UtilitiesLayer.Structures.ClaveValor1(){Clave= (int)UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.RevisarDoc, Valor=ObleVex.Forms.Resx.AppResources.PendienteRevisiondoc},
            };
            isRevision = rev;
        }

        public bool BtnCancelVisible
        {
            get
            {
                return _btnCancelVisible;
            }
            set
            {
                _btnCancelVisible = value;
                OnPropertyChanged("BtnCancelVisible");
            }
        }
        public bool BtnRespuestaVisible
        {
            get
            {
                return _btnRespuestaVisible;
            }
            set
            {
                _btnRespuestaVisible = value;
                OnPropertyChanged("BtnRespuestaVisible");
            }
        }
        public bool BtnReplicarVisible
        {
            get
            {
                return _btnReplicarVisible;
            }
            set
            {
                _btnReplicarVisible = value;
                OnPropertyChanged("BtnReplicarVisible");
            }
        }
        public bool BtnAceptarVisible
        {
            get
            {
                return _btnAceptarVisible;
            }
            set
            {
                _btnAceptarVisible = value;
                OnPropertyChanged("BtnAceptarVisible");
            }
        }
        public bool BtnSubirDocVisible
        {
            get
            {
                return _btnSubirDocvisible;
            }
            set
            {
                _btnSubirDocvisible = value;
                OnPropertyChanged("BtnSubirDocVisible");
            }
        }
        public bool BtnVerDocVisible
        {
            get
            {
                return _btnVerDocvisible;
            }
            set
            {
                _btnVerDocvisible = value;
                OnPropertyChanged("BtnVerDocVisible");
            }
        }
        public bool BtnNuevaVisible
        {
            get
            {
                return _btnNuevaVisible;
            }
            set
            {
                _btnNuevaVisible = value;
                OnPropertyChanged("BtnNuevaVisible");
            }
        }

        public ObservableCollection<ObleVex.UtilitiesLayer.Structures.Solicitud> SolicitudesList
        {
            get
            {
                return _solicitudesList;
            }
            set
            {
                _solicitudesList = value;
                OnPropertyChanged("SolicitudesList");
            }
        }
        public Xamarin.Forms.Color ActivePendientes
        {
            get
            {
                return _ActivePendientes;
            }
            set
            {
                _ActivePendientes = value;

                OnPropertyChanged("ActivePendientes");
            }
        }
        public Xamarin.Forms.Color ActiveAceptadas
        {
            get
            {
                return _ActiveAceptadas;
            }
            set
            {
                _ActiveAceptadas = value;
                OnPropertyChanged("ActiveAceptadas");
            }
        }
        public Xamarin.Forms.Color ActiveDenegadas
        {
            get
            {
                return _ActiveDenegadas;
            }
            set
            {
                _ActiveDenegadas = value;
                OnPropertyChanged("ActiveDenegadas");
            }
        }
        /// <summary>
        /// Start date of the server query; it has no default here, so it stays DateTime.MinValue
        /// until set.
        /// </summary>
        DateTime _fi;
        public DateTime FechaIni
        {
            get
            {
                return _fi;
            }
            set
            {
                _fi = value;
                // Changing the date resets all three filter colours to the unselected state. It
                // does not reload; the new date only takes effect on the next fetch.
                this.ActiveAceptadas = this.ActiveDenegadas = this.ActivePendientes = this.active;
                OnPropertyChanged("FechaIni");
            }
        }

        /// <summary>
        /// In revision mode shows sol_ok.png, otherwise upload.png. The value is read once per
        /// binding because the getter raises no notification.
        /// </summary>
        public Xamarin.Forms.ImageSource img1
        {
            get
            {
                if (this.isRevision)
                    return Xamarin.Forms.ImageSource.FromFile("sol_ok.png");
                else
                    return Xamarin.Forms.ImageSource.FromFile("upload.png");
            }
        }

        /// <summary>
        /// img2 to img4 are fixed icons whatever the mode.
        /// </summary>
        public Xamarin.Forms.ImageSource img2
        {
            get
            {
                return Xamarin.Forms.ImageSource.FromFile("sol_ko.png");
            }
        }
        public Xamarin.Forms.ImageSource img3
        {
            get
            {
                return Xamarin.Forms.ImageSource.FromFile("sol_reply.png");
            }
        }
        public Xamarin.Forms.ImageSource img4
        {
            get
            {
                return Xamarin.Forms.ImageSource.FromFile("sol_info.png");
            }
        }
        /// <summary>
        /// In revision mode shows view.png, otherwise sol_add.png.
        /// </summary>
        public Xamarin.Forms.ImageSource img5
        {
            get
            {
                if (this.isRevision)
                    return Xamarin.Forms.ImageSource.FromFile("view.png");
                else
                    return Xamarin.Forms.ImageSource.FromFile("sol_add.png");
            }
        }
        private string _filtro;
        /// <summary>
        /// The name filter is only applied inside GetSolicitudes, so setting it does not refresh
        /// the list by itself.
        /// </summary>
        public  string Filtro
        {
            get
            {
                return _filtro;
            }
            set
            {
                _filtro = value;
                OnPropertyChanged("Filtro");
            }

        }
        /// <summary>
        /// Does nothing when the selection is null. Otherwise it filters by that status, reusing
        /// the cached list if one is loaded.
        /// </summary>
        public async Task EstadoSelectedChanged()
        {
            if (this.EstadoSelected != null)
                await GetSolicitudes((UtilitiesLayer.Structures.Solicitud.Estado_Solicitud)this.EstadoSelected.Clave);
        }
        private async Task BtnTodas_Click()
        {
            EstadoSelected = null;
            await GetSolicitudes();
        }
        /// <summary>
        /// Estado null fetches from the server and shows everything. A status with a list already
        /// loaded filters the cache in SolicitudesAll without a server call. It always returns
        /// true; failures are reported by message only.
        /// </summary>
        public async Task<bool> GetSolicitudes(UtilitiesLayer.Structures.Solicitud.Estado_Solicitud? Estado = null)
        {
            // Recorded before the fetch, so LastEstado changes even if loading fails.
            this.LastEstado = Estado;
            List<UtilitiesLayer.Structures.Solicitud> list = null;
            Exception ex = null;
            try
            {
                ObleVex.Code.AppUtilities.Mensajes_LoadingShow(ObleVex.Forms.Resx.AppResources.LoadingData);
                // A call with a status also fetches when SolicitudesList is still null, as on the
                // first call through EstadoSelectedChanged.
                if (!Estado.HasValue || this.SolicitudesList== null)
                {
                    // The connection is closed in the finally below on every path, including when
                    // the query throws.
                    UtilitiesLayer.Lordanix.UtilitiesMobile.WS.IxtaTec ws = ObleVex.Code.AppUtilities.GetConnectedWS();
                    try
                    {
                        // With no logged-in user an error is shown and list stays null. The
                        // collections below are still rebuilt empty, so the later count check also
                        // shows NotDataFound.
                        if (UtilitiesLayer.Code.AppBase.gUsuario == null)
                        {
                            await ObleVex.Code.AppUtilities.Mensajes_ErrorAsync(ObleVex.Forms.Resx.AppResources.UserDisconnected, "Error");
                        }
                        else
                        {
                            if (IsSuperVisor) {
                            // The supervisor query runs from FechaIni up to a fixed end date of
                            // 2500-01-01, so it has no upper limit in practice.
                            list = await ws.Propuestas_GetFromSupervisor(
                                UtilitiesLayer.Code.AppBase.gUsuario.UserId, 
                                UtilitiesLayer.Code.AppBase.gUsuario.Empresa, 
                                FechaIni, new DateTime(2500,1,1), "255");
                            }
                            else
                            {
                                // The worker query takes the company and worker of the logged-in
                                // user and only a start date.
                                list = await ws.Propuestas_GetFromTrabajador(
                                    UtilitiesLayer.Code.AppBase.gUsuario.Empresa,
                                    UtilitiesLayer.Code.AppBase.gUsuario.Trabajador,
                                    FechaIni, "255");
                            }
                        }
                        
                    }
                    catch (Exception exe)
                    {
                        throw exe;
                    }
                    finally
                    {
                        if (ws != null) ws.DesConectar();
                    }

                    // SolicitudesList is set to an empty collection here. The filter step below
                    // then replaces it with the real selection.
                    this.SolicitudesList = new ObservableCollection<ObleVex.UtilitiesLayer.Structures.Solicitud>();
                    this.SolicitudesAll = new ObservableCollection<ObleVex.UtilitiesLayer.Structures.Solicitud>();
                    if (list != null)
                    {
                        // Orden numbers items in server order: 0, 1, 2 and so on.
                        int i = 0;
                        foreach (UtilitiesLayer.Structures.Solicitud itm in list)
                        {
                            itm.Orden = i;
                            // Every item is marked with the view model's supervisor flag.
                            itm.IsItemSupervisor = this.IsSuperVisor;
                            this.SolicitudesAll.Add(itm);
                            i += 1;
                        }
                    }
                }
            }
            catch (Exception exe)
            {
                // Load errors are shown but not logged, unlike filter errors further down.
                await ObleVex.Code.AppUtilities.Mensajes_ErrorAsync(exe.Message, "Error");
            }
            finally
            {
                // Closes the loading dialog opened at the start, whether the fetch succeeded,
                // failed or was skipped.
                Acr.UserDialogs.UserDialogs.Instance.HideLoading();
            }

            // Null only when no fetch has ever succeeded. An empty but loaded cache goes on to the
            // else branch.
            if (this.SolicitudesAll == null)
            {
                await ObleVex.Code.AppUtilities.Mensajes_InfoAsync(ObleVex.Forms.Resx.AppResources.NotDataFound, "Info");
            }
            else
            {
                try
                {
                    if (Estado.HasValue)
                    {
                        // Any status not handled below leaves SolicitudesList as it was before
                        // this step.
                        switch (Estado)
                        {
                            case UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.Espera:
                                SolicitudesList = new ObservableCollection<ObleVex.UtilitiesLayer.Structures.Solicitud>(this.SolicitudesAll.Where(itm => itm.Estado == UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.Espera));
                                ActivePendientes = this.desactive;
                                ActiveAceptadas = this.ActiveDenegadas = this.active;
                                break;
                            case UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.Anulada:
                                // Anulada and Rechazada share one view: both cases show cancelled
                                // and rejected requests together. This case leaves the button
                                // colours unchanged.
                                SolicitudesList = new ObservableCollection<ObleVex.UtilitiesLayer.Structures.Solicitud>(this.SolicitudesAll.Where(itm => itm.Estado == UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.Anulada || itm.Estado == UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.Rechazada));
                                break;
                            case UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.Aceptada:
                                SolicitudesList = new ObservableCollection<ObleVex.UtilitiesLayer.Structures.Solicitud>(this.SolicitudesAll.Where(itm => itm.Estado == UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.Aceptada));
                                this.ActivePendientes = ActiveDenegadas = this.active;
                                this.ActiveAceptadas = this.desactive;
                                break;
                            case UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.Rechazada:
                                SolicitudesList = new ObservableCollection<ObleVex.UtilitiesLayer.Structures.Solicitud>(this.SolicitudesAll.Where(itm => itm.Estado == UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.Anulada || itm.Estado == UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.Rechazada));
                                this.ActivePendientes = ActiveAceptadas = this.active;
                                this.ActiveDenegadas = this.desactive;
                                break;
                            // PendienteDoc and RevisarDoc set the same colours as Rechazada: the
                            // Denegadas button is marked as chosen.
                            case UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.PendienteDoc:
                                SolicitudesList = new ObservableCollection<ObleVex.UtilitiesLayer.Structures.Solicitud>(this.SolicitudesAll.Where(itm => itm.Estado == UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.PendienteDoc));
                                this.ActivePendientes = ActiveAceptadas = this.active;
                                this.ActiveDenegadas = this.desactive;
                                break;
                            case UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.RevisarDoc:
                                SolicitudesList = new ObservableCollection<ObleVex.UtilitiesLayer.Structures.Solicitud>(this.SolicitudesAll.Where(itm => itm.Estado == UtilitiesLayer.Structures.Solicitud.Estado_Solicitud.RevisarDoc));
                                this.ActivePendientes = ActiveAceptadas = this.active;
                                this.ActiveDenegadas = this.desactive;
                                break;
                        }
                    }
                    else
                    {
                        // A new collection holding every cached item, so later removals do not
                        // touch SolicitudesAll.
                        SolicitudesList = new ObservableCollection<ObleVex.UtilitiesLayer.Structures.Solicitud>(SolicitudesAll);
                        ActiveAceptadas = ActiveDenegadas = this.ActivePendientes = this.active;
                    }
                    // Case-insensitive substring match on Nombre, applied after the status filter.
                    // For example, Filtro "ana" keeps "Ana Ruiz" and "Mariana". The same
                    // collection is cleared and refilled so the bound view gets change
                    // notifications.
                    if (!string.IsNullOrWhiteSpace(Filtro))
                    {
                        List<Solicitud> ll = SolicitudesList.Where(itm => itm.Nombre.ToLower().Contains(Filtro.ToLower())).ToList();
                        SolicitudesList.Clear();
                        foreach (var i in ll)
                            SolicitudesList.Add(i);
                    }
                    // Runs after both filters, so an empty result from the status or the name
                    // filter shows NotDataFound.
                    if (SolicitudesList == null || SolicitudesList.Count == 0) await ObleVex.Code.AppUtilities.Mensajes_InfoAsync(ObleVex.Forms.Resx.AppResources.NotDataFound, "Info");
                }
                catch (Exception exe)
                {
                    // Filter errors are logged and then shown once the catch block has finished.
                    ex = exe;
                    await ObleVex.Code.AppUtilities.AddLog(ex);
                }
                if (ex != null) await ObleVex.Code.AppUtilities.Mensajes_ErrorAsync(ex.Message, "Error");
            }
            // After every reload, including failed ones, the four per-item action buttons are
            // hidden. BtnSubirDocVisible and BtnVerDocVisible are not changed here.
            BtnCancelVisible = false;
            BtnRespuestaVisible = false;
            BtnReplicarVisible = false;
            BtnAceptarVisible = false;
            if (this.isRevision)
                this.BtnNuevaVisible =  false;
            else
                this.BtnNuevaVisible = true;
            return true;
        }
        /// <summary>
        /// Returns false only when no request is set. Server errors are shown as a message and it
        /// still returns true.
        /// </summary>
        public async Task<bool> GetRespuestasSolicitudes()
        {
            List<UtilitiesLayer.Structures.Solicitud> lst = null;
            if (this._solicitud == null) return false;
            try
            {
                UtilitiesLayer.Lordanix.UtilitiesMobile.WS.IxtaTec ws = ObleVex.Code.AppUtilities.GetConnectedWS();
                try
                {
                    // Reads the replies first and then calls Propuestas_ChangeLeidos for the same
                    // Id. If the read throws, the second call is skipped.
                    lst = await ws.Propuestas_GetPropuesta(_solicitud.Id);
                    await ws.Propuestas_ChangeLeidos(_solicitud.Id);

                }
                catch (Exception exe)
                {
                    throw exe;
                }
                finally
                {
                    if (ws != null) ws.DesConectar();
                }
                // The RespuestasList setter raises no notification. The view is updated through
                // the SolicitudesList assignment below.
                this.RespuestasList = new ObservableCollection<ObleVex.UtilitiesLayer.Structures.Solicitud>();
                if (lst != null)
                {
                    foreach (ObleVex.UtilitiesLayer.Structures.Solicitud itm in lst)
                    {
                        this.RespuestasList.Add(itm);
                    }
                }

                // Both properties now refer to the same collection, while SolicitudesAll keeps the
                // earlier requests. A later GetSolicitudes with a status filters that old cache
                // without asking the server.
                this.SolicitudesList = this.RespuestasList;

            }
            catch (Exception exe)
            {
                await ObleVex.Code.AppUtilities.Mensajes_ErrorAsync(exe.Message, "Error");
            }
            return true;
        }
    }
}
