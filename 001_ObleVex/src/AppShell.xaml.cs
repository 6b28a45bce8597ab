using ObleVex.Views;
using ObleVex.Views.General;
using ObleVex.Views.Marcajes;
using Xamarin.Forms;

namespace ObleVex
{
    /// <summary>
    /// AppShell
    /// </summary>
    public partial class AppShell : Shell
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public AppShell()
        {
            //Iniaticia el componente principal desde la clase base.
            InitializeComponent();

            //Lista de rutas a utilizar en el proyecto.
            Routing.RegisterRoute("PrincipalPage", typeof(PrincipalPage));
            // This name is also the Route of the Info flyout item in the shell markup, so changing
            // it here or there makes the two diverge.
            Routing.RegisterRoute("InfoPage", typeof(InfoPage));
            // FrmPWD has no flyout or tab entry in the shell markup, so this registration is the
            // only way to reach it by navigating to "FrmPWD".
            Routing.RegisterRoute("FrmPWD", typeof(FrmPWD));
            Routing.RegisterRoute("MarcajesListPage", typeof(MarcajesListPage));
        }
    }
}
