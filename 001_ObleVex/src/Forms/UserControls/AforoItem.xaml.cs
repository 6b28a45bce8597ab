/*
 * Code-behind for a compiled XAML content view whose constructor only loads its markup.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Forms.UserControls
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class AforoItem : ContentView
    {
        public AforoItem()
        {
            InitializeComponent();
        }
    }
}
