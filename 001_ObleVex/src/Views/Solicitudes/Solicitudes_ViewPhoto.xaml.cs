/*
 * Shows a photo received as a base64 string and goes back to the previous page when the OK button
 * is clicked.
 */
using System.ComponentModel;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using System;
using System.IO;
using SkiaSharp;

namespace ObleVex.Views.Solicitudes
{
    [DesignTimeVisible(false)]
    public partial class Solicitudes_ViewPhoto : ContentPage
    {

        public Solicitudes_ViewPhoto(string imgBase64)
        {
            InitializeComponent();
            // The lambda decodes the string only when the image requests its stream, so bad base64
            // throws FormatException then, not here.
            img.Source = ImageSource.FromStream(() => new MemoryStream(Convert.FromBase64String(imgBase64)));


        }

        private async void btnOk_Clicked(object sender, EventArgs e)
        {
          await  Navigation.PopAsync(); 
        }
    }
}
