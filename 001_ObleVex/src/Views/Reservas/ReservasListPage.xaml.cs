/*
 * Shows reservations bound to a view model supplied by the caller. Its handlers open the
 * new-reservation form, push a modal Pruebas page, or build a detail page from the tapped item.
 */
using ObleVex.Code;
using ObleVex.UtilitiesLayer.Structures.Reservas;
using ObleVex.ViewModels;
using System;
using System.ComponentModel;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Reservas
{
    [DesignTimeVisible(false)]
    public partial class ReservasListPage : ContentPage
    {
        private readonly ReservasVM viewModel;

        public ReservasListPage(ReservasVM vm)
        {
            InitializeComponent();
            viewModel = vm;
            // Set after InitializeComponent so the XAML bindings resolve against the injected view
            // model.
            BindingContext = viewModel;
        }

        private async void btnNuevaReserva_Clicked(object sender, EventArgs e)
        {
            // Passes this page's Navigation so the form opens on the same navigation stack.
            await Principal_controllers.OpenForm_NuevaReserva(Navigation);
        }

        private async void Button_Clicked(object sender, EventArgs e)
        {
            Pruebas prueba = new Pruebas();
            await Navigation.PushModalAsync(prueba);
        }

        private async void CollectionView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ReservaInfoVM vm = new ReservaInfoVM(Navigation);
            vm.isDemo = true;
            // Only the first selected item is used, and the cast requires the list's items to be
            // Reserva instances.
            vm.ReservaSelected = (Reserva)e.CurrentSelection[0];

            vm.Title = vm.ReservaSelected.RecursoName;

            ReservaInfo page = new ReservaInfo(vm);
            await Navigation.PushAsync(page);
        }
    }
}
