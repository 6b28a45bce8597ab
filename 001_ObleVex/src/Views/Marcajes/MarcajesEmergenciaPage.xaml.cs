/*
 * Binds the page to a supplied view model, swaps a filter panel with the button that opens it,
 * clears list selections, and on a tap hides the refresh control while awaiting the view model's
 * search.
 */
using System;
using System.ComponentModel;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ObleVex.ViewModels;

namespace ObleVex.Views.Marcajes
{
    [DesignTimeVisible(false)]
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MarcajesEmergenciaPage : ContentPage
    {
        readonly MarcajesEmergVM viewModel;
        bool isRefreshing;

        public MarcajesEmergenciaPage(MarcajesEmergVM vm)
        {
            InitializeComponent();
            isRefreshing = true;
            viewModel = vm;
            BindingContext = viewModel;
            isRefreshing = false;
        }

        private void btnShowFilter_click(object sender, EventArgs e)
        {
            // Only one of the filter panel and its show button is visible at a time;
            // btnClose_click reverses this pair.
            panel_filtro.IsVisible = true;
            panel_filtro_button.IsVisible = false;
        }

        private void lstMarcajes_ItemSelected(object sender, SelectedItemChangedEventArgs e)
        {
            // Clearing the selection lets the same row be selected again later.
            lstMarcajes.SelectedItem = null;
        }

        private void btnClose_click(object sender, EventArgs e)
        {
            panel_filtro.IsVisible = false;
            panel_filtro_button.IsVisible = true;
        }

        private async void TapGestureRecognizer_Tapped(object sender, EventArgs e)
        {
            try
            {
                // Hidden during the search so it cannot be tapped again mid-search; finally shows
                // it again even when the search throws.
                btnRefreshEmergencias.IsVisible = false;
                await viewModel.BtnBuscar();
            }
            catch (Exception)
            {
            }
            finally
            {
                btnRefreshEmergencias.IsVisible = true;
            }
        }
    }
}
