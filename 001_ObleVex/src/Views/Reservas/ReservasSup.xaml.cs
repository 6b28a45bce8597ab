/*
 * Code-behind for a reservations page that binds the ReservasSupVM it is given, opens the
 * new-reservation, test and reservation-detail pages through this page's Navigation, and passes
 * zone clearing and zone picks on to the view model.
 */
using System;
using ObleVex.Code;
using ObleVex.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using System.ComponentModel;

namespace ObleVex.Views.Reservas
{
    [DesignTimeVisible(false)]
    public partial class ReservasSup : ContentPage
    {
        private readonly ReservasSupVM viewModel;
        public ReservasSup(ReservasSupVM vm)
        {
            InitializeComponent();
            viewModel = vm;
            // The same instance serves as binding source and as target of the handlers below, so
            // their changes show up in the bound UI.
            BindingContext = viewModel;
        }

        private async void btnNuevaReserva_Clicked(System.Object sender, System.EventArgs e)
        {
            await Principal_controllers.OpenForm_NuevaReserva(Navigation);
        }

        private async void Button_Clicked(object sender, EventArgs e)
        {
            Pruebas pr = new Pruebas();
            // Pushed modally, not onto the navigation stack.
            await Navigation.PushModalAsync(pr);
        }

        private async void CollectionView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ReservaInfoVM itm = new ReservaInfoVM(Navigation);
            itm.isDemo = true;
            // Only the first selected item is used, and it must be a Reserva; the detail page's
            // title comes from its resource name.
            itm.ReservaSelected = (UtilitiesLayer.Structures.Reservas.Reserva)e.CurrentSelection[0];
            itm.Title = itm.ReservaSelected.RecursoName;
            ReservaInfo edt = new ReservaInfo(itm);
            await Navigation.PushAsync(edt);
        }

        private void btnSelectFechaIni_DateSelected(object sender, DateChangedEventArgs e)
        {

        }

        private void btnSelectFechaFin_DateSelected(object sender, DateChangedEventArgs e)
        {

        }

        private void OnVaciarZonaInvoked(object sender, EventArgs e)
        {
            viewModel.EmptyZona();
        }

        private void btnSelectZona_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Each zone selection change re-runs the view model's filter.
            viewModel.Filtrar();
        }
    }
}
