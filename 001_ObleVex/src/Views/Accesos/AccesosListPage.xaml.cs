/*
 * Shows a Xamarin.Forms page bound to the given AccesosListVM, whose list of marcajes clears its
 * selection after every tap on an item.
 */
using System.ComponentModel;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using ObleVex.ViewModels;

namespace ObleVex.Views.Accesos
{
    [DesignTimeVisible(false)]
    public partial class AccesosListPage : ContentPage
    {
        private readonly AccesosListVM viewModel;

        public AccesosListPage(AccesosListVM vm)
        {
            InitializeComponent();

            this.viewModel = vm;
            this.BindingContext = this.viewModel;

            // Resetting SelectedItem leaves no row highlighted, so the same row can be tapped
            // again.
            this.lstMarcajes.ItemTapped += (sender, e) =>
            {
                if (e.Item == null) return;
                ListView o = sender as ListView;
                if (o != null)
                {
                    o.SelectedItem = null; //de-select
                }
            };

        }
    }
}
