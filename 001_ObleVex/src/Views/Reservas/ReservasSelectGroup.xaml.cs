/*
 * Xamarin.Forms page that lists resource groups from the given view model and opens a reservation
 * screen when a button is tapped. Picking a group saves it in AppBase.RecursoGrupoSelected, then
 * builds a demo ReservasVM, loads its initial data and pushes the list page. The admin button
 * skips the group step and opens ReservasSup with a demo ReservasSupVM instead.
 */
using ObleVex.Code.Helpers;
using ObleVex.UtilitiesLayer.Code;
using ObleVex.ViewModels;
using System;
using System.ComponentModel;
using System.Linq;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Reservas
{
    [DesignTimeVisible(false)]
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ReservasSelectGroup : ContentPage
    {
        #region Variables globales 

        private readonly ReservasGruposVM viewModel;

        #endregion
        public ReservasSelectGroup(ReservasGruposVM vm)
        {
            InitializeComponent();
            viewModel = vm;
            BindingContext = viewModel;
        }

        private async void btnSelectGrupo_Clicked(object sender, EventArgs e)
        {
            var button = (Button)sender;
            // The cast throws unless the button's CommandParameter holds a boxed int.
            int recursoGrupoId = (int)button.CommandParameter;

            // FirstOrDefault stores null when no group has that id.
            AppBase.RecursoGrupoSelected = viewModel.Grupos.ToList().Where(x => x.RecursoGrupoId == recursoGrupoId).FirstOrDefault();

            ReservasVM reservasVm = new ReservasVM
            {
                isDemo = true,
            };

            // Data is loaded before the page is created, so ReservasListPage receives an already
            // filled view model.
            await reservasVm.GetDatosIni();

            var vista = new ReservasListPage(reservasVm);

            await Navigation.PushAsync(vista);
        }

        private async void btnAdmin_Clicked(object sender, EventArgs e)
        {
            ReservasSupVM reservasSupVm = new ReservasSupVM
            {
                isDemo = true,
            };

            await reservasSupVm.GetDatosIni();

            var vista = new ReservasSup(reservasSupVm);

            await Navigation.PushAsync(vista);
        }
    }
}
