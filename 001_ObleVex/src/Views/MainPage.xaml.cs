/*
 * Sets up the main master-detail page, publishes a localized no-data text, and routes image-button
 * taps to a shared menu toggle.
 */
using System;
using System.ComponentModel;
using ObleVex.Forms.Resx;
using ObleVex.Models;
using ObleVex.UtilitiesLayer.Code;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views
{
    [DesignTimeVisible(false)]
    public partial class MainPage : MasterDetailPage
    {
        public MainPage()
        {
            InitializeComponent();
            this.MasterBehavior = MasterBehavior.SplitOnLandscape;
            // Stores the localized text on AppBase so that code reading it after this constructor
            // runs gets the current language.
            AppBase.Tag_NotDataFound = AppResources.NotDataFound;
        }


        private void ImageButton_Clicked(object sender, EventArgs e)
        {

            // Passes this page as the sender.
            Code.Principal_controllers.ToggleMenu(this, new EventArgs());
        }

    }
}
