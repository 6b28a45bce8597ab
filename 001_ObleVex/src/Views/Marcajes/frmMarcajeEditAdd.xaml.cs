/*
 * A Xamarin.Forms page for choosing between the movement types "E" and "S" and sending an edit
 * request through the view model it is given. The constructor makes that view model the binding
 * context and calls UI_tipomov, which sets the images and direction label from tipoMov. Each tap
 * handler sets tipoMov and then calls UI_tipomov again. Sending awaits Solicitud_EditMarcaje. The
 * page closes on success; on failure the button is restored.
 */
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Acr.UserDialogs;
using ObleVex.Code;
using ObleVex.ViewModels;
using ObleVex.Forms.Resx;

namespace ObleVex.Views.Marcajes
{
    [XamlCompilation(XamlCompilationOptions.Compile)]

    public partial class frmMarcajeEditAdd : ContentPage
    {
        /// <summary>
        /// Assigned once in the constructor. Every handler reads or writes tipoMov on it.
        /// </summary>
        private readonly IntroMarcajesVM viewModel;

        public frmMarcajeEditAdd(IntroMarcajesVM viewModel)
        {
            InitializeComponent();            
            this.viewModel = viewModel;
            this.BindingContext = viewModel;
            // Must follow InitializeComponent, because it sets imgEntrada, imgSalida and
            // lblSentidoPaso, which only exist after that call.
            UI_tipomov();
        }

        private void UI_tipomov()
        {
            if (viewModel.tipoMov.Equals("E"))
            {
                imgEntrada.Source = "enter_selBL_96.png";
                imgSalida.Source = "exit.png";
                lblSentidoPaso.Text = AppResources.SentidoDePaso + ": " + AppResources.Entrada.ToUpper();
            }
            else if (viewModel.tipoMov.Equals("S"))
            {
                imgEntrada.Source = "enter.png";
                imgSalida.Source = "exit_selBL_96.png";
                lblSentidoPaso.Text = AppResources.SentidoDePaso + ": " + AppResources.Salida.ToUpper();
            }
            else
            {
                // Any value other than "E" or "S" is reset to "E". The recursive call then takes
                // the "E" branch, so it goes at most one level deep.
                viewModel.tipoMov = "E";
                UI_tipomov();
            }
        }

        private void OnEntradaTapped(object sender, EventArgs args)
        {
            viewModel.tipoMov = "E";
            UI_tipomov();
        }

        private void OnSalidaTapped(object sender, System.EventArgs args)
        {
            viewModel.tipoMov = "S";
            UI_tipomov();
        }

        private async void BtnEnviar_Click(object sender, EventArgs e)
        {
            btnEnviar.Text = AppResources.UnMomentoPorFavor;
            // Disabled before the await so a second tap can't send while the request is pending.
            btnEnviar.IsEnabled = false;
            UserDialogs.Instance.ShowLoading(AppResources.RealizandoMarcaje + ". " + AppResources.UnMomentoPorFavor);

            bool response;

            try
            {

                response = await viewModel.Solicitud_EditMarcaje();
            }
            catch (Exception ex)
            {
                // A thrown exception is logged and counts as a false response, so the user sees
                // the same error message.
                AppUtilities.AddLog(ex);
                response = false;
            }
            finally
            {
                // Runs whether or not the request threw, so the loading dialog never stays on
                // screen.
                UserDialogs.Instance.HideLoading();
            }
           

            if (response)
            {
                await AppUtilities.Mensajes_InfoAsync(AppResources.SolEdiMarcaje_OK, "Info");
                // Runs only after the info message has been awaited, so the page closes once the
                // user dismisses it.
                await Navigation.PopAsync();
            }
            else
            {
                await AppUtilities.Mensajes_ErrorAsync(AppResources.Sol_Error, "Error");
                // Restores the button text and enables it so the user can send again.
                btnEnviar.Text = AppResources.Enviar;
                btnEnviar.IsEnabled = true;
            }
        }

        private async void BtnCancelar_Click(object sender, EventArgs e)
        {
            await Navigation.PopAsync();
        }
    }
}
