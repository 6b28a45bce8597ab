/*
 * Shows a list page bound to the supplied view model, and clears the list's selection after each
 * tap on an item so no row stays highlighted.
 */
using System.ComponentModel;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ObleVex.ViewModels;

namespace ObleVex.Forms.Views.Viajes
{
    [DesignTimeVisible(false)]
    public partial class ViajesListPage : ContentPage
    {
        private readonly AccesosListVM viewModel;
        public ViajesListPage(AccesosListVM vm)
        {
            InitializeComponent();
            viewModel = vm;

            BindingContext = viewModel;

            lstMarcajes.ItemTapped += (sender, e) => {
                if (e.Item == null) return;
                // A sender that is not a ListView casts to null, and the reset is then skipped.
                var listView = sender as ListView;
                if (listView != null) listView.SelectedItem = null;
            };
        }
    }
}
