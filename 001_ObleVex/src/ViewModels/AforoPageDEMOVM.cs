/*
 * Demo variant of the occupancy page view model; it only sets the page title.
 */
using ObleVex.Code;
using ObleVex.Forms.Resx;
using ObleVex.UtilitiesLayer.Structures;
using Xamarin.Forms;

namespace ObleVex.ViewModels
{
    public class AforoPageDEMOVM : BaseViewModelSup
    {
        public AforoPageDEMOVM() : base()
        {
            Title = AppResources.TIT_Aforo;
        }
    }
}
