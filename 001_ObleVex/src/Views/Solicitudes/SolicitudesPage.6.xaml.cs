using Acr.UserDialogs;
using ObleVex.Controls;
using ObleVex.Utilities;
using ObleVex.UtilitiesLayer;
using ObleVex.ViewModels;
using ObleVex.ViewModels.Solicitudes;
using System.ComponentModel;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Solicitudes
{
    [DesignTimeVisible(false)]
    public partial class SolicitudesPage : ContentPage
    {
        /// <summary>
        /// Layout and controls come from the page's XAML; only construction logic lives in this
        /// code-behind.
        /// </summary>
        public SolicitudesPage()
        {
            // Must run first: it builds the controls declared in markup, which are null until
            // then.
            InitializeComponent();
        }
    }
}
