/*
 * Builds the page from its XAML, then immediately has oAgenda recalculate during construction,
 * before the page is first shown.
 */
using System.ComponentModel;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ObleVex.ViewModels;

namespace ObleVex.Views.Marcajes
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    [DesignTimeVisible(false)]
    public partial class frmAgendaMonthView : ContentPage
    {
        private readonly MSEIVM viewModel;

        public frmAgendaMonthView()
        {
            InitializeComponent();
            // Must follow InitializeComponent, which creates the page's XAML-defined elements.
            oAgenda.Recalcular();
        }
    }
}
