/*
 * Loads the resource groups the user can book from, for a group-selection page. GetDatosIni fills
 * Grupos either from the built-in test set when isDemo is true, or from the web service for the
 * current user's company and worker. Each assignment to Grupos raises PropertyChanged, so the
 * bound list refreshes.
 */
using System;
using System.Threading.Tasks;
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
    public class ReservasGruposVM : BaseViewModel
    {
        #region Constructores 
        public ReservasGruposVM()
        {
            this.Title = AppResources.TIT_ReservasSelectGroup;
        }
        #endregion
        #region Propiedades
        private ObservableCollection<RecursoGrupo> _grupos;
        #endregion
        #region Comandos
        #endregion
        #region Metodos a nivel de clase
        public async Task GetDatosIni()
        {
            try
            {
                // isDemo must be set before GetDatosIni is called; demo mode needs no user.
                if (this.isDemo)
                {
                    Grupos = RecursoGrupo.TEST();
                    return;
                }
                // Any failure, including a null AppBase.gUsuario, is only logged. Grupos then
                // keeps its previous value, which is null on the first load.
                Grupos = await AppUtilities.GetConnectedWS().Reservas_GetRecursoGrupos(AppBase.gUsuario.Empresa, AppBase.gUsuario.Trabajador);
            }
            catch (Exception c) { AppUtilities.AddLog(c); }
        }
        #endregion
        #region FuturePropiedades
        public bool isDemo { get; set; }
        public ObservableCollection<RecursoGrupo> Grupos
        {
            get { return _grupos; }
            set
            {
                _grupos = value;
                OnPropertyChanged(nameof(Grupos));
            }
        }
        #endregion
        #region FutureMetodos
        #endregion
    }

}
