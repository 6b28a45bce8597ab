/*
 * Loads a list from the page's view model through Form_load, which awaits the view model's
 * GetAforoAll. The constructor binds the page to the given view model and loads once.
 * Pull-to-refresh, list taps and both change buttons reload it, the buttons only after their
 * view-model change call finishes.
 */
using ObleVex.ViewModels;
using System;
using System.ComponentModel;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Accesos
{
    [DesignTimeVisible(false)]
    public partial class AforoPageConfig : ContentPage
    {
        private readonly AforoPageVM viewModel;
        public AforoPageConfig(AforoPageVM vm)
        {
            InitializeComponent();
            viewModel = vm;
            BindingContext = viewModel;
            Form_load();

            lstAforo.ItemTapped += (sender, e) =>
            {
                if (e.Item == null)
                    return;
                // Clearing the selection lets the same row be tapped again and leaves no row
                // highlighted.
                if (sender is ListView lv) lv.SelectedItem = null;
            };
        }
        public async void Form_load()
        {
            if (viewModel != null)
            {
                await viewModel.GetAforoAll();
            }
        }
        private void LstAforo_Refreshing(object sender, EventArgs e)
        {
            Form_load();
        }
        private void LstAforo_Tapped(object sender, EventArgs e)
        {
            Form_load();
        }
        private async void btnChangeAforoAct_Clicked(object sender, EventArgs e)
        {
            Button btn = (Button)sender;
            // CommandParameter must hold a boxed int, or this unboxing cast throws.
            await viewModel.ChangeAforoAct((int)btn.CommandParameter);
            Form_load();
        }
        private async void btnChangeAforoMax_Clicked(object sender, EventArgs e)
        {
            Button btn = (Button)sender;
            await viewModel.ChangeAforoMax((int)btn.CommandParameter);
            Form_load();
        }
    }
}
