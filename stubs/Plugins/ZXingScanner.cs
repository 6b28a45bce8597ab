// Stand-in for ZXing.Net.Mobile.Forms, which no registry here serves and which reads codes
// through a phone's camera. The scanner page only shows that it is scanning; a code that the
// device reads through ZXingScannerPage.Deliver reaches every scanning page on screen. The
// result is the real ZXing.Result of the served ZXing.Net package.
using System;
using System.Linq;
using Xamarin.Forms;
using ZXing;

namespace ZXing.Net.Mobile.Forms
{
    public class ZXingScannerPage : ContentPage
    {
        public ZXingScannerPage()
        {
            Content = new Label { Text = "Scanning…" };
        }

        public bool IsScanning { get; set; } = true;

        public event Action<Result> OnScanResult;

        protected override void OnDisappearing()
        {
            IsScanning = false;
            base.OnDisappearing();
        }

        /// <summary>Hands a read QR code to each open scanner page that is scanning; false when there is none.</summary>
        public static bool Deliver(string text)
        {
            var main = Application.Current?.MainPage;
            if (main == null) return false;
            var scanning = main.Navigation.ModalStack.OfType<ZXingScannerPage>().Where(p => p.IsScanning).ToList();
            foreach (var page in scanning)
                page.OnScanResult?.Invoke(new Result(text, null, null, BarcodeFormat.QR_CODE));
            return scanning.Count > 0;
        }
    }
}
