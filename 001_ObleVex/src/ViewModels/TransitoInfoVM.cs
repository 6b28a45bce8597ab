/*
 * Holds the transit record and the demo flag for a detail page, along with an optional navigation
 * reference.
 */
using ObleVex.Code;
using ObleVex.UtilitiesLayer.Lordanix.UtilitiesMobile.WS;
using ObleVex.UtilitiesLayer.Structures.Transito;

namespace ObleVex.ViewModels
{
     public class TransitoInfoVM : BaseViewModel
     {
        /// <summary>
        /// This is null when the parameterless constructor is used.
        /// </summary>
        public Xamarin.Forms.INavigation nav;

        public TransitoInfoVM()
        {
            Title = string.Empty;
            nav = null;
        }

        public TransitoInfoVM(Xamarin.Forms.INavigation navigation)
        {
            Title = string.Empty;
            nav = navigation;
        }

        public Transito TransitoSelected { get; set; }

        public bool IsDemo { get; set; }        
    }
}
