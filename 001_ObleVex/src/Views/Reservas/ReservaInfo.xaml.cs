/*
 * Page that binds to an injected reservation view model and opens other pages from two button
 * handlers.
 */
using System;
using System.ComponentModel;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ObleVex.ViewModels;

namespace ObleVex.Views.Reservas
{
	[DesignTimeVisible(false)]
	public partial class ReservaInfo : ContentPage
	{
        private readonly ReservaInfoVM viewModel;

        public ReservaInfo (ReservaInfoVM vm)
		{
			InitializeComponent ();

            viewModel       = vm;
            // Bindings declared in XAML resolve against this injected instance.
            BindingContext = viewModel;
		}

        private async void btnNuevaReserva_Clicked(object sender, EventArgs e)
        {
            // Passes this page's Navigation to a shared helper.
            await Code.Principal_controllers.OpenForm_NuevaReserva(Navigation);
        }

        private async void Button_Clicked(object sender, EventArgs e)
        {
            Pruebas p = new Pruebas();
            // Modal push: the page covers the navigation stack until popped.
            await Navigation.PushModalAsync(p);
        }
    }
}
