/*
 * A Xamarin.Forms page that builds its XAML layout, then sets a localized title.
 */
using System.ComponentModel;
using ObleVex.Forms.Resx;
using Xamarin.Forms;
using ObleVex.ViewModels;

namespace ObleVex.Views
{
    [DesignTimeVisible(false)]
    public partial class AboutPage : ContentPage
    {
        public AboutPage()
        {
            InitializeComponent();
            // Set after InitializeComponent, so it replaces any title the XAML sets.
            Title = AppResources.About;
        }
    }
}
