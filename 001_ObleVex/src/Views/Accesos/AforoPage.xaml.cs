/*
 * Shows a list bound to the supplied view model, which loads its entries through GetAforoAll when
 * the page is built, refreshed or tapped. Tapped rows are deselected at once, and the settings tap
 * goes to a shared handler.
 */
using ObleVex.Code;
using ObleVex.Services;
using ObleVex.ViewModels;
using System;
using System.ComponentModel;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Accesos
{
    [DesignTimeVisible(false)]
    public partial class AforoPage : ContentPage
    {
        readonly AforoPageVM viewModel;
        public AforoPage(AforoPageVM vm)
        {
            InitializeComponent();
            viewModel = vm;

            BindingContext = viewModel;
            Form_load();
            lstAforo.ItemTapped += (sender, e) =>
            {
                if (e.Item == null) return;
                // Clearing the selection leaves no row highlighted and lets the same row raise a
                // tap again.
                if (sender is ListView list)
                    list.SelectedItem = null;
            };
        }
        /// <summary>
        /// As async void, this returns at its first await, so the constructor and handlers finish
        /// before loading does.
        /// </summary>
        public async void Form_load()
        {
            if (viewModel != null)
                await viewModel.GetAforoAll();
        }
        void LstAforo_Refreshing(System.Object sender, System.EventArgs e)
        {
            Form_load();
        }
        void LstAforo_Tapped(System.Object sender, System.EventArgs e)
        {
            Form_load();
        }

        void config_tapped(object sender, EventArgs e)
        {
            Principal_controllers.config_clicked(sender, e);
        } 
        
    }
}
