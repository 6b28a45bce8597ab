/*
 * Page that loads its compiled XAML, binds it to a new PwdVM, and leaves the screen when cancel is
 * pressed.
 */
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ObleVex.ViewModels;


namespace ObleVex.Views.General
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class FrmPWD : ContentPage
    {
        private readonly PwdVM viewModel;

        public FrmPWD()
        {
            InitializeComponent();
            viewModel = new PwdVM();
            // Bindings declared in the XAML resolve against this view model once it is assigned.
            this.BindingContext = viewModel;
        }

        private void BtnCancel_Clicked(object sender, EventArgs e)
        {
            // Returns to the previous page on the navigation stack.
            Navigation.PopAsync();
        }
    }
}
