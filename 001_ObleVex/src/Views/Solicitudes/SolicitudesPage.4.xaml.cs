using Acr.UserDialogs;
using ObleVex.Code;
using ObleVex.Services;
using ObleVex.UtilitiesLayer.Interfaces;
using ObleVex.UtilitiesLayer.Structures;
using System;
using System.Linq;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Solicitudes
{
    [System.ComponentModel.DesignTimeVisible(false)]
    public partial class SolicitudesPage : ContentPage
    {
        /// <summary>
        /// async void is required for the event handler signature, so every failure must be caught
        /// here or it would escape unobserved.
        /// </summary>
        private async void sol_cancelar(object sender, EventArgs e)
        {
            try
            {
                MenuItem mi = (MenuItem)sender;
                // Looks up the entry by the id carried in the menu item's CommandParameter, which
                // must be a boxed int or the cast throws and the catch shows the error.
                Solicitud sol = viewModel.SolicitudesList.Cast<Solicitud>().Where(x => x.Id == (int)mi.CommandParameter).FirstOrDefault();

                if (sol != null)
                {
                    // Confirmation and list refresh happen only when the cancel call reports true;
                    // a false result leaves the list untouched and shows nothing.
                    if(await AppUtilities.Solicitud_Cancelar(sol, viewModel.IsSuperVisor))
                    {
                        await DisplayAlert("Cancelar solicitud", "Solicitud cancelada correctamente", "OK");
                        await RefreshLista();
                    }
                }
            }
            catch (Exception ex)
            {
                await DisplayAlert("Cancelar Solicitud", "ERROR: " + ex.Message, "OK");
            }
        }



        private async void sol_respondida(object sender, EventArgs e)
        {
            try
            {
                MenuItem mi = (MenuItem)sender;
                Solicitud sol = viewModel.SolicitudesList.Cast<Solicitud>().Where(x => x.Id == (int)mi.CommandParameter).FirstOrDefault();

                // Unlike the other handlers, sol is not null-checked here, so a missing id is
                // passed through as null.
                await Principal_controllers.OpenSolicitudes_respuestas(Navigation, sol, viewModel.IsSuperVisor);

                // Reloads after returning from the replies page, since replies may have changed
                // the request's state.
                await RefreshLista();
            }
            catch (Exception ex)
            {
                await DisplayAlert("Respuestas Action", "ERROR: " + ex.Message, "OK");
            }
        }


        private async void sol_replicar(object sender, EventArgs e)
        {
            try
            {
                MenuItem mi = (MenuItem)sender;
                Solicitud sol = viewModel.SolicitudesList.Cast<Solicitud>().Where(x => x.Id == (int)mi.CommandParameter).FirstOrDefault();

                if (sol != null)
                {
                    if (await AppUtilities.Solicitud_Replicar(sol, viewModel.IsSuperVisor))
                    {
                        await DisplayAlert("Responder solicitud", "Respuesta agregada correctamente", "OK");
                        await RefreshLista();
                    }
                }
            }
            catch (Exception ex)
            {
                await DisplayAlert("Responder solicitud", "ERROR: " + ex.Message, "OK");
            }
        }

        private async System.Threading.Tasks.Task<bool> GetSolicitudesList()
        {
            // Clears the list before reloading so stale entries are not shown while the request
            // for the last chosen status runs.
            viewModel.SolicitudesList = null;
            return await viewModel.GetSolicitudes(viewModel.LastEstado);
        }

    }
}
