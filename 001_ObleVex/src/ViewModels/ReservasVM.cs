/*
 * Loads the user's upcoming and past bookings, together with the resources, resource types, zones
 * and Aforos of the group in AppBase.RecursoGrupoSelected. GetDatosIni takes them from each type's
 * TEST set when isDemo is true, or otherwise from one combined web-service call. It assigns them
 * to properties that raise PropertyChanged, so bound pages refresh. Unlike ReservasSupVM, it
 * fetches no separate zone list, sets no dates and has no filter.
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

namespace ObleVex.ViewModels
{
    public class ReservasVM : BaseViewModel
    {
        #region Propiedades
        /// <summary>
        /// Typed as Recurso, not Reserva. It is a plain auto-property that raises no notification.
        /// </summary>
        public Recurso ReservaSelected { get; set; }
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
        public ReservasVM()
        {
            this.Title = AppResources.TIT_ReservasMain;
        }
        #endregion
        #region Metodos a nivel de clase
        /// <summary>
        /// Any exception is caught and passed to AppUtilities.AddLog. Properties not yet assigned
        /// when the error occurs keep their earlier values, which are null on a first load.
        /// </summary>
        public async Task GetDatosIni()
        {
            try
            {
                // isDemo must be set before this call; demo data needs neither a user nor a
                // selected group.
                if (this.isDemo)
                {
                    this.RecursosTipos = Recurso_Tipo.TEST();
                    this.RecursosZonas = Recurso_Zona.TEST();
                    this.Aforos = Recurso_TipoPlazaAforo.TEST();
                    this.Recursos = Recurso.TEST();
                    this.ReservasProx = Reserva.TEST_Prox();
                    this.ReservasHistorico = Reserva.TEST_Historico();
                }
                else
                {
                    IxtaTec ws = AppUtilities.GetConnectedWS();
                    // Uses the current user's company and worker and the selected group id, so
                    // AppBase.gUsuario and AppBase.RecursoGrupoSelected must be set. A null in
                    // either throws before anything is assigned.
                    var resul = await ws.Reservas_GetReservasInfoAll(AppBase.gUsuario.Empresa, AppBase.gUsuario.Trabajador, AppBase.RecursoGrupoSelected.RecursoGrupoId);

                    // All six lists come from the one result. A null result throws here and leaves
                    // every property unchanged.
                    this.ReservasProx = resul.oLista_ReservasProx;
                    this.ReservasHistorico = resul.oLista_ReservasHistorico;
                    this.Recursos = resul.oLista_Recursos;
                    this.Aforos = resul.oLista_Aforos;
                    this.RecursosTipos = resul.oLista_RecursosTipos;
                    this.RecursosZonas = resul.oLista_RecursosZonas;
                }

            }
            catch (Exception c) { AppUtilities.AddLog(c); }
        }
        #endregion
        #region Comandos
        public ICommand NuevaReservaCommand { get; }
        public ICommand ReservaSelectedCommand { get; }
        #endregion
        #region FuturePropiedades
        public bool isDemo { get; set; }
        /// <summary>
        /// Setters notify on every assignment without comparing to the current value, so each
        /// reload refreshes the bound views even if a list is the same instance.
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
