/*
 * Builds the page from its compiled XAML; when an InfoViewModel is passed in, the page binds to
 * it.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.Views.General
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ImageZoomPage : ContentPage
    {
        ViewModels.InfoViewModel viewModel;

        public ImageZoomPage(ViewModels.InfoViewModel viewModel)
        {
            InitializeComponent();
            // The same instance goes into the field and into BindingContext, so the XAML bindings
            // read this view model.
            this.BindingContext = this.viewModel = viewModel;
        }

        public ImageZoomPage()
        {
            // This constructor sets no BindingContext.
            InitializeComponent();
        }
    }
}
