/*
 * Shows a page bound to the view model passed into its constructor, and clears the list's
 * selection after each item tap so the tapped row does not stay highlighted.
 */
using ObleVex.Code.Helpers;
using ObleVex.Forms.Resx;
using ObleVex.ViewModels;
using System.ComponentModel;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Marcajes
{
    [DesignTimeVisible(false)]
    public partial class frmAgendas : ContentPage
    {
        private readonly MSEIVM viewModel;
        public frmAgendas(MSEIVM vm)
        {
            InitializeComponent();
            viewModel = vm;
            BindingContext = viewModel;

            this.lstMarcajes.ItemTapped += (sender, e) =>
            {
                // A tap that carries no item leaves the current selection untouched.
                if (e.Item == null) return;
                if (sender is ListView list) list.SelectedItem = null;//Para no mantener seleccionado el item.
            };
        }
    }
}
