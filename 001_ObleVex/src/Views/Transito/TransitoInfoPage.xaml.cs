/*
 * Content page whose XAML bindings read from a caller-supplied TransitoInfoVM, while its tap
 * handler only shows a fixed alert.
 */
using System;
using ObleVex.Code;
using ObleVex.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Transito
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class TransitoInfoPage : ContentPage
    {
        readonly TransitoInfoVM viewModel;

        public TransitoInfoPage(TransitoInfoVM vm)
        {
            InitializeComponent();
            viewModel = vm;
            // Set after InitializeComponent, so the controls built from XAML bind to the supplied
            // view model.
            BindingContext = viewModel;
        }

        async void TapGestureRecognizer_Tapped(object sender, EventArgs e)
        {
            await DisplayAlert("DEMO", "ADD FASE", "OK");
        }
    }
}
