/*
 * A Xamarin.Forms page that takes its view model from the caller, binds to it, and forwards swipe,
 * button and tap events to it. Each handler passes along the item's CommandParameter and, where a
 * page may open, this page's Navigation.
 */
namespace ObleVex.Views.Marcajes
{
    using ObleVex.ViewModels;
    using System;
    using System.ComponentModel;
    using Xamarin.Forms;
    using Xamarin.Forms.Xaml;

    [DesignTimeVisible(false)]
    public partial class MarcajesListPage : ContentPage {
        readonly MarcajesListVM viewModel;

        public MarcajesListPage(MarcajesListVM vm)
        {
            this.InitializeComponent();
            viewModel = vm;
            BindingContext = viewModel;
            // Clearing SelectedItem after each tap leaves no row highlighted, so tapping the same
            // row again raises ItemTapped again.
            lstMarcajes.ItemTapped += (sender, e) => {
                if (e.Item == null)
                    return;                
                if (sender is ListView listView)
                    listView.SelectedItem = null;
            };

        }

        async void OnEliminarMarcaje(object sender, EventArgs e)        {
            // The cast throws InvalidCastException if the sender is not a SwipeItem.
            var mi = ((SwipeItem)sender);
            await viewModel.btnEliminarMarc(mi.CommandParameter);
        }
        
        async void OnModificarMarcaje(object sender, EventArgs e)        {
            var mi = ((SwipeItem)sender);
            await viewModel.btnModificarMarc(mi.CommandParameter, Navigation);
        }

        async void btnNuevoMarcaje_click(object sender, EventArgs e)
        {
            await viewModel.btnAddNewMarc(Navigation);
        }

        async void lblEstadoSolTapped(object sender, EventArgs e)
        {

            // The parameter is read from the first gesture recognizer on the tapped StackLayout,
            // so that recognizer must be a TapGestureRecognizer at index zero.
            var _parametro = ((TapGestureRecognizer)((StackLayout)sender).GestureRecognizers[0]).CommandParameter;
            await viewModel.EstadoInfo_Click(_parametro);
        }


    }
}
