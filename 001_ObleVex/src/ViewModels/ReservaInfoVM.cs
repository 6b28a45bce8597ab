/*
 * Backs a page that shows one Reserva, set from outside through ReservaSelected. Each constructor
 * creates both commands. When a navigation stack was supplied, either command pops the current
 * page. With the parameterless constructor nav is null, so both commands do nothing.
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

namespace ObleVex.ViewModels
{
    public class ReservaInfoVM : BaseViewModel
    {
        #region Propiedades
        public Reserva ReservaSelected { get; set; }
        #endregion
        #region Atributos a nivel de clase
        public INavigation nav;
        #endregion
        #region Constructores
        public ReservaInfoVM(INavigation navigation)
        {
            this.Title = string.Empty;
            this.CancelReservaCommand = new Command(async () => await CancelReserva());
            this.SalirCommand = new Command(async () => await Salir());
            this.nav = navigation;
        }
        /// <summary>
        /// Leaves nav null, so the commands run but go nowhere unless the public nav field is
        /// assigned later.
        /// </summary>
        public ReservaInfoVM()
        {
            this.Title = string.Empty;
            this.CancelReservaCommand = new Command(async () => await CancelReserva());
            this.SalirCommand = new Command(async () => await Salir());
            this.nav = null;
        }
        #endregion
        #region Metodos a nivel de clase
        /// <summary>
        /// Only pops the page when nav is set. It makes no service call and does not touch
        /// ReservaSelected.
        /// </summary>
        private async Task CancelReserva()
        {
            if (this.nav != null) { await this.nav.PopAsync(); }
        }
        private async Task Salir()
        {
            if (this.nav != null) { await this.nav.PopAsync(); }
        }
        #endregion
        #region Comandos
        public ICommand CancelReservaCommand { get; }
        public ICommand SalirCommand { get; }
        #endregion
        #region FuturePropiedades
        /// <summary>
        /// A plain flag that nothing in this class reads.
        /// </summary>
        public bool isDemo { get; set; }
        #endregion
        #region FutureMetodos
        #endregion
    }

}
