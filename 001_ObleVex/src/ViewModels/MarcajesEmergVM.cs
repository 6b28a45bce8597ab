/*
 * Loads an emergency roll-call list from the web service, lets the user tick people, and filters
 * what is shown by program, ticked state and evacuation group. BtnBuscar fetches the list and the
 * group names, attaches each group name, restores ticks and rebuilds the filtered collection that
 * the view binds to. Ticks live on each Emergencia's selected flag. Save_marcados writes the
 * ticked keys as a '#'-joined string plus the current time to AdvConfig, and Load_marcados reads
 * them back only on the same calendar day. Get_emergencias is the one filter used both for display
 * and for the tick-all and untick-all commands.
 */
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;

namespace ObleVex.ViewModels
{
    public class MarcajesEmergVM : BaseViewModel
    {
        #region Private Variables
        private bool _btnMarcarVisible;
        private List<KeyValuePair<string, string>> _programas;
        private List<KeyValuePair<string, string>> _tipos;
        private KeyValuePair<string, string> _progSel;
        private KeyValuePair<string, string> tipoSel;
        /// <summary>
        /// Full sorted list from the last search. The filtered collection is built from it with the
        /// same Emergencia objects, so ticking an entry in either one changes both.
        /// </summary>
        private ObservableCollection<Emergencia> _marc;
        private ObservableCollection<Emergencia> _marc_filt;
        private Emergencia _selMarc;
        private bool _pandatvis;

        private List<KeyValuePair<int, string>> _evacgroups;
        /// <summary>
        /// Nullable: null, or a pair with a negative Key, means Get_emergencias applies no group
        /// filter.
        /// </summary>
        private KeyValuePair<int, string>? _groupSel;
        private bool _panelfiltroVisible;
        private bool _PanelbotonfiltroVisible;
        #endregion
        #region Commands
        public ICommand BuscarCommand { get; }
        public ICommand MarcarTodosCommand { get; }
        public ICommand DesmarcarTodosCommand { get; }
        #endregion

        #region constructor

        public MarcajesEmergVM()
        {
            Title = AppResources.TIT_ListadoEmergencia;

            BuscarCommand = new Command(async () => await BtnBuscar());
            MarcarTodosCommand = new Command(() => Marcar_desmarcar(true));
            DesmarcarTodosCommand = new Command(() => Marcar_desmarcar(false));

            // Restores today's saved ticks before any search. On the first BtnBuscar,
            // Save_marcados has no list to write from, so Marcar can still reapply these ticks.
            Load_marcados();
        }
        #endregion
        #region public Properties
        public bool BtnMarcarVisible
        {
            get { return _btnMarcarVisible; }
            set
            {
                _btnMarcarVisible = value;
                OnPropertyChanged("BtnMarcarVisible");
            }
        }
        public List<KeyValuePair<string, string>> Programas
        {
            get { return _programas; }
            set
            {
                _programas = value;
                OnPropertyChanged("Programas");
            }
        }
        public List<KeyValuePair<string, string>> Tipos
        {
            get { return _tipos; }
            set
            {
                _tipos = value;
                OnPropertyChanged("Tipos");
            }
        }
        public KeyValuePair<string, string> ProgramaSelected
        {
            get { return _progSel; }
            set
            {
                _progSel = value;
                OnPropertyChanged(nameof(ProgramaSelected));
            }
        }
        public KeyValuePair<string, string> TipoSelected
        {
            get { return tipoSel; }
            set
            {
                tipoSel = value;
                OnPropertyChanged(nameof(TipoSelected));
            }
        }
        public ObservableCollection<Emergencia> Marcajes_emerg
        {
            get { return _marc; }
            set
            {
                _marc = value;
                OnPropertyChanged("Marcajes_emerg");
            }
        }

        public ObservableCollection<Emergencia> Marcajes_emerg_filtered
        {
            get { return _marc_filt; }
            set
            {
                _marc_filt = value;
                OnPropertyChanged("Marcajes_emerg_filtered");
            }
        }
        public Emergencia MarcajeSelected
        {
            get { return _selMarc; }
            set
            {
                _selMarc = value;
                OnPropertyChanged("MarcajeSelected");
            }
        }
        public bool PanelDatosVisible
        {
            get { return _pandatvis; }
            set
            {
                _pandatvis = value;
                OnPropertyChanged("PanelDatosVisible");
            }
        }

        /// <summary>
        /// Keys of ticked entries. It is filled from AdvConfig at construction and replaced by
        /// Save_marcados. Marcar uses it only when online evacuation mode is off.
        /// </summary>
        public List<string> Marcados_saved { get; set; }

        public List<KeyValuePair<int, string>> GruposEvacuacion
        {
            get { return _evacgroups; }
            set
            {
                _evacgroups = value;
                OnPropertyChanged("GruposEvacuacion");
            }
        }
        public KeyValuePair<int, string>? EvacGroupSelected
        {
            get { return _groupSel; }
            set
            {
                _groupSel = value;
                OnPropertyChanged("EvacGroupSelected");
            }
        }
        public bool PanelFiltroVisible
        {
            get { return _panelfiltroVisible; }
            set
            {
                _panelfiltroVisible = value;
                OnPropertyChanged("PanelFiltroVisible");
            }
        }
        public bool PanelBotonFiltroVisible
        {
            get { return _PanelbotonfiltroVisible; }
            set
            {
                _PanelbotonfiltroVisible = value;
                OnPropertyChanged("PanelBotonFiltroVisible");
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Always returns true. Failures are logged and shown as an error message rather than
        /// thrown, and the loading indicator is hidden in every case.
        /// </summary>
        public async Task<bool> BtnBuscar()
        {
            int IdUsuario = 0;
            int Empresa = -1;
            string Trabajador = string.Empty;
            // If the current user object cannot be read, the search still runs with the defaults
            // 0, -1 and an empty worker code.
            try
            {
                IdUsuario = AppBase.gUsuario.UserId;
            }
            catch (Exception)
            { }
            try
            {
                Empresa = AppBase.gUsuario.Empresa;
                Trabajador = AppBase.gUsuario.Trabajador;
            }
            catch (Exception)
            { }
            try
            {
                AppUtilities.Mensajes_LoadingShow(AppResources.LoadingData);
                PanelFiltroVisible = false;
                PanelBotonFiltroVisible = true;
                IxtaTec ws = AppUtilities.GetConnectedWS();
                List<Emergencia> lista = await ws.GetListadoEmergencia(IdUsuario, Empresa, Trabajador); 
                var grupos = await ws.GetGruposEvacuacion();
                ws.DesConectar();
                // Runs before Marcajes_emerg is replaced, so the ticks on the previous list are
                // persisted. Through Marcados_saved, Marcar then reapplies them to the new list.
                Save_marcados();

                if (lista == null || lista.Count == 0)
                {

                    // An empty result hides the data panel but keeps the previous Marcajes_emerg
                    // and filtered collection as they were.
                    PanelDatosVisible = false;

                    await AppUtilities.Mensajes_InfoAsync(AppResources.NotDataFound, "Info");
                }
                else
                {

                    PanelDatosVisible = true;
                    Marcajes_emerg = new ObservableCollection<Emergencia>();
                    foreach (var elm in lista.OrderBy(x => x.Nombre))
                    {
                        // Looks up the group name by id. Any exception here is swallowed and
                        // leaves GrupoEvacuacionName unchanged.
                        if (elm.GrupoEvacuacionId is not null)
                        {
                            try
                            {
                                elm.GrupoEvacuacionName = grupos.FirstOrDefault(x => x.Key == elm.GrupoEvacuacionId.Value).Value;
                            }
                            catch { }
                        }
                        Marcajes_emerg.Add(elm);
                    }
                    // Ticks must be set before filtering, because the 'M' and 'N' types filter on
                    // the selected flag.
                    Marcar();
                    Marcajes_emerg_filtered = Get_emergencias_observable();
                    OnPropertyChanged("Marcajes_emerg_filtered");

                    BtnMarcarVisible = true;
                }

            }
            catch (Exception ex)
            {
                AppUtilities.AddLog(ex);
                await AppUtilities.Mensajes_ErrorAsync(ex.Message, "Error");
            }
            finally
            {
                AppUtilities.Mensajes_LoadingHide();
            }
            return true;
        }

        private void Load_marcados()
        {
            Marcados_saved = new List<string>();
            // Dates are compared as yyyyMMdd strings, so ticks saved on an earlier day are ignored
            // and Marcados_saved stays empty.
            if (AdvConfig.VIS_FechaMarcados.ToString("yyyyMMdd").Equals(DateTime.Now.ToString("yyyyMMdd")))
            {
                var clavesm = AdvConfig.VIS_ClavesMarcados;
                if (!string.IsNullOrWhiteSpace(clavesm))
                {
                    Marcados_saved = clavesm.Split('#').ToList();
                }
            }
        }

        /// <summary>
        /// Does nothing when there is no list, so a search that found nothing never overwrites
        /// saved ticks. Example: ticked keys A and B give the stored string A#B, which
        /// Load_marcados splits back into [A, B].
        /// </summary>
        public void Save_marcados()
        {
            string clavesm = string.Empty;
            if (Marcajes_emerg is not null && Marcajes_emerg.Count > 0)
            {
                Marcados_saved = new List<string>();
                foreach (var clave in Marcajes_emerg.Where(m => m.selected).Select(m => m.clave))
                {
                    if (clavesm == "")
                    {
                        clavesm += clave;
                    }
                    else
                    {
                        clavesm += "#" + clave;
                    }
                    Marcados_saved.Add(clave);
                }
                AdvConfig.VIS_ClavesMarcados = clavesm;
                AdvConfig.VIS_FechaMarcados = DateTime.Now;
            }

        }
        private void Marcar()
        {
            // Online mode takes each tick from the server-side EvacStatus and ignores locally
            // saved keys.
            if (AppBase.ModoEvacuacionOnline)
            {
                foreach (var ma in Marcajes_emerg)
                {
                    ma.selected = ma.EvacStatus;
                }
            }
            else
            {
                foreach (var ma in Marcajes_emerg)
                {
                    ma.selected = Marcados_saved.Contains(ma.clave);
                }
            }
        }

        public ObservableCollection<Emergencia> Get_emergencias_observable()
        {
            var items = Get_emergencias();
            ObservableCollection<Emergencia> emerg = new ObservableCollection<Emergencia>();

            foreach (var item in items)
            {
                emerg.Add(item);
            }

            return emerg;
        }

        /// <summary>
        /// Returns null, not an empty sequence, when no list has been loaded; Marcar_desmarcar
        /// checks for that. Otherwise the result is a lazily evaluated query ordered by Nombre.
        /// </summary>
        public IEnumerable<Emergencia> Get_emergencias()
        {

            if (Marcajes_emerg == null || Marcajes_emerg.Count == 0)
            {
                return null;
            }

            IEnumerable<Emergencia> result = Marcajes_emerg.Select(m => m);

            // Program keys P, A and V keep App values 0, 1 and 2, and T keeps everyone. Any other
            // key, including the null key of an unset ProgramaSelected, falls to App 1.
            switch (ProgramaSelected.Key)
            {
                case "P":
                    result = result.Where(m => m.App.Equals(0));
                    break;
                case "A":
                    result = result.Where(m => m.App.Equals(1));
                    break;
                case "V":
                    result = result.Where(m => m.App.Equals(2));
                    break;
                case "T":
                    break;
                default:
                    result = result.Where(m => m.App.Equals(1));
                    break;
            }

            // The chosen program key is stored in AdvConfig on every call, even when the switch
            // did not recognise it.
            AdvConfig.EMER_Aplicacion = ProgramaSelected.Key;

            // Type T or any unknown key keeps everyone; M keeps ticked entries and N keeps
            // unticked ones.
            switch (tipoSel.Key)
            {
                case "T":
                    break;
                case "M":
                    result = result.Where(m => m.selected);
                    break;
                case "N":
                    result = result.Where(m => m.selected.Equals(false));
                    break;
                default:
                    break;
            }

            if (EvacGroupSelected is not null)
            {
                if (EvacGroupSelected.Value.Key >= 0)
                {
                    // Entries with no group id never match a chosen group.
                    result = result.Where(m =>m.GrupoEvacuacionId == EvacGroupSelected.Value.Key);
                }
            }

            return result.OrderBy(m => m.Nombre);
        }

        /// <summary>
        /// Sets the tick only on entries that pass the current filters. It then assigns a new
        /// filtered collection so the bound list refreshes.
        /// </summary>
        private void Marcar_desmarcar(bool marcar)
        {
            var items = Get_emergencias();
            if (items == null)
            {
                return;
            }
            var emer_list = new ObservableCollection<Emergencia>();
            foreach (var i in items)
            {
                i.selected = marcar;
                emer_list.Add(i);
            }
            Marcajes_emerg_filtered = emer_list;
        }
        #endregion
    }

}
