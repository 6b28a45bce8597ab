/*
 * Sets the about screen's title from app resources and exposes a command that opens a fixed web
 * page in the browser.
 */
using System;
using System.Windows.Input;

using Xamarin.Forms;

namespace ObleVex.ViewModels
{
    public class AboutViewModel : BaseViewModel
    {
        public AboutViewModel()
        {
            Title = Forms.Resx.AppResources.About;

            OpenWebCommand = new Command(async () => await Xamarin.Essentials.Browser.OpenAsync("https://www.vendor.example/es"));
        }

        public ICommand OpenWebCommand { get; }
    }
}
