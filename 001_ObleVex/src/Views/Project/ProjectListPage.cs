/*
 * A Xamarin.Forms page lists projects from the MarcajesProjectListVM passed in by the caller,
 * which it also uses as its binding context. The constructor starts loading current projects on a
 * background task without waiting for it, so the list can fill after the page shows. Navigation
 * handlers reload current projects once PushAsync returns, which is right after the push rather
 * than when the user comes back. Start and finish buttons hand their CommandParameter to the view
 * model as an item id.
 */
using System;
using System.ComponentModel;
using System.Threading.Tasks;

using Xamarin.Forms;

using ObleVex.ViewModels;
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.Code.Helpers;

namespace ObleVex.Views.Project
{
    [DesignTimeVisible(false)]
    public partial class ProjectListPage : ContentPage
    {
        MarcajesProjectListVM viewModel;

        public ProjectListPage(MarcajesProjectListVM vm)
        {
            InitializeComponent();

            viewModel = vm;
            // Not awaited, so the constructor returns before the load ends.
            Task.Run(async () => await vm.BtnBuscarCurrentProjects());

            this.BindingContext = viewModel;
        }

        #region Eventos

        private async void BtnListado_Tapped(object sender, EventArgs e)
        {
            var page = await Principal_controllers.GetPage_TareasList();
            await this.Navigation.PushAsync(page);
            await viewModel.BtnBuscarCurrentProjects();
        }

        private async void BtnNuevaTarea(object sender, EventArgs e)
        {
            var page = await Principal_controllers.GetPage_EntradaTareas();
            await this.Navigation.PushAsync(page);
            await viewModel.BtnBuscarCurrentProjects();
        }

        private void BtnInfo_Tapped(object sender, EventArgs e)
        {
            // The Info button is visible only while the list has a selected item.
            AppUtilities.Mensajes_Info("Info : " + viewModel.MarcajeSelected.TareaString, "Info");
        }

        private async void BtnRefresh_Tapped(object sender, EventArgs e)
        {
            AppUtilities.Mensajes_LoadingShow(AppResources.LoadingData);
            await viewModel.BtnBuscar();
            AppUtilities.Mensajes_LoadingHide();
        }

        private async void btnFinalizar_Clicked(object sender, EventArgs e)
        {
            try
            {
                // CommandParameter must hold a boxed int; a failed cast or call is swallowed by
                // the empty catch.
                int itemId = (int)((Button)sender).CommandParameter;
                await viewModel.BtnCerrarTarea(itemId);
            }
            catch (Exception)
            {

            }
        }

        private async void btnIniciar_Clicked(object sender, EventArgs e)
        {
            try
            {
                int itemId = (int)((Button)sender).CommandParameter;
                await viewModel.BtnAbrirTarea(itemId);
            }
            catch (Exception)
            {

            }
        }

        private void lstMarcajes_ItemSelected(object sender, SelectedItemChangedEventArgs e)
        {
            // A cleared selection hides Info again.
            btnInfo.IsVisible = lstMarcajes.SelectedItem != null;
        }

        #endregion
    }
}
