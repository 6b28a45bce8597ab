using System;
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

        /// <summary>
        /// Each button sends its movement type (its CommandParameter: E, S, R, U or T); the result
        /// is then shown in the labels, as on the other clock-in pages.
        /// </summary>
        private async void btnTarea_Clicked(object sender, EventArgs e)
        {
            await viewModel.AddMarcajeTarea(Convert.ToString(((Button)sender).CommandParameter));
            lblPosicion.Text = viewModel.TextolblPosicion;
            lblInfo.Text = viewModel.TextolblInfo;
            lblInfo.TextColor = viewModel.ForeColorlblInfo;
        }
    }
}
