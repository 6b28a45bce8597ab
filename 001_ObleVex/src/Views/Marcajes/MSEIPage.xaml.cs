/*
 * Shows a Xamarin.Forms page bound to the given MSEIVM and clears the list's selection after each
 * tap, so a tapped row does not stay highlighted.
 */
using System.ComponentModel;
using ObleVex.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Marcajes
{
    [DesignTimeVisible(false)]
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MSEIPage : ContentPage
    {
        private readonly MSEIVM viewModel;

        public MSEIPage(MSEIVM vm)
        {
            InitializeComponent();
            viewModel = vm;
            BindingContext = viewModel;

            lstMarcajes.ItemTapped += (sender, e) =>
            {
                if (e.Item == null)
                    return;

                // The cast guards against a sender that is not a ListView; the selection is then
                // left as it is.
                var c = sender as ListView;
                if (c != null)
                    c.SelectedItem = null;
            };
        }
    }
}
