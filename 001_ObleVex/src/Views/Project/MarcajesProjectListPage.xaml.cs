/*
 * Shows a list bound to an injected MarcajesProjectListVM and forwards each row button's integer
 * CommandParameter to the view model's BtnAbrirTarea or BtnCerrarTarea. Tapping a row clears the
 * selection.
 */
using ObleVex.ViewModels;
using System;
using System.ComponentModel;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Project
{
    [DesignTimeVisible(false)]
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MarcajesProjectListPage : ContentPage
    {
        private readonly MarcajesProjectListVM viewModel;
        public MarcajesProjectListPage(MarcajesProjectListVM vm)
        {
            InitializeComponent();
            viewModel = vm;
            // Set after the field so XAML bindings use the same instance the click handlers call.
            BindingContext = viewModel;

            lstMarcajes.ItemTapped += (object sender, ItemTappedEventArgs e) =>
            {
                if (e.Item == null) return;
                // Clearing SelectedItem stops a tapped row from staying highlighted.
                if (sender is ListView listView)
                    listView.SelectedItem = null;
            };
        }

        async void btnIniciar_Clicked(System.Object sender, System.EventArgs e)
        {
            try
            {
                // CommandParameter must hold a boxed int, or the cast throws and the catch below
                // drops the tap.
                var id = (int)((Button)sender).CommandParameter;

                await viewModel.BtnAbrirTarea(id);
            }
            catch (Exception)
            {
            }
        }

        async void btnFinalizar_Clicked(System.Object sender, System.EventArgs e)
        {
            try
            {
                // Uses the same id rule as btnIniciar_Clicked.
                var id = (int)((Button)sender).CommandParameter;

                await viewModel.BtnCerrarTarea(id);
            }
            catch (Exception)
            {
            }
        }
    }
}
