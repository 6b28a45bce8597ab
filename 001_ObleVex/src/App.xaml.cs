/*
 * Starts the app by defaulting and checking the culture, sending IxtaTec debug messages to
 * AppUtilities.Mensajes_Error, copying the connection type from AdvConfig, forcing the light theme
 * and showing AppShell.
 */
using ObleVex.Code;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Code;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex
{
    public partial class App : Application
    {
        public App()
        {
            InitializeComponent();

            // A null or empty stored culture becomes "es" before CultureCheck is called.
            if (string.IsNullOrEmpty(AdvConfig.Cultura)) AdvConfig.Cultura = "es";
            AppUtilities.CultureCheck();
            IxtaTec.DebugMessage += IxtaTec_DebugMessage;
            AppBase.TipoCnn = AdvConfig.TipoConecc;

            Current.UserAppTheme = OSAppTheme.Light;
            // The shell is created last, after culture and theme are set.
            MainPage = new AppShell();
        }

        private void IxtaTec_DebugMessage(string msg)
        {
            AppUtilities.Mensajes_Error(msg, "Error");
        }

        protected override void OnStart()
        {
        }

        protected override void OnSleep()
        {
        }

        protected override void OnResume()
        {
        }
    }
}
