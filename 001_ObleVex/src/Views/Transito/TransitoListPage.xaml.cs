using System;
using System.ComponentModel;
using ObleVex.UtilitiesLayer.Structures;
using ObleVex.UtilitiesLayer.Structures.Transito;
using ObleVex.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Transito
{
    [DesignTimeVisible(false)]
    public partial class TransitoListPage : ContentPage
    {
        private readonly TransitoVM viewModel;
        /// <summary>
        /// The view model passed in is kept for the page's event handlers and set as the binding
        /// context, so XAML bindings and handlers share one instance.
        /// </summary>
        public TransitoListPage(TransitoVM vm)
        {
            InitializeComponent();
            viewModel = vm;
            BindingContext = viewModel;
        }

        private void btnSelectFecha_DateSelected(object sender, DateChangedEventArgs e)
        {

        }

        private void OnVaciarAlmacenInvoked(object sender, EventArgs e)
        {
            viewModel.EmptyAlmacen();
        }

        private void OnVaciarFaseInvoked(object sender, EventArgs e)
        {
            viewModel.EmptyFase();
        }

        private async void Transito_SelectionChanged(object sender, ItemTappedEventArgs e)
        {
            // Each tap builds a new detail view model and page, handing over this page's
            // Navigation so the detail page can push or pop further.
            TransitoInfoVM vm = new TransitoInfoVM(Navigation);
            vm.IsDemo = true;
            // The cast assumes the tapped item is a Transito and throws InvalidCastException
            // otherwise.
            vm.TransitoSelected = (ObleVex.UtilitiesLayer.Structures.Transito.Transito)e.Item;
            vm.Title = vm.TransitoSelected.Matricula;
            TransitoInfoPage page = new TransitoInfoPage(vm);
            await Navigation.PushAsync(page);
        }

        private void btnSelectAlmacen_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Both pickers call the same Filtrar, so a change in either re-runs one filter on the
            // shared view model.
            viewModel.Filtrar();
        }

        private void btnSelectFase_SelectedIndexChanged(object sender, EventArgs e)
        {
            viewModel.Filtrar();
        }

        private async void TapGestureRecognizer_Tapped(object sender, EventArgs e)
        {
            // The tap only shows a fixed alert and changes no data.
            await DisplayAlert("DEMO", "ADD MATRICULA", "OK");
        }

    }
}
