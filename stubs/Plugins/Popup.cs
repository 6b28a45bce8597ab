// Stand-in for Rg.Plugins.Popup, which no registry here serves and which draws popups with a
// phone's native views. A PopupPage is a plain ContentPage, and PopupNavigation pushes and pops
// it as a modal page of the application's main page.
using System.Threading.Tasks;
using Rg.Plugins.Popup.Pages;
using Xamarin.Forms;

namespace Rg.Plugins.Popup.Pages
{
    public class PopupPage : ContentPage
    {
    }
}

namespace Rg.Plugins.Popup.Contracts
{
    public interface IPopupNavigation
    {
        Task PushAsync(PopupPage page, bool animate = true);
        Task PopAsync(bool animate = true);
    }
}

namespace Rg.Plugins.Popup.Services
{
    public sealed class PopupNavigation : Contracts.IPopupNavigation
    {
        public static Contracts.IPopupNavigation Instance { get; } = new PopupNavigation();

        public Task PushAsync(PopupPage page, bool animate = true) => Application.Current.MainPage.Navigation.PushModalAsync(page, animate);

        public Task PopAsync(bool animate = true) => Application.Current.MainPage.Navigation.PopModalAsync(animate);
    }
}
