/*
 * Loads the user's bookings and the bookable resources of the group in
 * AppBase.RecursoGrupoSelected, and lets a page narrow the resources by zone. GetDatosIni fills
 * the lists from test data in demo mode or from the web service, then sets both selected dates to
 * now. Filtrar copies the resources of ZonaSelected into RecursosFiltered, and EmptyZona clears
 * the zone and refills the list with every resource. Filtrar reads Recursos, so it must run after
 * GetDatosIni has filled it.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;

using ObleVex.Code;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.UtilitiesLayer.Structures;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Structures.Reservas;

using ObleVex.Forms.Resx;
using System.Collections.ObjectModel;
using System.Linq;

namespace ObleVex.ViewModels
{
    public class ReservasSupVM : BaseViewModel
    {
        #region Propiedades
        public Recurso ReservaSelected { get; set; }
        public DateTime FechaIniSelected { get; set; }
        public DateTime FechaFinSelected { get; set; }
        public string Matricula { get; set; }
        public Recurso_Zona ZonaSelected { get; set; }
        public Recurso RecursoSelected { get; set; }
        public ObservableCollection<Recurso_Zona> Zonas { get; set; }
        public ObservableCollection<Recurso> RecursosFiltered { get; set; } = new ObservableCollection<Recurso>();
        #endregion
        #region Atributos a nivel de clase
        private ObservableCollection<Reserva> _acumProx;
        private ObservableCollection<Reserva> _acumHistorico;
        private ObservableCollection<Recurso> _recursos;
        private ObservableCollection<Recurso_Tipo> _recursostipos;
        private ObservableCollection<Recurso_Zona> _recursoszonas;
        private ObservableCollection<Recurso_TipoPlazaAforo> _aforos;
        #endregion
        #region Constructores 
        public ReservasSupVM()
        {
            this.Title = AppResources.TIT_ReservasMain;
        }
        #endregion
        #region Metodos a nivel de clase
        public async Task GetDatosIni()
        {
            try
            {
                // Demo mode fills every property the live branch fills, from each type's TEST set,
                // and needs neither a user nor a selected group.
                if (this.isDemo)
                {
                    this.RecursosTipos = Recurso_Tipo.TEST();
                    this.RecursosZonas = Recurso_Zona.TEST();
                    this.Aforos = Recurso_TipoPlazaAforo.TEST();
                    this.Zonas = Recurso_Zona.TEST();
                    this.Recursos = Recurso.TEST();
                    this.ReservasProx = Reserva.TEST_Prox();
                    this.ReservasHistorico = Reserva.TEST_Historico();
                }
                else
                {
                    IxtaTec ws = AppUtilities.GetConnectedWS();
                    // Needs AppBase.gUsuario and AppBase.RecursoGrupoSelected to be set. If either
                    // is null, the exception is logged and properties not yet assigned keep their
                    // previous values.
                    var resul = await ws.Reservas_GetReservasInfoAll(AppBase.gUsuario.Empresa, AppBase.gUsuario.Trabajador, AppBase.RecursoGrupoSelected.RecursoGrupoId);
                    // Zonas comes from its own call for the group, separate from RecursosZonas in
                    // the combined result. It is a plain auto-property, so assigning it raises no
                    // PropertyChanged.
                    this.Zonas = await ws.Reservas_GetRecursoZonas(AppBase.RecursoGrupoSelected.RecursoGrupoId);
                    this.ReservasProx = resul.oLista_ReservasProx;
                    this.ReservasHistorico = resul.oLista_ReservasHistorico;
                    this.Recursos = resul.oLista_Recursos;
                    this.Aforos = resul.oLista_Aforos;
                    this.RecursosTipos = resul.oLista_RecursosTipos;
                    this.RecursosZonas = resul.oLista_RecursosZonas;
                }
                // Both dates start at the current moment and are set only when loading succeeded,
                // because an exception skips these lines. They are auto-properties, so the view is
                // not notified.
                this.FechaIniSelected = DateTime.Now;
                this.FechaFinSelected = DateTime.Now;
            }
            catch (Exception c) { AppUtilities.AddLog(c); }
        }
        /// <summary>
        /// Rebuilds RecursosFiltered in place rather than replacing it, so bindings keep the same
        /// collection. Recursos must be non-null; a null zone means no filter,
        /// so every resource is listed.
        /// </summary>
        public void Filtrar()
        {
            // The query is deferred: Recursos and the zone filter are read only when the foreach
            // below runs, which is after RecursosFiltered has been cleared.
            var listafiltrada = from x in Recursos select x;
            if (ZonaSelected != null)
            {
                // Matches on ZonaId. With resources in zones 1, 1 and 2 and zone 1 selected, two
                // resources are kept.
                listafiltrada = listafiltrada.Where(x=> x.ZonaId == ZonaSelected.ZonaId);
            }
            RecursosFiltered.Clear();
            foreach (var vehiculo in listafiltrada)
            {
                RecursosFiltered.Add(vehiculo);
            }
            // Raised although the collection is the same instance; the Clear and Add calls already
            // send their own collection change events.
            OnPropertyChanged(nameof(RecursosFiltered));
           
        }
        /// <summary>
        /// Resets the zone filter, so RecursosFiltered lists every resource again.
        /// </summary>
        public void EmptyZona() 
        {
            ZonaSelected = null;
            // ZonaSelected is an auto-property that raises no notification itself, so the view is
            // told here that the zone was cleared.
            OnPropertyChanged(nameof(ZonaSelected));
            Filtrar();
        }
        #endregion
        #region Comandos
        public ICommand NuevaReservaCommand { get; }
        public ICommand ReservaSelectedCommand { get; }
        #endregion
        #region FuturePropiedades
        public bool isDemo { get; set; }
        /// <summary>
        /// These setters raise PropertyChanged on every assignment, even with the same collection,
        /// unlike the auto-properties above.
        /// </summary>
        public ObservableCollection<Reserva> ReservasProx
        {
            get { return _acumProx; }
            set
            {
                _acumProx = value;
                OnPropertyChanged(nameof(ReservasProx));
            }
        }
        public ObservableCollection<Reserva> ReservasHistorico
        {
            get { return _acumHistorico; }
            set
            {
                _acumHistorico = value;
                OnPropertyChanged(nameof(ReservasHistorico));
            }
        }
        public ObservableCollection<Recurso> Recursos
        {
            get { return _recursos; }
            set
            {
                _recursos = value;
                OnPropertyChanged(nameof(Recursos));
            }
        }
        public ObservableCollection<Recurso_Tipo> RecursosTipos
        {
            get { return _recursostipos; }
            set
            {
                _recursostipos = value;
                OnPropertyChanged(nameof(RecursosTipos));
            }
        }
        public ObservableCollection<Recurso_Zona> RecursosZonas
        {
            get { return _recursoszonas; }
            set
            {
                _recursoszonas = value;
                OnPropertyChanged(nameof(RecursosZonas));
            }
        }
        public ObservableCollection<Recurso_TipoPlazaAforo> Aforos
        {
            get { return _aforos; }
            set
            {
                _aforos = value;
                OnPropertyChanged(nameof(Aforos));
            }
        }
        #endregion
        #region FutureMetodos
        #endregion
    }

}
