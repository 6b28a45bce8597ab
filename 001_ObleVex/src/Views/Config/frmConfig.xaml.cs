/*
 * Lets the user edit, test and save the web service host address. The text field starts with the
 * stored display label, and both buttons send its current text to AppUtilities.ProbarWS. Only the
 * save button writes settings, and only when the test reports success. Failures and exceptions are
 * shown in an alert instead of being thrown.
 */
using System;
using ObleVex.Code;
using ObleVex.Forms.Resx;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Config
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class FrmConfig : ContentPage
    {
        public FrmConfig()
        {
            InitializeComponent();

            // The field shows HostWSLabel, not HostWS, so the display form is what gets edited and
            // tested again.
            txtURL.Text = AdvConfig.HostWSLabel;
            Title = AppResources.Configuracion;
        }

        private async void BtnGuardar_Click(object sender, EventArgs e)
        {
            try
            {
                WSPruebaResult resultado = await AppUtilities.ProbarWS(txtURL.Text);

                if (resultado.Correcto)
                {
                    // Both settings come from the same successful result, so the internal value
                    // and its label stay paired.
                    AdvConfig.HostWS = resultado.Value_Intern;
                    AdvConfig.HostWSLabel = resultado.Value_ToShow;

                    await DisplayAlert(AppResources.TIT_Aplicacion, AppResources.GuardadoCorrectamente, AppResources.btnOK);
                }
                else
                {
                    await DisplayAlert(AppResources.TIT_Aplicacion, AppResources.ErrorEnConexion + ": " + resultado.ErrorMessage, AppResources.btnOK);
                }
            }
            catch (Exception ex)
            {
                // The catch matters here because an exception leaving an async void handler cannot
                // be awaited by any caller.
                await DisplayAlert(AppResources.TIT_Aplicacion, "ERROR: " + ex.Message, AppResources.btnOK);
            }
        }

        private async void BtnProbarWS_Click(object sender, EventArgs e)
        {
            try
            {
                // Runs the same check as saving, but stores nothing regardless of outcome.
                WSPruebaResult resultado = await AppUtilities.ProbarWS(txtURL.Text);

                if (resultado.Correcto)
                {
                    await DisplayAlert(AppResources.TIT_Aplicacion, AppResources.PruebaCorrecta, AppResources.btnOK);
                }
                else
                {
                    await DisplayAlert(AppResources.TIT_Aplicacion, AppResources.ErrorEnLaPrueba + ": " + resultado.ErrorMessage, AppResources.btnOK);
                }
            }
            catch (Exception ex)
            {
                await DisplayAlert(AppResources.TIT_Aplicacion, "ERROR: " + ex.Message, AppResources.btnOK);
            }
        }
    }
}
