using ObleVex.Forms.Resx;
using ObleVex.ViewModels;
using System.ComponentModel;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Project
{
    [DesignTimeVisible(false)]
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class EntradaTareasPage : ContentPage
    {
        private readonly EntradaTareasVM viewModel;
        public EntradaTareasPage(EntradaTareasVM vm)
        {
            InitializeComponent();
            viewModel = vm;
            BindingContext = viewModel;

            // The "T" button closes all the tasks that AbrirCerrar lists, so its caption joins two texts.
            btnCerrarTareas.Text = $"{AppResources.Cerrar} {AppResources.Todos}";
        }
    }
}
