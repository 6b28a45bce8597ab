using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ObleVex.ViewModels;
using ObleVex.Code;
using ObleVex.Forms.Resx;

namespace ObleVex.Views.General
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class InfoPage : ContentPage
    {
        /// <summary>
        /// View model the page binds to; set by whichever constructor runs.
        /// </summary>
        InfoViewModel viewModel;

        /// <summary>
        /// Uses the caller's view model as is, without setting its title or calling GetDatos.
        /// </summary>
        public InfoPage(InfoViewModel viewModel)
        {
            InitializeComponent();

            this.viewModel = viewModel;
            BindingContext = this.viewModel;
        }

        public InfoPage()
        {
            InitializeComponent();
            viewModel = new InfoViewModel();
            viewModel.Title = AppResources.TIT_InfoUser;
            // Called before BindingContext is assigned, so binding starts after the data request.
            viewModel.GetDatos();
            BindingContext = viewModel;
        }

        async void BtnCambiarPwd_Clicked(Object sender, EventArgs e)
        {
            // Opens the password-change form on this page's navigation stack.
            await Principal_controllers.OpenForm_ChangePWD(Navigation);
        }
    }
}
