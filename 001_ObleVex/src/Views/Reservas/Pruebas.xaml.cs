/*
 * A Xamarin.Forms page with no logic beyond loading its XAML layout.
 */
using System.ComponentModel;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.Reservas
{
    [DesignTimeVisible(false)]
    public partial class Pruebas : ContentPage
    {
        public Pruebas()
        {
            // Loads the XAML-defined content; without this call the page shows nothing.
            InitializeComponent();
        }
    }
}
